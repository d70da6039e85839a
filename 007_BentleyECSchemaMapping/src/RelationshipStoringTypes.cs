/*
 * Ways a relationship map stores its link; generated foreign keys use FOREIGN_KEY.
 */
namespace Bentley.EC.SchemaMapping
    {
    public enum RelationshipStoringTypes
        {
        FOREIGN_KEY = 0,
        SEPARATE_TABLE = 1,
        CROSS_CLASS = 2
        }
    }
