// Stand-in for the maker's coordinate-system engine and its library of systems (Bentley.GeoCoordinates,
// native in the product): a small library held in memory (latitude/longitude systems, the UTM zones on
// NAD27, NAD83 and WGS84, a few state plane zones, their datums, ellipsoids and units) and a user
// library that can be written to. ProjNet does the projection and datum math.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Bentley.GeoCoordinates.Cartographic
{
    /// <summary>The native library handle; a Library* names one of the libraries kept here.</summary>
    public struct Library
    {
        public const int STATUS_Success = 0;
        public const int STATUS_LibraryReadOnly = -100003;
        public const int STATUS_IllegalKeyName = -100040;
        public const int STATUS_NotFound = -100041;

        internal static readonly List<LibraryData> s_libraries = new List<LibraryData>();

        static Library()
        {
            s_libraries.Add(LibraryData.CreateSystemLibrary());
            s_libraries.Add(new LibraryData("User Library", false));
        }

        public static unsafe Library* SystemLibrary { get { return (Library*)1; } }
        public static unsafe Library* UserLibrary { get { return (Library*)2; } }

        internal static unsafe LibraryData Get(Library* library)
        {
            long index = (long)library - 1;
            if (index < 0 || index >= s_libraries.Count)
                throw new ArgumentException("Not a library handle");
            return s_libraries[(int)index];
        }

        internal static unsafe Library* HandleOf(LibraryData data)
        {
            return (Library*)(s_libraries.IndexOf(data) + 1);
        }

        public static unsafe string GetName(Library* library) { return Get(library).Name; }
        public static unsafe bool IsReadOnly(Library* library) { return Get(library).ReadOnly; }

        /// <summary>Key names of the library's coordinate systems (of one group, when given), in library order.</summary>
        public static unsafe string[] GetMemberNames(Library* library, string group = null)
        {
            return Get(library).Systems.Where(s => null == group || s.Group == group).Select(s => s.Name).ToArray();
        }

        /// <summary>The library's own groups: name and description of each.</summary>
        public static unsafe KeyValuePair<string, string>[] GetGroups(Library* library)
        {
            return Get(library).Groups.ToArray();
        }

        public static unsafe string[] GetDatumNames(Library* library)
        {
            return Get(library).Datums.Select(d => d.Name).ToArray();
        }

        public static unsafe List<GeoEllipsoid> GetEllipsoids(Library* library)
        {
            LibraryData data = Get(library);
            return data.Ellipsoids.Select(e => new GeoEllipsoid(e, data)).ToList();
        }

        public static unsafe int DeleteCoordinateSystem(Library* library, string keyName)
        {
            LibraryData data = Get(library);
            if (data.ReadOnly)
                return STATUS_LibraryReadOnly;
            return data.Systems.RemoveAll(s => s.Name == keyName) > 0 ? STATUS_Success : STATUS_NotFound;
        }

        /// <summary>Replaces (or adds) the definition named oldKeyName by that of gcs.</summary>
        public static unsafe int ReplaceCoordinateSystem(Library* library, string oldKeyName, BaseGeoCoordinateSystem gcs)
        {
            LibraryData data = Get(library);
            if (data.ReadOnly)
                return STATUS_LibraryReadOnly;
            if (!LibraryData.IsLegalKeyName(gcs.Name))
                return STATUS_IllegalKeyName;
            GcsDefinition copy = gcs.Definition.Clone();
            int index = data.Systems.FindIndex(s => s.Name == oldKeyName);
            if (index < 0)
                data.Systems.Add(copy);
            else
                data.Systems[index] = copy;
            return STATUS_Success;
        }

        /// <summary>Adds a new ellipsoid to the library, a copy of template under the name given.</summary>
        public static unsafe GeoEllipsoid AddEllipsoid(Library* library, string name, GeoEllipsoid template)
        {
            LibraryData data = Get(library);
            if (data.ReadOnly || !LibraryData.IsLegalKeyName(name) || null != data.FindEllipsoid(name))
                return null;
            EllipsoidDefinition def = template.Definition.Clone();
            def.Name = name;
            data.Ellipsoids.Add(def);
            return new GeoEllipsoid(def, data);
        }

        public static unsafe int DeleteEllipsoid(Library* library, string name)
        {
            LibraryData data = Get(library);
            if (data.ReadOnly)
                return STATUS_LibraryReadOnly;
            return data.Ellipsoids.RemoveAll(e => e.Name == name) > 0 ? STATUS_Success : STATUS_NotFound;
        }
    }
}

namespace Bentley.GeoCoordinates
{
    internal class EllipsoidDefinition
    {
        public string Name, Description, Source;
        public double EquatorialRadius, PolarRadius;
        public int EPSGCode;
        public EllipsoidDefinition Clone() { return (EllipsoidDefinition)MemberwiseClone(); }
    }

    internal class DatumDefinition
    {
        public string Name, Description, EllipsoidName;
        public double DeltaX, DeltaY, DeltaZ;
    }

    internal class UnitDefinition
    {
        public string Name;
        public double ToMeter;     // metres per unit; 0 for angular units
    }

    internal class GcsDefinition
    {
        public string Name, Description, Group;
        public string Projection;  // "LL", "TM", "LCC"
        public string DatumName, UnitName;
        public int EPSGCode;
        public double OriginLongitude, OriginLatitude, Scale = 1, FalseEasting, FalseNorthing, StandardParallel1, StandardParallel2;
        public GcsDefinition Clone() { return (GcsDefinition)MemberwiseClone(); }
    }

    internal class LibraryData
    {
        public string Name;
        public bool ReadOnly;
        public List<GcsDefinition> Systems = new List<GcsDefinition>();
        public List<KeyValuePair<string, string>> Groups = new List<KeyValuePair<string, string>>();
        public List<DatumDefinition> Datums = new List<DatumDefinition>();
        public List<EllipsoidDefinition> Ellipsoids = new List<EllipsoidDefinition>();

        public static readonly UnitDefinition[] Units =
        {
            new UnitDefinition { Name = "METER", ToMeter = 1.0 },
            new UnitDefinition { Name = "FOOT", ToMeter = 1200.0 / 3937.0 },
            new UnitDefinition { Name = "IFOOT", ToMeter = 0.3048 },
            new UnitDefinition { Name = "DEGREE", ToMeter = 0.0 },
        };

        public LibraryData(string name, bool readOnly) { Name = name; ReadOnly = readOnly; }

        public GcsDefinition FindSystem(string name) { return Systems.FirstOrDefault(s => s.Name == name); }
        public EllipsoidDefinition FindEllipsoid(string name) { return Ellipsoids.FirstOrDefault(e => e.Name == name); }

        /// <summary>Key names: 1 to 23 characters, letters, digits and - _ . : only.</summary>
        public static bool IsLegalKeyName(string name)
        {
            return !string.IsNullOrEmpty(name) && name.Length <= 23 &&
                   name.All(c => char.IsLetterOrDigit(c) || "-_.:".IndexOf(c) >= 0);
        }

        public static DatumDefinition FindDatum(string name)
        {
            return s_libraryDatums().FirstOrDefault(d => d.Name == name);
        }

        public static EllipsoidDefinition FindAnyEllipsoid(string name)
        {
            return Cartographic.Library.s_libraries.AsEnumerable().Reverse().Select(l => l.FindEllipsoid(name)).FirstOrDefault(e => null != e);
        }

        static IEnumerable<DatumDefinition> s_libraryDatums()
        {
            return Cartographic.Library.s_libraries.AsEnumerable().Reverse().SelectMany(l => l.Datums);
        }

        static EllipsoidDefinition Ellipsoid(string name, string description, double a, double inverseFlattening, int epsg)
        {
            return new EllipsoidDefinition { Name = name, Description = description, Source = "Stand-in library", EquatorialRadius = a, PolarRadius = a - a / inverseFlattening, EPSGCode = epsg };
        }

        static GcsDefinition LL(string name, string description, string datum, int epsg)
        {
            return new GcsDefinition { Name = name, Description = description, Group = "LL", Projection = "LL", DatumName = datum, UnitName = "DEGREE", EPSGCode = epsg };
        }

        static GcsDefinition Lcc(string name, string description, string group, string datum, string unit, int epsg,
                                  double lat0, double lon0, double sp1, double sp2, double falseEasting, double falseNorthing)
        {
            return new GcsDefinition { Name = name, Description = description, Group = group, Projection = "LCC", DatumName = datum, UnitName = unit, EPSGCode = epsg,
                                       OriginLatitude = lat0, OriginLongitude = lon0, StandardParallel1 = sp1, StandardParallel2 = sp2, FalseEasting = falseEasting, FalseNorthing = falseNorthing };
        }

        public static LibraryData CreateSystemLibrary()
        {
            LibraryData lib = new LibraryData("System Library", true);
            lib.Ellipsoids.Add(Ellipsoid("WGS84", "World Geodetic System of 1984", 6378137.0, 298.257223563, 7030));
            lib.Ellipsoids.Add(Ellipsoid("GRS1980", "Geodetic Reference System of 1980", 6378137.0, 298.257222101, 7019));
            lib.Ellipsoids.Add(Ellipsoid("CLRK66", "Clarke 1866", 6378206.4, 294.9786982, 7008));
            lib.Ellipsoids.Add(Ellipsoid("WGS72", "World Geodetic System of 1972", 6378135.0, 298.26, 7043));
            lib.Ellipsoids.Add(Ellipsoid("INTNL", "International 1924", 6378388.0, 297.0, 7022));

            lib.Datums.Add(new DatumDefinition { Name = "WGS84", Description = "World Geodetic System of 1984", EllipsoidName = "WGS84" });
            lib.Datums.Add(new DatumDefinition { Name = "NAD83", Description = "North American Datum of 1983", EllipsoidName = "GRS1980" });
            lib.Datums.Add(new DatumDefinition { Name = "NAD27", Description = "North American Datum of 1927 (mean shift)", EllipsoidName = "CLRK66", DeltaX = -8, DeltaY = 160, DeltaZ = 176 });
            lib.Datums.Add(new DatumDefinition { Name = "WGS72", Description = "World Geodetic System of 1972", EllipsoidName = "WGS72", DeltaZ = 4.5 });
            lib.Datums.Add(new DatumDefinition { Name = "OLDHI", Description = "Old Hawaiian (mean shift)", EllipsoidName = "CLRK66", DeltaX = 61, DeltaY = -285, DeltaZ = -181 });

            lib.Groups.Add(new KeyValuePair<string, string>("LL", "Latitude/Longitude systems"));
            lib.Groups.Add(new KeyValuePair<string, string>("UTM84", "Universal Transverse Mercator, WGS84"));
            lib.Groups.Add(new KeyValuePair<string, string>("UTM83", "Universal Transverse Mercator, NAD83"));
            lib.Groups.Add(new KeyValuePair<string, string>("UTM27", "Universal Transverse Mercator, NAD27"));
            lib.Groups.Add(new KeyValuePair<string, string>("SPCS83", "State plane zones, NAD83"));
            lib.Groups.Add(new KeyValuePair<string, string>("SPCS27", "State plane zones, NAD27"));

            lib.Systems.Add(LL("LL84", "WGS84 latitude/longitude, degrees", "WGS84", 4326));
            lib.Systems.Add(LL("NAD83.LL", "NAD83 latitude/longitude, degrees", "NAD83", 4269));
            lib.Systems.Add(LL("NAD27.LL", "NAD27 latitude/longitude, degrees", "NAD27", 4267));
            lib.Systems.Add(LL("LL72", "WGS72 latitude/longitude, degrees", "WGS72", 4322));
            lib.Systems.Add(LL("LL-OLDHI", "Old Hawaiian latitude/longitude, degrees", "OLDHI", 4135));

            foreach (string datum in new[] { "WGS84", "NAD83", "NAD27" })
            {
                string group = "UTM" + datum.Substring(3);
                for (int zone = 1; zone <= 60; zone++)
                {
                    int epsg = datum == "WGS84" ? 32600 + zone : datum == "NAD83" ? (zone <= 23 ? 26900 + zone : 0) : (zone <= 22 ? 26700 + zone : 0);
                    lib.Systems.Add(new GcsDefinition
                    {
                        Name = group + "-" + zone.ToString(CultureInfo.InvariantCulture) + (datum == "WGS84" ? "N" : ""),
                        Description = string.Format(CultureInfo.InvariantCulture, "UTM zone {0} North, {1}, meter", zone, datum),
                        Group = group, Projection = "TM", DatumName = datum, UnitName = "METER", EPSGCode = epsg,
                        OriginLongitude = zone * 6 - 183, Scale = 0.9996, FalseEasting = 500000,
                    });
                }
            }

            lib.Systems.Add(Lcc("CO83-C", "Colorado Central zone, NAD83, meter", "SPCS83", "NAD83", "METER", 26954, 37.0 + 50.0 / 60, -105.5, 39.75, 38.45, 914401.8289, 304800.6096));
            lib.Systems.Add(Lcc("TX83-C", "Texas Central zone, NAD83, meter", "SPCS83", "NAD83", "METER", 32139, 29.0 + 40.0 / 60, -100.0 - 20.0 / 60, 31.0 + 53.0 / 60, 30.0 + 7.0 / 60, 700000, 3000000));
            lib.Systems.Add(Lcc("CO-C", "Colorado Central zone, NAD27, US foot", "SPCS27", "NAD27", "FOOT", 26754, 37.0 + 50.0 / 60, -105.5, 39.75, 38.45, 2000000, 0));
            lib.Systems.Add(Lcc("TX-C", "Texas Central zone, NAD27, US foot", "SPCS27", "NAD27", "FOOT", 32039, 29.0 + 40.0 / 60, -100.0 - 20.0 / 60, 31.0 + 53.0 / 60, 30.0 + 7.0 / 60, 2000000, 0));
            return lib;
        }
    }
}
