/*
 * Code sets for feed categories and regions, each with an Invalid value of -1 that the reader
 * checks before use.
 */
namespace Bentley.RSS
{
    public enum CategoryCode
    {
        Invalid = -1,
        C0,
        C1,
        C2,
        C3,
        C4,
        GE,
        CR,
        VR,
        NE,
        ED,
        RP,
        /// <summary>
        /// Count follows RP, so it equals 11, the number of valid category codes.
        /// </summary>
        Count
    }

    public enum RegionCode
    {
        Invalid = -1,
        R0,   
        R1,   
        R2,
        R3,
        R4,
        R5,
        R6,
        R7,
        R8,
        R9,
        Count
    }

    public enum VersionCompareMarker  
    {
         VN = -1       // Not evaluated
        ,VG            // Greater
        ,VL            // Less
        ,VE            // Equal
    }
}
