/*
 * Named levels of XData support, numbered zero through three.
 */
namespace Bentley.EC.SchemaMapping
    {
    public enum XDataSupportTypes
        {
        NOTHING = 0,
        NOT_MAPPED_ONLY = 1,
        EVERYTHING = 2,
        SELECTED_ONLY = 3
        }
    }
