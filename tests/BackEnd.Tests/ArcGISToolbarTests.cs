using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using belleLiaArcGISToolbar;
using gINTX;
using MapProgram;
using Xunit;

namespace BackEnd.Tests
{
    [Collection("WinForms")] // forms on two test threads at once crash libgdiplus (pango)
    public class ArcGISToolbarTests
    {
        const string Db = "P1.gpj,P22.gpj";
        const string AllProjects = "P1,P2";
        const string AllBoreholes = "P1|BH-1\rP1|BH-2\rP2|BH-3";
        const string Selected = "P1|BH-1\rP1|BH-2";
        const string Current = "P1|BH-1";
        const string Baseline = "\x14\0" + "0\00\0\0100.5\050\0\0200\00"; // data-clip field of "0,0|100.5,50|200,0"
        const string Fence = "0|0\r100.5|50\r200|0|";

        /// <summary>Opens a map with boreholes BH-1, BH-2 (selected) of P1 and BH-3 of P2, and a selected baseline.</summary>
        static belleLia OpenMap(string layerName = "belleLia boreholes", bool withBaseline = true)
        {
            FeatureClass points = new FeatureClass(ArcGISUtilities.ProjectField, ArcGISUtilities.ProjectIdField, ArcGISUtilities.BoreholeField);
            FeatureLayer boreholes = new FeatureLayer(layerName, points);
            boreholes.Select(points.Add(new Point(0, 0), "P1", 11, "BH-1"));
            boreholes.Select(points.Add(new Point(5, 0), "P1", 11, "BH-2"));
            points.Add(new Point(9, 9), "P2", 12, "BH-3");
            FeatureClass lines = new FeatureClass("Name");
            FeatureLayer baselines = new FeatureLayer("Baselines", lines);
            Feature line = lines.Add(new Polyline(new Point(0, 0), new Point(100.5, 50), new Point(200, 0)), "A-A'");
            if (withBaseline)
                baselines.Select(line);
            Map map = new Map();
            map.AddLayer(baselines);
            map.AddLayer(boreholes);
            belleLia.MxDocument = new MxDocument(map);
            belleLia.GPJList = "P1.gpj\r\nP22.gpj";
            belleLia.isEnterpriseDatabase = false;
            clsBelleliaActiveX.Calls.Clear();
            return belleLia.Instance();
        }

        static string P(string projects, string report, string buffer, string db = Db)
        {
            return "<<GIS>><<" + db + ">><<" + projects + ">><<" + report + ">><<" + buffer + ">>";
        }

        static string Clip(string s)
        {
            return "" + (char)(s.Length & 0xFF) + (char)(s.Length >> 8) + s;
        }

        static object[] Row(string command, params object[] dialogs)
        {
            return new object[] { command, dialogs };
        }

        public static IEnumerable<object[]> Commands()
        {
            string[] reports = { "OutputBoreholeLog:280:Log", "OutputTextTables:94:TextTbl", "OutputTextDocs:154:TextDoc",
                "OutputSiteMap:93:SiteMapReport", "OutputHistogram:93:Hist", "OutputGraphs:93:Graph",
                "OutputGraphicTextDocs:93:GrfcText", "OutputGraphicTable:93:GrfcTbl" };
            foreach (string[] r in reports.Select(r => r.Split(':')))
            {
                short id = short.Parse(r[1]);
                yield return Row(r[0] + "_AllBoreholes", id, P(AllProjects, r[2], AllBoreholes));
                yield return Row(r[0] + "_SelectedBoreholes", id, P("P1", r[2], Selected));
                yield return Row(r[0] + "_CurrentBorehole", id, P(AllProjects, r[2], Current));
            }
            string fenceQuery = P("P1", "NONE", Baseline);
            yield return Row("OutputFence_AllBoreholes", (short)160, fenceQuery, (short)286, P(AllProjects, "Fence", AllBoreholes + "\t" + Fence));
            yield return Row("OutputFence_SelectedBoreholes", (short)160, fenceQuery, (short)286, P("P1", "Fence", Selected + "\t" + Fence));
            yield return Row("OutputFence_CurrentBorehole", (short)160, fenceQuery, (short)286, P(AllProjects, "Fence", Current + "\t" + Fence));
            string point = Clip(Db) + Clip("POINT") + Clip("BH-1");
            yield return Row("BoreholeDetails", (short)281, P(AllProjects, "BH Details", point));
            yield return Row("BoreholeDetailsAnyTable", (short)287, P(AllProjects, "Project Table", point + Clip("BH-1")));
            yield return Row("ProjectDetails", (short)281, P(AllProjects, "PROJECT DETAILS", Clip(Db) + Clip("PROJECT")));
            yield return Row("BoreholeAssociatedFiles", (short)440, P(AllProjects, "BH Assoc Files", point));
            yield return Row("Queries", (short)255, P(AllProjects, "Queries", AllBoreholes));
            yield return Row("PromptForLibrary", (short)105, "");
        }

        [Theory]
        [MemberData(nameof(Commands))]
        public void EachCommandCallsTheHostDialogWithItsParameters(string command, object[] dialogs)
        {
            belleLia toolbar = OpenMap();

            typeof(belleLia).GetMethod(command).Invoke(toolbar, null);

            var executed = clsBelleliaActiveX.Calls.Where(c => c.Method == "ExecuteDialog").ToList();
            Assert.Equal(dialogs.Where((d, i) => i % 2 == 0).Cast<short>(), executed.Select(c => c.DialogId));
            Assert.Equal(dialogs.Where((d, i) => i % 2 == 1).Cast<string>(), executed.Select(c => c.Parameter));
        }

        [Theory]
        [InlineData("BELLELIA:srv:geo", "Driver={SQL Server};Server=srv;Database=geo;Integrated Security=SSPI;")]
        [InlineData("BELLELIA;srv;geo;jdoe;{pwd}", "Driver={SQL Server};Server=srv;Database=geo;UID=jdoe;PWD=s3cret;")]
        public void OnAnEnterpriseDatabaseTheDetailsCarryTheConnectionAndProject(string layerName, string connection)
        {
            belleLia toolbar = OpenMap(layerName.Replace("{pwd}", belleLia.EncryptString("s3cret")));
            belleLia.isEnterpriseDatabase = true;

            toolbar.BoreholeDetails();
            toolbar.Queries();

            var executed = clsBelleliaActiveX.Calls.Where(c => c.Method == "ExecuteDialog").ToList();
            Assert.Equal(P(AllProjects, "BH Details", Clip(connection) + Clip("POINT") + Clip("BH-1") + Clip("11") + Clip("P1"), connection),
                executed[0].Parameter);
            Assert.Equal(P(AllProjects, "Queries", AllBoreholes, connection), executed[1].Parameter);
            Assert.True(belleLia.SpatialQueryActivate);
        }

        [Fact]
        public void AFenceWithoutABaselineStopsWithAMessage()
        {
            belleLia toolbar = OpenMap(withBaseline: false);
            List<string> shown = new List<string>();
            using (Timer closer = new Timer { Interval = 100 })
            {
                closer.Tick += delegate
                {
                    foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => !f.InvokeRequired && f.Modal).ToArray())
                    {
                        shown.Add(box.Text);
                        box.Close();
                    }
                };
                closer.Start();

                toolbar.OutputFence_SelectedBoreholes();
            }

            Assert.Equal(new[] { "Unable to output fence report..." }, shown);
            Assert.DoesNotContain(clsBelleliaActiveX.Calls, c => c.Method == "ExecuteDialog");
        }
    }
}
