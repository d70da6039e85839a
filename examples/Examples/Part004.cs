using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Bentley.Civil.DTM;
using Bentley.Civil.Geospatial;
using Bentley.GeoCoordinates;
using Bentley.Geometry;

namespace Examples
{
    /// <summary>
    /// 004: writes a small DEM (UTM zone 13, NAD83, metres) unless one is given, reads its header and
    /// grid, builds a terrain model in the target system, converts a point both ways, prints the
    /// state-plane zone keys; with "show" opens the selector form for the target (closed after seconds).
    /// </summary>
    public static class Part004
    {
        public static int Run(string[] args)
        {
            string demFile = args.Length > 0 && args[0] != "-" ? args[0] : WriteSampleDem(Path.Combine(Path.GetTempPath(), "part004.dem"), 6, 5);
            string target = args.Length > 1 ? args[1] : "CO83-C";

            DEMRead reader = new DEMRead();
            DEMHeader header = reader.GetHeader(demFile);
            Console.WriteLine("header: '{0}' system {1} zone {2} units {3} datum {4} columns {5} resolution {6}/{7}/{8} elevations {9}..{10}",
                header.QuadName.Trim(), header.GroundReferenceSystemCode, header.GroundReferenceSystemZone, header.GroundReferenceSystemUnits,
                header.HorizontalDatum, header.ProfileColumns, header.SpatialResolutionX, header.SpatialResolutionY, header.SpatialResolutionZ,
                header.MinimumElevation, header.MaximumElevation);
            Console.WriteLine("profiles read: {0}", reader.Load(demFile));

            DTM dtm = reader.Build(target, 1);
            if (dtm == null)
                Console.WriteLine("no terrain model built (unknown target or fewer than 3 points)");
            else
                Console.WriteLine("terrain model in {0}: {1} points, {2} triangles", target, dtm.VerticesCount, dtm.TrianglesCount);

            CoordinateSystem systems = new CoordinateSystem();
            Console.WriteLine("set UTM83-13 -> {0}: {1}", target, systems.SetSourceAndTarget("UTM83-13", target));
            DPoint3d utm = new DPoint3d(500000, 4400000, 1600), converted = new DPoint3d(), back = new DPoint3d();
            systems.TransformPoint(ref converted, ref utm, true);
            systems.TransformPoint(ref back, ref converted, false);
            GeoPoint latLong = new GeoPoint();
            systems.TransformPoint(ref latLong, ref utm, true);
            Console.WriteLine("UTM83-13 {0} -> {1} {2} -> back {3}; lat/long {4}", utm, target, converted, back, latLong);
            systems.SetTarget("NAD27.LL");
            GeoPoint nad27 = new GeoPoint();
            systems.TransformPoint(ref nad27, ref utm, true);
            Console.WriteLine("same point as NAD27 lat/long: {0}", nad27);
            Console.WriteLine("zone 502: NAD27 {0} ({1}), NAD83 {2} ({3}); zone 4203: {4}, {5}",
                CoordinateSystem.GetNAD27StatePlaneReferenceCode(502), CoordinateSystem.GetDescriptionByName(CoordinateSystem.GetNAD27StatePlaneReferenceCode(502)),
                CoordinateSystem.GetNAD83StatePlaneReferenceCode(502), CoordinateSystem.GetDescriptionByName(CoordinateSystem.GetNAD83StatePlaneReferenceCode(502)),
                CoordinateSystem.GetNAD27StatePlaneReferenceCode(4203), CoordinateSystem.GetNAD83StatePlaneReferenceCode(4203));

            if (Array.IndexOf(args, "show") >= 0)
            {
                int seconds = args.Length > 3 ? int.Parse(args[3], CultureInfo.InvariantCulture) : 10;
                CloseFormsAfter(seconds);
                bool picked = systems.SelectTarget("Select the target coordinate system");
                Console.WriteLine("selector: {0}, target now {1}", picked ? "OK" : "cancelled", systems.Target.Name);
            }
            return 0;
        }

        /// <summary>Cancels the open dialogs after the given seconds, so the example ends by itself.</summary>
        internal static void CloseFormsAfter(int seconds)
        {
            Timer timer = new Timer { Interval = seconds * 1000 };
            timer.Tick += delegate
            {
                timer.Stop();
                foreach (Form form in Application.OpenForms.Cast<Form>().ToArray())
                    if (form.Modal)
                        form.DialogResult = DialogResult.Cancel;
            };
            timer.Start();
        }

        static string Number(double value, int width)
        {
            return value.ToString("0.000000000000000E+00", CultureInfo.InvariantCulture).Replace('E', 'D').PadLeft(width);
        }

        static string Number12(double value)
        {
            return value.ToString("0.000000E+00", CultureInfo.InvariantCulture).PadLeft(12);
        }

        static void Put(StringBuilder record, int position, string field)
        {
            record.Remove(position, field.Length).Insert(position, field);
        }

        /// <summary>Writes a DEM of 1024-character records: the header (A) and one profile (B) per column.</summary>
        internal static string WriteSampleDem(string path, int columns, int rows)
        {
            const double x0 = 499910, y0 = 4399880, spacing = 30;
            Func<int, int, int> elevation = (c, r) => 16000 + 25 * c + 10 * r + (c * r % 3) * 5;    // decimetres
            StringBuilder a = new StringBuilder(new string(' ', 1024));
            Put(a, 0, "PART004 SAMPLE QUAD");
            Put(a, 156, "1".PadLeft(6));            // UTM
            Put(a, 162, "13".PadLeft(6));           // zone
            Put(a, 528, "2".PadLeft(6));            // ground units metres
            Put(a, 534, "2".PadLeft(6));            // elevation units metres
            Put(a, 540, "4".PadLeft(6));
            double[] corners = { x0, y0, x0, y0 + (rows - 1) * spacing, x0 + (columns - 1) * spacing, y0 + (rows - 1) * spacing, x0 + (columns - 1) * spacing, y0 };
            for (int i = 0; i < 8; i++)
                Put(a, 546 + 24 * i, Number(corners[i], 24));
            Put(a, 738, Number(elevation(0, 0) / 10.0, 24));
            Put(a, 762, Number(elevation(columns - 1, rows - 1) / 10.0, 24));
            Put(a, 786, Number(0, 24));
            Put(a, 816, Number12(spacing));
            Put(a, 828, Number12(spacing));
            Put(a, 840, Number12(0.1));
            Put(a, 852, "1".PadLeft(6));
            Put(a, 858, columns.ToString(CultureInfo.InvariantCulture).PadLeft(6));
            Put(a, 888, " 3");                      // vertical datum NAVD88
            Put(a, 890, " 4");                      // horizontal datum NAD83
            StringBuilder file = new StringBuilder(a.ToString());
            for (int c = 0; c < columns; c++)
            {
                StringBuilder b = new StringBuilder(new string(' ', 1024));
                Put(b, 0, "1".PadLeft(6));
                Put(b, 6, (c + 1).ToString(CultureInfo.InvariantCulture).PadLeft(6));
                Put(b, 12, rows.ToString(CultureInfo.InvariantCulture).PadLeft(6));
                Put(b, 18, "1".PadLeft(6));
                Put(b, 24, Number(x0 + c * spacing, 24));
                Put(b, 48, Number(y0, 24));
                Put(b, 72, Number(0, 24));
                Put(b, 96, Number(elevation(c, 0) / 10.0, 24));
                Put(b, 120, Number(elevation(c, rows - 1) / 10.0, 24));
                for (int r = 0; r < rows; r++)
                    Put(b, 144 + 6 * r, elevation(c, r).ToString(CultureInfo.InvariantCulture).PadLeft(6));
                file.Append(b);
            }
            File.WriteAllText(path, file.ToString(), Encoding.ASCII);
            return path;
        }
    }
}
