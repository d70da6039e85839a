using System;
using System.IO;
using Bentley.Civil.DTM;
using Bentley.Civil.LandXml;

namespace Examples
{
    /// <summary>016: exports a terrain model made from an XYZ file to LandXML, lists its surfaces and imports them back.</summary>
    public static class Part016
    {
        public static int Run(string[] args)
        {
            string xyzFile = args.Length > 0 ? args[0] : Part003.WriteSampleXyz(Path.Combine(Path.GetTempPath(), "part016.xyz"));
            string xmlFile = args.Length > 1 ? args[1] : Path.Combine(Path.GetTempPath(), "part016.xml");
            DTM dtm = DTM.ImportFromXyzFile(xyzFile);
            dtm.Triangulate();
            Console.WriteLine("model: points {0}, triangles {1}", dtm.VerticesCount, dtm.TrianglesCount);

            LandXml landXml = LandXml.GetInstance();
            landXml.ExportDTM(dtm, "Ground", xmlFile, "Part016", "Example surface", "1.2", true);
            Console.WriteLine("exported surface Ground to " + xmlFile);
            Console.WriteLine("surfaces: " + string.Join(", ", landXml.ListSurfaces(xmlFile)));
            foreach (DTM surface in landXml.ImportSurfaces(xmlFile))
            {
                Console.WriteLine("imported: points {0}, triangles {1}, triangulated {2}", surface.VerticesCount, surface.TrianglesCount, surface.CheckTriangulation());
            }
            Console.WriteLine("named 'Ground': {0} surface(s); named 'Other': {1} surface(s)",
                landXml.ImportNamedSurfaces(xmlFile, new[] { "Ground" }).Length, landXml.ImportNamedSurfaces(xmlFile, new[] { "Other" }).Length);
            return 0;
        }
    }
}
