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
using Xunit;

namespace BackEnd.Tests
{
    /// <summary>004: the DEM reader, the terrain built from it, the coordinate conversions and the zone tables.</summary>
    public class DemReaderTests
    {
        static string Field(double value, int width) { return value.ToString("0.000000000000000E+00", CultureInfo.InvariantCulture).Replace('E', 'D').PadLeft(width); }
        static void Put(StringBuilder record, int position, string field) { record.Remove(position, field.Length).Insert(position, field); }

        /// <summary>A DEM of 1024-character records: UTM zone 13, NAD83, metres, 30 m spacing, elevations in decimetres.</summary>
        static string WriteDem(int columns, int rows, Func<int, int, int> elevation)
        {
            string path = Path.Combine(Path.GetTempPath(), "demtest-" + Guid.NewGuid().ToString("N") + ".dem");
            StringBuilder a = new StringBuilder(new string(' ', 1024));
            Put(a, 0, "TEST QUAD");
            Put(a, 156, "     1"); Put(a, 162, "    13"); Put(a, 528, "     2"); Put(a, 534, "     2"); Put(a, 540, "     4");
            Put(a, 816, "0.300000E+02"); Put(a, 828, "0.300000E+02"); Put(a, 840, "0.100000E+00");
            Put(a, 852, "     1"); Put(a, 858, columns.ToString(CultureInfo.InvariantCulture).PadLeft(6));
            Put(a, 888, " 3"); Put(a, 890, " 4");
            StringBuilder file = new StringBuilder(a.ToString());
            for (int c = 0; c < columns; c++)
            {
                StringBuilder b = new StringBuilder(new string(' ', 1024));
                Put(b, 0, "     1"); Put(b, 6, (c + 1).ToString(CultureInfo.InvariantCulture).PadLeft(6));
                Put(b, 12, rows.ToString(CultureInfo.InvariantCulture).PadLeft(6)); Put(b, 18, "     1");
                Put(b, 24, Field(499910 + 30 * c, 24)); Put(b, 48, Field(4399880, 24));
                for (int r = 0; r < rows; r++)
                    Put(b, 144 + 6 * r, elevation(c, r).ToString(CultureInfo.InvariantCulture).PadLeft(6));
                file.Append(b);
            }
            File.WriteAllText(path, file.ToString(), Encoding.ASCII);
            return path;
        }

        [Fact]
        public void ReadsTheHeaderAndEveryProfile()
        {
            string dem = WriteDem(6, 5, (c, r) => 16000 + c + r);
            DEMRead reader = new DEMRead();
            DEMHeader header = reader.GetHeader(dem);
            Assert.Equal(1, header.GroundReferenceSystemCode);
            Assert.Equal(13, header.GroundReferenceSystemZone);
            Assert.Equal(4, header.HorizontalDatum);
            Assert.Equal(6, header.ProfileColumns);
            Assert.Equal(0.1, header.SpatialResolutionZ, 9);
            Assert.Equal(6, reader.Load(dem));
            Assert.Null(reader.GetHeader(dem + ".missing"));
            File.WriteAllText(dem, File.ReadAllText(dem).Substring(0, 6 * 1024 + 144 + 6 * 5));     // ends with the last elevation, read one character short
            Assert.Equal(6, new DEMRead().Load(dem));
        }

        [Fact]
        public void BuildsTheTerrainInTheTargetSystemLeavingVoidsOutAndFiltering()
        {
            string dem = WriteDem(6, 5, (c, r) => c == 2 && r == 3 ? -32767 : 16000 + 25 * c + 10 * r);
            DEMRead reader = new DEMRead();
            reader.Load(dem);
            DTM dtm = reader.Build("CO83-C", 1);
            Assert.Equal(29, dtm.VerticesCount);
            Assert.True(dtm.TrianglesCount > 0);
            Assert.Equal(9, reader.Build("CO83-C", 2).VerticesCount);     // every second column and row
            Assert.Null(reader.Build("", 1));
        }

        [Fact]
        public void AFullGridInItsOwnSystemGivesTwoTrianglesACell()
        {
            DEMRead reader = new DEMRead();
            reader.Load(WriteDem(7, 9, (c, r) => 16000 + 25 * c + 10 * r));
            Assert.Equal(2 * 6 * 8, reader.Build("UTM83-13", 1).TrianglesCount);
        }

        [Fact]
        public void ConvertsBetweenProjectionsLatLongAndDatums()
        {
            CoordinateSystem systems = new CoordinateSystem();
            DPoint3d utm = new DPoint3d(500000, 4400000, 1600), plane = new DPoint3d(), back = new DPoint3d();
            Assert.False(systems.TransformPoint(ref plane, ref utm, true));     // nothing set yet
            Assert.True(systems.SetSourceAndTarget("UTM83-13", "CO83-C"));
            Assert.True(systems.TransformPoint(ref plane, ref utm, true));
            Assert.Equal(957253.898, plane.X, 2);
            Assert.Equal(517679.654, plane.Y, 2);
            Assert.True(systems.TransformPoint(ref back, ref plane, false));
            Assert.Equal(500000, back.X, 3);
            Assert.Equal(4400000, back.Y, 3);

            GeoPoint latLong = new GeoPoint();
            systems.TransformPoint(ref latLong, ref utm, true);
            Assert.Equal(-105, latLong.Longitude, 6);
            Assert.Equal(39.74991, latLong.Latitude, 5);

            Assert.True(systems.SetTarget("NAD27.LL"));
            Assert.True(systems.TargetIsGeoGraphic);
            Assert.False(systems.SourceIsGeoGraphic);
            GeoPoint nad27 = new GeoPoint();
            systems.TransformPoint(ref nad27, ref utm, true);
            Assert.InRange(nad27.Longitude - latLong.Longitude, 0.0003, 0.001);     // the datum shift moves it east

            Assert.True(systems.SetTarget("CO-C"));                                  // US feet
            DPoint3d feet = new DPoint3d();
            systems.TransformGeoPoint(ref feet, ref latLong, true);
            Assert.Equal(1600 / 0.3048006096012192, feet.Z, 3);
            Assert.Equal(2140755.320, feet.X, 2);     // by hand: to NAD27 by its mean shift, then the Lambert conic in US feet
        }

        [Fact]
        public void UnknownKeysAreRefusedAndKeepTheSystem()
        {
            CoordinateSystem systems = new CoordinateSystem();
            Assert.True(systems.SetSource("LL84"));
            Assert.False(systems.SetSourceAndTarget("NO-SUCH-SYSTEM", "UTM84-13N"));
            Assert.Equal("LL84", systems.Source.Name);
            Assert.Equal("UTM84-13N", systems.Target.Name);
            Assert.Throws<ArgumentException>(() => CoordinateSystem.GetDescriptionByName("NO-SUCH-SYSTEM"));
        }

        [Fact]
        public void StatePlaneZoneTablesGiveTheLibraryKeys()
        {
            Assert.Equal("CO-C", CoordinateSystem.GetNAD27StatePlaneReferenceCode(502));
            Assert.Equal("CO83-C", CoordinateSystem.GetNAD83StatePlaneReferenceCode(502));
            Assert.Equal("TX83-C", CoordinateSystem.GetNAD83StatePlaneReferenceCode(4203));
            Assert.Equal("", CoordinateSystem.GetNAD83StatePlaneReferenceCode(9999));
            Assert.Contains("Texas", CoordinateSystem.GetDescriptionByName(CoordinateSystem.GetNAD27StatePlaneReferenceCode(4203)));
        }

        [Fact]
        public void SelectorFormPicksTheSource()
        {
            CoordinateSystem systems = new CoordinateSystem();
            systems.SetSource("UTM83-13");
            using (Timer picker = new Timer { Interval = 200 })
            {
                picker.Tick += delegate
                {
                    picker.Stop();
                    Form form = Application.OpenForms.Cast<Form>().First(f => f is BaseSelectorForm);
                    TreeView tree = GeoCoordinatesTests.Find<TreeView>(form).First();
                    tree.SelectedNode = GeoCoordinatesTests.Node(tree, "System Library", "SPCS83", "TX83-C");
                    form.DialogResult = DialogResult.OK;
                };
                picker.Start();
                Assert.True(systems.SelectSource("Source"));
            }
            Assert.Equal("TX83-C", systems.Source.Name);
        }
    }
}
