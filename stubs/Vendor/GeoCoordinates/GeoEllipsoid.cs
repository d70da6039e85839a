// Stand-in for the maker's coordinate-system engine (Bentley.GeoCoordinates): an ellipsoid of a
// library (see Library.cs), and the engine's unit table as native memory (cs_Unittab_, Module1.cs_Uoftab).
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Bentley.GeoCoordinates
{
    public class GeoEllipsoid
    {
        EllipsoidDefinition m_def;       // the library's entry
        EllipsoidDefinition m_values;    // this object's values
        LibraryData m_library;

        internal GeoEllipsoid(EllipsoidDefinition def, LibraryData library)
        {
            m_def = def;
            m_values = def.Clone();
            m_library = library;
        }

        /// <summary>A copy to edit; ReplaceInLibrary on the original writes it back.</summary>
        public GeoEllipsoid(GeoEllipsoid other)
        {
            m_def = null;
            m_values = other.m_values.Clone();
            m_library = other.m_library;
        }

        internal EllipsoidDefinition Definition { get { return m_values; } }

        public bool CanEdit { get; set; }
        public string Name { get { return m_values.Name; } set { CheckEditable(); m_values.Name = value; } }
        public string Description { get { return m_values.Description ?? ""; } set { CheckEditable(); m_values.Description = value; } }
        public string Source { get { return m_values.Source ?? ""; } set { CheckEditable(); m_values.Source = value; } }
        public double EquatorialRadius { get { return m_values.EquatorialRadius; } set { CheckEditable(); m_values.EquatorialRadius = value; } }
        public double PolarRadius { get { return m_values.PolarRadius; } set { CheckEditable(); m_values.PolarRadius = value; } }
        public int EPSGCode { get { return m_values.EPSGCode; } }
        public double Eccentricity
        {
            get
            {
                double a = m_values.EquatorialRadius, b = m_values.PolarRadius;
                return a > 0 ? Math.Sqrt(Math.Max(0, 1 - b * b / (a * a))) : 0;
            }
        }

        void CheckEditable()
        {
            if (!CanEdit)
                throw new InvalidOperationException("The ellipsoid " + m_values.Name + " is read-only");
        }

        /// <summary>Replaces this library entry by the values of newEllipsoid; 0 or a STATUS_ code of Library.</summary>
        public int ReplaceInLibrary(GeoEllipsoid newEllipsoid)
        {
            if (null == m_library || m_library.ReadOnly)
                return Cartographic.Library.STATUS_LibraryReadOnly;
            EllipsoidDefinition values = newEllipsoid.m_values;
            if (!LibraryData.IsLegalKeyName(values.Name) || values.EquatorialRadius <= 0 ||
                values.PolarRadius <= 0 || values.PolarRadius > values.EquatorialRadius)
                return Cartographic.Library.STATUS_IllegalKeyName;
            EllipsoidDefinition entry = m_def ?? m_library.FindEllipsoid(m_values.Name);
            int index = m_library.Ellipsoids.IndexOf(entry);
            if (index < 0)
                return Cartographic.Library.STATUS_NotFound;
            EllipsoidDefinition copy = values.Clone();
            m_library.Ellipsoids[index] = copy;
            newEllipsoid.m_def = copy;
            return Cartographic.Library.STATUS_Success;
        }
    }

    /// <summary>An entry of the engine's unit table, laid out as the native table.</summary>
    [StructLayout(LayoutKind.Sequential, Size = 112)]
    public struct cs_Unittab_ { }

    public static unsafe class Module1
    {
        static IntPtr s_table;
        static readonly object[][] s_units =
        {
            // base (76 metre, 82 degree), name, plural, abbreviation, system (1 metric, 2 English), factor, EPSG
            new object[] { (short)76, "Meter", "Meters", "m", (short)1, 1.0, 9001 },
            new object[] { (short)76, "Foot", "Feet", "ft", (short)2, 1200.0 / 3937.0, 9003 },
            new object[] { (short)76, "IFoot", "IFeet", "ift", (short)2, 0.3048, 9002 },
            new object[] { (short)82, "Degree", "Degrees", "deg", (short)0, 1.0, 9102 },
        };

        /// <summary>The unit table entry at index (null past the end).</summary>
        public static cs_Unittab_* cs_Uoftab(int index)
        {
            if (IntPtr.Zero == s_table)
            {
                IntPtr table = Marshal.AllocHGlobal(112 * s_units.Length);
                byte* p = (byte*)table;
                for (int i = 0; i < 112 * s_units.Length; i++)
                    p[i] = 0;
                for (int i = 0; i < s_units.Length; i++, p += 112)
                {
                    object[] u = s_units[i];
                    *(short*)p = (short)u[0];
                    Write(p + 2, (string)u[1]);
                    Write(p + 34, (string)u[2]);
                    Write(p + 82, (string)u[3]);
                    *(short*)(p + 90) = (short)u[4];
                    *(double*)(p + 96) = (double)u[5];
                    *(int*)(p + 104) = (int)u[6];
                }
                s_table = table;
            }
            if (index < 0 || index >= s_units.Length)
                return null;
            return (cs_Unittab_*)((byte*)s_table + 112 * index);
        }

        static void Write(byte* p, string s)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(s);
            for (int i = 0; i < bytes.Length; i++)
                p[i] = bytes[i];
        }
    }
}
