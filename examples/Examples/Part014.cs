using System;
using System.IO;
using Bentley.Civil.DTM;
using Bentley.Civil.LandXml;
using DTMGenerator;

namespace Examples
{
    /// <summary>014: does the COM client's part: DTMBuilder.PublishDTM turns an XYZ borehole file into a LandXML file, which is then read back.</summary>
    public static class Part014
    {
        public static int Run(string[] args)
        {
            string xyzFile = args.Length > 0 ? args[0] : Part003.WriteSampleXyz(Path.Combine(Path.GetTempPath(), "part014.xyz"));
            string xmlFile = args.Length > 1 ? args[1] : Path.Combine(Path.GetTempPath(), "part014.xml");
            string project = args.Length > 2 ? args[2] : "Boreholes";
            bool isMetric = args.Length <= 3 || bool.Parse(args[3]);

            bool published = new DTMBuilder().PublishDTM(xyzFile, xmlFile, project, isMetric);
            Console.WriteLine("PublishDTM({0}, {1}, {2}, {3}) = {4}", xyzFile, xmlFile, project, isMetric, published);
            if (!published)
            {
                return 1;
            }
            DTM triangulated = DTM.ImportFromXyzFile(xyzFile);
            triangulated.Triangulate();
            Console.WriteLine("triangulation of the XYZ file: points {0}, triangles {1}", triangulated.VerticesCount, triangulated.TrianglesCount);
            foreach (DTM surface in LandXml.GetInstance().ImportSurfaces(xmlFile))
            {
                Console.WriteLine("read back from the LandXML file: points {0}, triangles {1}", surface.VerticesCount, surface.TrianglesCount);
            }
            return 0;
        }
    }
}
