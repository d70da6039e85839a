/*
 * Exposes the fields of one native unit-table record as managed properties, reading each one
 * straight out of unmanaged memory. The constructor stores the pointer that Module1.cs_Uoftab
 * returns for an index. Every getter reads its value at a fixed byte offset from that pointer: C
 * strings for the names, a short for the system and base codes, an int for the EPSG code, and a
 * double for the conversion factor.
 */
using System;

namespace Bentley.GeoCoordinates
{
    public class GeoUnit
    {
        /// <summary>
        /// Pointer into native memory. It is read on every property access and never freed here, so
        /// it must stay valid for the lifetime of this object.
        /// </summary>
        unsafe internal cs_Unittab_* m_csUnit;
        unsafe internal GeoUnit (int index) { m_csUnit = Module1.cs_Uoftab (index); }
	    public unsafe string         Name				{ get { return new String ((sbyte*)((byte*)m_csUnit + 2));  } }
        public unsafe string         PluralName			{ get { return new String ((sbyte*)((byte*)m_csUnit + 34)); } }
        public unsafe string         Abbreviation		{ get { return new String ((sbyte*)((byte*)m_csUnit + 82)); } }
        /// <summary>
        /// The short at offset 90 maps 1 to Metric and 2 to English; any other value gives None.
        /// </summary>
        public unsafe GeoUnitSystem  System				{ get { short system = *(short*) ((byte*)m_csUnit + 90) ; if (1 == system) return GeoUnitSystem.Metric; else if ( 2 == system ) return GeoUnitSystem.English; else return GeoUnitSystem.None; } }
        /// <summary>
        /// The short at offset 0 maps 76 to Meter and 82 to Degree; any other value gives None.
        /// </summary>
        public unsafe GeoUnitBase    Base				{ get { short conversionFactor = *(short*)m_csUnit; if (76 == conversionFactor) return GeoUnitBase.Meter; else if ( 82 == conversionFactor ) return GeoUnitBase.Degree; else return GeoUnitBase.None; } }
        public unsafe int            EPSGCode           { get { return *(int*)((byte*)m_csUnit + 104); } }
        public unsafe double         ConversionFactor   { get { return *(double*)((byte*) m_csUnit + 96); } }
    }
}
