// Stand-in for the maker's coordinate-system engine (Bentley.GeoCoordinates): a coordinate system of
// the stand-in library (see Library.cs) behind a native-style peer handle, with its conversions
// between Cartesian coordinates, latitude/longitude and other datums (ProjNet does the math).
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Geometry;
using ProjNet.CoordinateSystems;
using ProjNet.CoordinateSystems.Transformations;

namespace Bentley.GeoCoordinates
{
    /// <summary>A geographic position: longitude and latitude in degrees, elevation in metres.</summary>
    public struct GeoPoint
    {
        public double Longitude;
        public double Latitude;
        public double Elevation;

        public GeoPoint(double longitude, double latitude, double elevation)
        {
            Longitude = longitude;
            Latitude = latitude;
            Elevation = elevation;
        }

        public override string ToString() { return Longitude + "," + Latitude + "," + Elevation; }
    }

    /// <summary>The native coordinate system a peer handle points to.</summary>
    public struct BaseGCS { }

    public enum VerticalDatumCode { NGVD29 = 1, NAVD88 = 2, Geoid = 3, Ellipsoid = 4 }

    public class BaseGeoCoordinateSystem : IDisposable
    {
        static readonly Dictionary<IntPtr, KeyValuePair<GcsDefinition, int>> s_peers = new Dictionary<IntPtr, KeyValuePair<GcsDefinition, int>>();
        static long s_nextPeer = 0x1000;

        GcsDefinition m_def;
        IntPtr m_peer;
        bool m_canEdit;
        GeographicCoordinateSystem m_geographic;    // built on first conversion
        CoordinateSystem m_cartesian;
        readonly Dictionary<object, MathTransform> m_transforms = new Dictionary<object, MathTransform>();

        /// <summary>Creates the system of that key name from the libraries (the user library first); throws for an unknown key.</summary>
        public BaseGeoCoordinateSystem(string keyName)
        {
            GcsDefinition def = Cartographic.Library.s_libraries.AsEnumerable().Reverse().Select(l => l.FindSystem(keyName)).FirstOrDefault(d => null != d);
            if (null == def)
                throw new ArgumentException("Unknown coordinate system key name: " + keyName);
            m_def = def.Clone();
            lock (s_peers)
                m_peer = new IntPtr(++s_nextPeer);
            AddReference(m_peer, m_def);
        }

        /// <summary>Another wrapper on the same native system.</summary>
        public BaseGeoCoordinateSystem(IntPtr peer)
        {
            lock (s_peers)
            {
                KeyValuePair<GcsDefinition, int> entry;
                if (!s_peers.TryGetValue(peer, out entry))
                    throw new ArgumentException("Not a coordinate system handle");
                m_def = entry.Key;
            }
            m_peer = peer;
            AddReference(peer, m_def);
        }

        public unsafe BaseGeoCoordinateSystem(BaseGCS* peer) : this(new IntPtr(peer)) { }

        static void AddReference(IntPtr peer, GcsDefinition def)
        {
            lock (s_peers)
            {
                KeyValuePair<GcsDefinition, int> entry;
                int count = s_peers.TryGetValue(peer, out entry) ? entry.Value : 0;
                s_peers[peer] = new KeyValuePair<GcsDefinition, int>(def, count + 1);
            }
        }

        internal GcsDefinition Definition { get { return m_def; } }

        public IntPtr Peer { get { return m_peer; } }
        public string Name { get { return m_def.Name; } set { CheckEditable(); m_def.Name = value; } }
        public string Description { get { return m_def.Description ?? ""; } set { CheckEditable(); m_def.Description = value; } }
        /// <summary>The library group the system belongs to ("LL" for the latitude/longitude systems).</summary>
        public string Group { get { return m_def.Group ?? ""; } }
        public string Units { get { return m_def.UnitName; } }
        public string Projection { get { return m_def.Projection; } }
        public string DatumName { get { return m_def.DatumName; } }
        public string EllipsoidName { get { DatumDefinition d = LibraryData.FindDatum(m_def.DatumName); return null == d ? "" : d.EllipsoidName; } }
        public VerticalDatumCode VerticalDatum { get; set; } = VerticalDatumCode.NAVD88;
        public bool CanEdit { get { return m_canEdit; } set { m_canEdit = value; } }

        public int GetEPSGCode(bool noSearch) { return m_def.EPSGCode; }

        void CheckEditable()
        {
            if (!m_canEdit)
                throw new InvalidOperationException("The coordinate system " + m_def.Name + " is read-only");
            m_geographic = null;
            m_cartesian = null;
            m_transforms.Clear();
        }

        /// <summary>Checks the definition; errors receives one text per problem found.</summary>
        public bool Validate(out string[] errors)
        {
            List<string> list = new List<string>();
            if (!LibraryData.IsLegalKeyName(m_def.Name))
                list.Add("Illegal key name");
            if (null == LibraryData.FindDatum(m_def.DatumName))
                list.Add("Unknown datum " + m_def.DatumName);
            UnitDefinition unit = LibraryData.Units.FirstOrDefault(u => u.Name == m_def.UnitName);
            if (null == unit || (m_def.Projection == "LL") != (unit.ToMeter == 0))
                list.Add("Unit " + m_def.UnitName + " does not suit the projection");
            if (Math.Abs(m_def.OriginLatitude) > 90 || Math.Abs(m_def.OriginLongitude) > 180)
                list.Add("Origin out of range");
            errors = list.ToArray();
            return 0 == errors.Length;
        }

        // ---- conversions ----

        GeographicCoordinateSystem Geographic()
        {
            return m_geographic ?? (m_geographic = CreateGeographic());
        }

        CoordinateSystem Cartesian()
        {
            return m_cartesian ?? (m_cartesian = CreateCartesian());
        }

        GeographicCoordinateSystem CreateGeographic()
        {
            CoordinateSystemFactory factory = new CoordinateSystemFactory();
            DatumDefinition datum = LibraryData.FindDatum(m_def.DatumName);
            if (null == datum)
                throw new InvalidOperationException("Unknown datum " + m_def.DatumName);
            EllipsoidDefinition e = LibraryData.FindAnyEllipsoid(datum.EllipsoidName);
            Ellipsoid ellipsoid = factory.CreateEllipsoid(e.Name, e.EquatorialRadius, e.PolarRadius, LinearUnit.Metre);
            HorizontalDatum hd = factory.CreateHorizontalDatum(datum.Name, DatumType.HD_Geocentric, ellipsoid,
                                                               new Wgs84ConversionInfo(datum.DeltaX, datum.DeltaY, datum.DeltaZ, 0, 0, 0, 0));
            return factory.CreateGeographicCoordinateSystem(m_def.Name + ".LL", AngularUnit.Degrees, hd, PrimeMeridian.Greenwich,
                                                            new AxisInfo("Lon", AxisOrientationEnum.East), new AxisInfo("Lat", AxisOrientationEnum.North));
        }

        CoordinateSystem CreateCartesian()
        {
            GeographicCoordinateSystem geo = Geographic();
            if (m_def.Projection == "LL")
                return geo;
            CoordinateSystemFactory factory = new CoordinateSystemFactory();
            List<ProjectionParameter> p = new List<ProjectionParameter>
            {
                new ProjectionParameter("latitude_of_origin", m_def.OriginLatitude),
                new ProjectionParameter("central_meridian", m_def.OriginLongitude),
                new ProjectionParameter("false_easting", m_def.FalseEasting),
                new ProjectionParameter("false_northing", m_def.FalseNorthing),
            };
            string className;
            if (m_def.Projection == "TM")
            {
                className = "transverse_mercator";
                p.Add(new ProjectionParameter("scale_factor", m_def.Scale));
            }
            else
            {
                className = "lambert_conformal_conic_2sp";
                p.Add(new ProjectionParameter("standard_parallel_1", m_def.StandardParallel1));
                p.Add(new ProjectionParameter("standard_parallel_2", m_def.StandardParallel2));
            }
            UnitDefinition unit = LibraryData.Units.First(u => u.Name == m_def.UnitName);
            LinearUnit linear = new LinearUnit(unit.ToMeter, unit.Name, "", 0, "", "", "");
            IProjection projection = factory.CreateProjection(m_def.Name, className, p);
            return factory.CreateProjectedCoordinateSystem(m_def.Name, geo, projection, linear,
                                                           new AxisInfo("East", AxisOrientationEnum.East), new AxisInfo("North", AxisOrientationEnum.North));
        }

        /// <summary>Transforms with the transformation kept under key (built on first use).</summary>
        double[] Transform(object key, CoordinateSystem from, CoordinateSystem to, double[] point)
        {
            MathTransform transform;
            lock (m_transforms)
            {
                if (!m_transforms.TryGetValue(key, out transform))
                    m_transforms[key] = transform = new CoordinateTransformationFactory().CreateFromCoordinateSystems(from, to).MathTransform;
            }
            return transform.Transform(point);
        }

        /// <summary>Metres per unit of the Cartesian coordinates (elevations too); 1 for latitude/longitude.</summary>
        double UnitToMeter
        {
            get { return m_def.Projection == "LL" ? 1.0 : LibraryData.Units.First(u => u.Name == m_def.UnitName).ToMeter; }
        }

        /// <summary>Latitude/longitude (in this system's datum) of a point in this system's Cartesian coordinates (elevation to metres).</summary>
        public void LatLongFromCartesian(ref GeoPoint outLatLong, ref DPoint3d inCartesian)
        {
            if (m_def.Projection == "LL")
            {
                outLatLong = new GeoPoint(inCartesian.x, inCartesian.y, inCartesian.z);
                return;
            }
            double[] r = Transform("inverse", Cartesian(), Geographic(), new[] { inCartesian.x, inCartesian.y });
            outLatLong = new GeoPoint(r[0], r[1], inCartesian.z * UnitToMeter);
        }

        /// <summary>Cartesian coordinates in this system (elevation in its units) of a latitude/longitude in this system's datum.</summary>
        public void CartesianFromLatLong(ref DPoint3d outCartesian, ref GeoPoint inLatLong)
        {
            if (m_def.Projection == "LL")
            {
                outCartesian = new DPoint3d(inLatLong.Longitude, inLatLong.Latitude, inLatLong.Elevation);
                return;
            }
            double[] r = Transform("forward", Geographic(), Cartesian(), new[] { inLatLong.Longitude, inLatLong.Latitude });
            outCartesian = new DPoint3d(r[0], r[1], inLatLong.Elevation / UnitToMeter);
        }

        /// <summary>Converts a latitude/longitude in the datum of sourceGCS to this system's datum.</summary>
        public void LatLongFromLatLong(ref GeoPoint outLatLong, ref GeoPoint inLatLong, BaseGeoCoordinateSystem sourceGCS)
        {
            DatumDefinition from = LibraryData.FindDatum(sourceGCS.m_def.DatumName), to = LibraryData.FindDatum(m_def.DatumName);
            if (from == to)
            {
                outLatLong = inLatLong;
                return;
            }
            double[] r = Transform(sourceGCS.Geographic(), sourceGCS.Geographic(), Geographic(), new[] { inLatLong.Longitude, inLatLong.Latitude, inLatLong.Elevation });
            outLatLong = new GeoPoint(r[0], r[1], inLatLong.Elevation);
        }

        public void Dispose()
        {
            lock (s_peers)
            {
                KeyValuePair<GcsDefinition, int> entry;
                if (IntPtr.Zero == m_peer || !s_peers.TryGetValue(m_peer, out entry))
                    return;
                if (entry.Value <= 1)
                    s_peers.Remove(m_peer);
                else
                    s_peers[m_peer] = new KeyValuePair<GcsDefinition, int>(entry.Key, entry.Value - 1);
            }
            m_peer = IntPtr.Zero;
        }
    }
}
