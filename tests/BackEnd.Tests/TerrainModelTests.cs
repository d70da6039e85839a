using System;
using System.Collections.Generic;
using System.IO;
using Bentley.Civil.DTM;
using Bentley.Geometry;
using Xunit;

namespace BackEnd.Tests
{
    public class TerrainModelTests
    {
        /// <summary>A 10 x 10 square with its centre raised: four triangles around the centre.</summary>
        internal static DTM Square()
        {
            DTM dtm = new DTM();
            dtm.AddPoints(new[] { new DPoint3d(0, 0, 1), new DPoint3d(10, 0, 2), new DPoint3d(10, 10, 3), new DPoint3d(0, 10, 4), new DPoint3d(5, 5, 9) });
            return dtm;
        }

        static List<DPoint3d[]> Triangles(DTM dtm)
        {
            List<DPoint3d[]> triangles = new List<DPoint3d[]>();
            dtm.BrowseTriangles(new TrianglesBrowsingCriteria(), (type, points, arg) => { triangles.Add(points); return true; }, null);
            return triangles;
        }

        internal static string WriteFile(string name, params string[] lines)
        {
            string path = Path.Combine(Path.GetTempPath(), "backend-tests-" + name);
            File.WriteAllLines(path, lines);
            return path;
        }

        [Fact]
        public void PointsAndFeaturesTriangulateWithCounts()
        {
            DTM dtm = Square();
            dtm.AddPointFeature(new DPoint3d(8, 2, 5), 7);
            Assert.False(dtm.CheckTriangulation());

            Assert.True(dtm.Triangulate().Success);
            dtm.CheckIsTriangulated();
            Assert.True(dtm.CheckTriangulation());
            Assert.Equal(6, dtm.VerticesCount);
            Assert.Equal(6, dtm.TrianglesCount);
            Assert.Equal(11, dtm.LinesCount);
            Assert.Equal(1, dtm.FeaturesCount);
            Assert.Equal(0, dtm.BreakLinesCount);
        }

        [Fact]
        public void XyzFileImports()
        {
            string file = WriteFile("import.xyz", "0 0 100", "10,0,101", "", "10\t10\t102", "0;10;103;extra");
            DTM dtm = DTM.ImportFromXyzFile(file);
            Assert.Equal(4, dtm.VerticesCount);
            dtm.Triangulate();
            Assert.Equal(2, dtm.TrianglesCount);
        }

        [Fact]
        public void DeleteFeatureRemoveHullAndPurge()
        {
            DTM dtm = Square();
            DTMFeatureId feature = dtm.AddPointFeature(new DPoint3d(8, 2, 5), 7);
            dtm.Triangulate();
            Assert.Equal(1, dtm.FeaturesCount);

            dtm.DeleteFeatureById(feature);
            Assert.Equal(0, dtm.FeaturesCount);
            Assert.Throws<DTMException>(() => dtm.DeleteFeatureById(feature));
            dtm.PurgeDTM(DTMPurgeFlags.RemoveDeletedFeatures);

            dtm.RemoveHull();
            dtm.Triangulate();
            Assert.Equal(5, dtm.VerticesCount);
            Assert.Equal(4, dtm.TrianglesCount);
            dtm.RemoveNoneFeatureHullLines();
            Assert.Equal(0, dtm.TrianglesCount);
        }

        [Fact]
        public void OffsetAndUnitsChangeEveryPoint()
        {
            DTM dtm = Square();
            dtm.Triangulate();
            dtm.OffsetDeltaElevation(1);
            dtm.ConvertUnits(2, 10);
            List<DPoint3d[]> triangles = Triangles(dtm);
            Assert.Contains(triangles, t => Array.Exists(t, p => p.x == 10 && p.y == 10 && p.z == 100));
            Assert.Contains(triangles, t => Array.Exists(t, p => p.x == 20 && p.y == 20 && p.z == 40));
            Assert.Throws<DTMException>(() => dtm.ConvertUnits(0, 1));
        }

        [Fact]
        public void MergeNeedsTriangulatedModelsAppendDoesNot()
        {
            DTM dtm = Square();
            DTM other = new DTM();
            other.AddPoints(new[] { new DPoint3d(20, 0, 0), new DPoint3d(30, 0, 0), new DPoint3d(25, 10, 0) });
            Assert.Throws<DTMException>(() => dtm.Merge(other));
            dtm.Triangulate();
            Assert.Throws<DTMException>(() => dtm.Merge(other));
            Assert.Throws<ArgumentNullException>(() => dtm.Merge(null));

            other.Triangulate();
            dtm.Merge(other);
            Assert.True(dtm.CheckTriangulation());
            Assert.Equal(8, dtm.VerticesCount);

            dtm.Append(other);
            Assert.False(dtm.CheckTriangulation());
            dtm.Triangulate();
            Assert.Equal(8, dtm.VerticesCount);
        }
    }
}
