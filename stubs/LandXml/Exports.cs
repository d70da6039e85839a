// Stand-in for the maker's native LandXML DLL (norvarenDTMLandXml.2.0.dll): writes a terrain model
// of the terrain-engine stand-in as a LandXML file (units, project, one TIN surface with its points
// and faces) and reads the TIN surfaces of a LandXML file back into terrain models, handing each to
// the caller's handler. Results are HRESULTs (0 or E_FAIL) with an error id:
// 1 no XML document, 2 file not loaded, 3 file not created, 4 surface not added, 5 model not triangulated.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using TerrainEngine;

namespace LandXmlNative
{
    public static unsafe class Exports
    {
        public const int S_OK = 0;
        public const int E_FAIL = unchecked((int)0x80004005);
        static readonly XNamespace LandXml = "http://www.landxml.org/schema/LandXML-1.2";

        public static uint IsFailure(int hResult)
        {
            return hResult < 0 ? 1u : 0u;
        }

        public static int ExportLandXmlFile(IntPtr self, string dtmName, string fileName, string projectName,
            string projectDescr, string version, bool isMetric, out int errorId)
        {
            errorId = 0;
            DtmObject dtm = Engine.Get(self);
            if (dtm == null || !dtm.IsTriangulated)
            {
                errorId = 5;
                return E_FAIL;
            }
            CultureInfo inv = CultureInfo.InvariantCulture;
            DateTime now = DateTime.Now;
            XElement units = isMetric
                ? new XElement(LandXml + "Metric", new XAttribute("linearUnit", "meter"), new XAttribute("areaUnit", "squareMeter"),
                    new XAttribute("volumeUnit", "cubicMeter"), new XAttribute("angularUnit", "decimal degrees"))
                : new XElement(LandXml + "Imperial", new XAttribute("linearUnit", "foot"), new XAttribute("areaUnit", "squareFoot"),
                    new XAttribute("volumeUnit", "cubicYard"), new XAttribute("angularUnit", "decimal degrees"));
            XElement project = new XElement(LandXml + "Project", new XAttribute("name", projectName ?? string.Empty));
            if (!string.IsNullOrEmpty(projectDescr))
            {
                project.Add(new XAttribute("desc", projectDescr));
            }
            XElement points = new XElement(LandXml + "Pnts", dtm.Vertices.Select((p, i) => new XElement(LandXml + "P",
                new XAttribute("id", i + 1), string.Format(inv, "{0} {1} {2}", p.y, p.x, p.z))));
            XElement faces = new XElement(LandXml + "Faces", dtm.Triangles.Select(t => new XElement(LandXml + "F",
                string.Format(inv, "{0} {1} {2}", t[0] + 1, t[1] + 1, t[2] + 1))));
            XDocument document = new XDocument(new XDeclaration("1.0", "utf-8", null),
                new XElement(LandXml + "LandXML",
                    new XAttribute("version", version ?? "1.2"),
                    new XAttribute("date", now.ToString("yyyy-MM-dd", inv)),
                    new XAttribute("time", now.ToString("HH:mm:ss", inv)),
                    new XElement(LandXml + "Units", units),
                    project,
                    new XElement(LandXml + "Surfaces",
                        new XElement(LandXml + "Surface", new XAttribute("name", string.IsNullOrEmpty(dtmName) ? "DTM" : dtmName),
                            new XElement(LandXml + "Definition", new XAttribute("surfType", "TIN"), points, faces)))));
            try
            {
                document.Save(fileName);
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is ArgumentException || e is NotSupportedException)
            {
                errorId = 3;
                return E_FAIL;
            }
            return S_OK;
        }

        public static int BrowseSurface(string fileName, Func<IntPtr, string, int> handler, out int errorId)
        {
            return BrowseSurfaceImport(fileName, handler, null, out errorId);
        }

        /// <summary>
        /// Reads each TIN surface; when importHandler is given, only the surfaces it accepts are read
        /// and handed to handler. A handler that keeps the model takes its own reference.
        /// </summary>
        public static int BrowseSurfaceImport(string fileName, Func<IntPtr, string, int> handler, Func<string, bool> importHandler, out int errorId)
        {
            errorId = 0;
            XDocument document;
            try
            {
                document = XDocument.Load(fileName);
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is XmlException || e is ArgumentException || e is NotSupportedException)
            {
                errorId = 2;
                return E_FAIL;
            }
            foreach (XElement surface in document.Descendants().Where(e => e.Name.LocalName == "Surface"))
            {
                string name = (string)surface.Attribute("name") ?? string.Empty;
                if (importHandler != null && !importHandler(name))
                {
                    continue;
                }
                DtmObject dtm = ReadSurface(surface);
                if (dtm == null)
                {
                    errorId = 4;
                    return E_FAIL;
                }
                IBcDTM* handle = Engine.Wrap(dtm);
                try
                {
                    handler(new IntPtr(handle), name);
                }
                finally
                {
                    Engine.Release(handle);
                }
            }
            return S_OK;
        }

        /// <summary>The points (northing easting elevation) and visible faces of a surface; null when they don't fit.</summary>
        static DtmObject ReadSurface(XElement surface)
        {
            Dictionary<string, int> index = new Dictionary<string, int>();
            List<_dPoint3d> vertices = new List<_dPoint3d>();
            List<int[]> faces = new List<int[]>();
            foreach (XElement p in surface.Descendants().Where(e => e.Name.LocalName == "P"))
            {
                double[] v = Numbers(p.Value);
                string id = (string)p.Attribute("id");
                if (v == null || v.Length < 3 || id == null || index.ContainsKey(id))
                {
                    return null;
                }
                index[id] = vertices.Count;
                vertices.Add(new _dPoint3d { x = v[1], y = v[0], z = v[2] });
            }
            foreach (XElement f in surface.Descendants().Where(e => e.Name.LocalName == "F"))
            {
                if ((string)f.Attribute("i") == "1")
                {
                    continue;
                }
                string[] ids = f.Value.Split(new[] { ' ', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
                if (ids.Length != 3 || ids.Any(i => !index.ContainsKey(i)))
                {
                    return null;
                }
                faces.Add(ids.Select(i => index[i]).ToArray());
            }
            DtmObject dtm = new DtmObject();
            dtm.SetTin(vertices, faces);
            return dtm;
        }

        static double[] Numbers(string text)
        {
            string[] fields = text.Split(new[] { ' ', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            double[] values = new double[fields.Length];
            for (int i = 0; i < fields.Length; i++)
            {
                if (!double.TryParse(fields[i], NumberStyles.Float, CultureInfo.InvariantCulture, out values[i]))
                {
                    return null;
                }
            }
            return values;
        }
    }
}
