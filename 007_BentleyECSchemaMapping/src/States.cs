/*
 * Map status flag; generated class, property and relationship maps are set Active.
 */
namespace Bentley.EC.SchemaMapping
    {
    public enum States
        {
        Inactive = 0,
        Active = 1
        }
    }
