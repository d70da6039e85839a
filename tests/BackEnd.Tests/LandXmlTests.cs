using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Bentley.Civil.DTM;
using Bentley.Civil.LandXml;
using DTMGenerator;
using Xunit;

namespace BackEnd.Tests
{
    public class LandXmlTests
    {
        static readonly XNamespace Ns = "http://www.landxml.org/schema/LandXML-1.2";

        [Fact]
        public void ExportWritesTheTriangulation()
        {
            DTM dtm = TerrainModelTests.Square();
            dtm.Triangulate();
            string file = Path.Combine(Path.GetTempPath(), "backend-tests-export.xml");
            LandXml.GetInstance().ExportDTM(dtm, "Ground", file, "Site", "desc", "1.2", false);

            XDocument document = XDocument.Load(file);
            Assert.Equal("Site", (string)document.Root.Element(Ns + "Project").Attribute("name"));
            Assert.Equal("foot", (string)document.Root.Element(Ns + "Units").Element(Ns + "Imperial").Attribute("linearUnit"));
            XElement surface = document.Descendants(Ns + "Surface").Single();
            Assert.Equal("Ground", (string)surface.Attribute("name"));
            Assert.Equal(5, surface.Descendants(Ns + "P").Count());
            Assert.Equal(4, surface.Descendants(Ns + "F").Count());
            Assert.Contains(surface.Descendants(Ns + "P"), p => p.Value == "5 5 9");
        }

        [Fact]
        public void ExportFailsOnUnwritablePathOrUntriangulatedModel()
        {
            DTM dtm = TerrainModelTests.Square();
            string file = Path.Combine(Path.GetTempPath(), "no-such-folder-backend", "out.xml");
            InvalidOperationException error = Assert.Throws<InvalidOperationException>(() => LandXml.GetInstance().ExportDTM(dtm, file, "Site", "", "1.2", true));
            Assert.Equal("Error in native dll", error.Message);
            dtm.Triangulate();
            error = Assert.Throws<InvalidOperationException>(() => LandXml.GetInstance().ExportDTM(dtm, file, "Site", "", "1.2", true));
            Assert.Equal("Unable to create the file:" + file, error.Message);
        }

        [Fact]
        public void SurfacesImportListAndFilterByName()
        {
            string file = TerrainModelTests.WriteFile("surfaces.xml",
                "<LandXML xmlns='http://www.landxml.org/schema/LandXML-1.2'><Surfaces>",
                "<Surface name='A'><Definition surfType='TIN'><Pnts><P id='1'>0 0 1</P><P id='2'>0 10 2</P><P id='3'>10 0 3</P><P id='4'>10 10 4</P></Pnts>",
                "<Faces><F>1 2 4</F><F>1 4 3</F></Faces></Definition></Surface>",
                "<Surface name='B'><Definition surfType='TIN'><Pnts><P id='a'>0 0 1</P><P id='b'>0 10 2</P><P id='c'>10 0 3</P></Pnts><Faces><F>a b c</F></Faces></Definition></Surface>",
                "</Surfaces></LandXML>");
            LandXml landXml = LandXml.GetInstance();

            DTM[] all = landXml.ImportSurfaces(file);
            Assert.Equal(new[] { 4, 3 }, all.Select(d => d.VerticesCount));
            Assert.Equal(new[] { 2, 1 }, all.Select(d => d.TrianglesCount));
            Assert.True(all[0].CheckTriangulation());

            DTM named = Assert.Single(landXml.ImportNamedSurfaces(file, new[] { "B" }));
            Assert.Equal(3, named.VerticesCount);
            Assert.Empty(landXml.ImportNamedSurfaces(file, new[] { "b" }));
            Assert.Equal(new[] { "A", "B" }, landXml.ListSurfaces(file));
        }

        [Fact]
        public void UnreadableOrBrokenFilesAreReported()
        {
            LandXml landXml = LandXml.GetInstance();
            string missing = Path.Combine(Path.GetTempPath(), "backend-tests-missing.xml");
            Assert.Equal("Unable to load the file:" + missing, Assert.Throws<InvalidOperationException>(() => landXml.ImportSurfaces(missing)).Message);
            string broken = TerrainModelTests.WriteFile("broken.xml", "<LandXML><Surfaces><Surface name='A'><Pnts><P id='1'>0 0 1</P></Pnts><Faces><F>1 2 3</F></Faces></Surface></Surfaces></LandXML>");
            Assert.Equal("Add feature failed", Assert.Throws<InvalidOperationException>(() => landXml.ImportSurfaces(broken)).Message);
        }

        [Fact]
        public void PublishDtmTurnsBoreholesIntoLandXml()
        {
            string xyz = TerrainModelTests.WriteFile("boreholes.xyz", "0 0 100", "10 0 101", "10 10 102", "0 10 103", "5 5 99");
            string xml = Path.Combine(Path.GetTempPath(), "backend-tests-boreholes.xml");
            File.Delete(xml);
            Assert.True(new DTMBuilder().PublishDTM(xyz, xml, "Boreholes", true));
            DTM surface = Assert.Single(LandXml.GetInstance().ImportSurfaces(xml));
            Assert.Equal(5, surface.VerticesCount);
            Assert.Equal(4, surface.TrianglesCount);
        }

        [Fact]
        public void PublishDtmReportsFailureWithoutOutput()
        {
            string xyz = TerrainModelTests.WriteFile("bad-boreholes.xyz", "0 0 100", "borehole 10 0");
            string xml = Path.Combine(Path.GetTempPath(), "backend-tests-bad-boreholes.xml");
            File.Delete(xml);
            Assert.False(new DTMBuilder().PublishDTM(xyz, xml, "Boreholes", true));
            Assert.False(File.Exists(xml));
        }
    }
}
