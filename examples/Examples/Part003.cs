using System;
using System.IO;
using Bentley.Civil.DTM;
using Bentley.Geometry;

namespace Examples
{
    /// <summary>003: imports an XYZ file into a terrain model, adds features, triangulates, edits and merges, printing the counts.</summary>
    public static class Part003
    {
        public static int Run(string[] args)
        {
            string xyzFile = args.Length > 0 ? args[0] : WriteSampleXyz(Path.Combine(Path.GetTempPath(), "part003.xyz"));
            DTM dtm = DTM.ImportFromXyzFile(xyzFile);
            Print("imported " + xyzFile, dtm);

            DTMFeatureId spot = dtm.AddPointFeature(new DPoint3d(12, 12, 103), 7);
            dtm.AddPointFeature(new DPoint3d(25, 25, 107), 42);
            Print("features added", dtm);
            dtm.Triangulate();
            Print("triangulated (valid: " + dtm.CheckTriangulation() + ")", dtm);

            dtm.DeleteFeatureById(spot);
            dtm.PurgeDTM(DTMPurgeFlags.RemoveDeletedFeatures);
            dtm.Triangulate();
            Print("spot feature deleted, purged, triangulated", dtm);
            dtm.RemoveNoneFeatureHullLines();
            Print("non-feature hull lines removed", dtm);
            dtm.OffsetDeltaElevation(10);
            dtm.ConvertUnits(0.3048, 0.3048);
            Print("z offset by 10, units feet to metres", dtm);

            DTM other = new DTM();
            other.AddPoints(new[] { new DPoint3d(40, 0, 90), new DPoint3d(50, 0, 91), new DPoint3d(45, 10, 92) });
            other.Triangulate();
            dtm.Merge(other);
            Print("merged a 3-point model", dtm);
            dtm.Append(other);
            Print("appended it again (data state)", dtm);
            dtm.Triangulate();
            Print("triangulated", dtm);
            other.Dispose();
            dtm.Dispose();
            return 0;
        }

        static void Print(string step, DTM dtm)
        {
            Console.WriteLine("{0}: points {1}, triangles {2}, lines {3}, features {4} (breaklines {5}, voids {6}), triangulated {7}",
                step, dtm.VerticesCount, dtm.TrianglesCount, dtm.LinesCount, dtm.FeaturesCount, dtm.BreakLinesCount, dtm.VoidsCount, dtm.CheckTriangulation());
        }

        /// <summary>Writes a dozen points (a 4 x 3 grid of x y z lines) to the file.</summary>
        internal static string WriteSampleXyz(string fileName)
        {
            using (StreamWriter writer = new StreamWriter(fileName))
            {
                for (int i = 0; i < 12; i++)
                {
                    writer.WriteLine("{0} {1} {2}", (i % 4) * 10, (i / 4) * 15, 100 + (i % 4) + 0.5 * (i / 4));
                }
            }
            return fileName;
        }
    }
}
