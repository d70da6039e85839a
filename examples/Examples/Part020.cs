using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using belleLiaArcGISToolbar;
using gINTX;
using MapProgram;

namespace Examples
{
    /// <summary>
    /// 020: does the map program's part. Opens a map with a borehole layer (from the arguments,
    /// "project/borehole" items, the first two selected) and a selected baseline, creates the toolbar,
    /// runs each command and prints what reached the host's ActiveX stand-in.
    /// Arguments: [project/borehole ...]
    /// </summary>
    public static class Part020
    {
        public static int Run(string[] args)
        {
            string[] boreholes = args.Length > 0 ? args : new[] { "Site A.gpj/BH-1", "Site A.gpj/BH-2", "Site B.gpj/BH-3" };

            FeatureClass points = new FeatureClass(ArcGISUtilities.ProjectField, ArcGISUtilities.ProjectIdField, ArcGISUtilities.BoreholeField);
            FeatureLayer boreholeLayer = new FeatureLayer("belleLia boreholes", points);
            List<string> projects = new List<string>();
            for (int i = 0; i < boreholes.Length; i++)
            {
                string[] parts = boreholes[i].Split('/');
                if (!projects.Contains(parts[0])) projects.Add(parts[0]);
                Feature feature = points.Add(new Point(10 * i, 5 * i), parts[0], projects.IndexOf(parts[0]) + 1, parts[1]);
                if (i < 2) boreholeLayer.Select(feature);
            }
            FeatureClass lines = new FeatureClass("Name");
            FeatureLayer baselineLayer = new FeatureLayer("Baselines", lines);
            baselineLayer.Select(lines.Add(new Polyline(new Point(0, 0), new Point(100.5, 50), new Point(200, 0)), "A-A'"));
            Map map = new Map();
            map.AddLayer(boreholeLayer);
            map.AddLayer(baselineLayer);

            belleLia.MxDocument = new MxDocument(map);
            belleLia.GPJList = string.Join("\r\n", projects.Select(p => @"C:\gINT\Projects\" + p));
            belleLia toolbar = belleLia.Instance();

            var commands = new List<KeyValuePair<string, Action>>
            {
                Command("Borehole log: all", toolbar.OutputBoreholeLog_AllBoreholes),
                Command("Borehole log: selected", toolbar.OutputBoreholeLog_SelectedBoreholes),
                Command("Borehole log: current", toolbar.OutputBoreholeLog_CurrentBorehole),
                Command("Text tables: all", toolbar.OutputTextTables_AllBoreholes),
                Command("Text tables: selected", toolbar.OutputTextTables_SelectedBoreholes),
                Command("Text tables: current", toolbar.OutputTextTables_CurrentBorehole),
                Command("Text documents: all", toolbar.OutputTextDocs_AllBoreholes),
                Command("Text documents: selected", toolbar.OutputTextDocs_SelectedBoreholes),
                Command("Text documents: current", toolbar.OutputTextDocs_CurrentBorehole),
                Command("Site map: all", toolbar.OutputSiteMap_AllBoreholes),
                Command("Site map: selected", toolbar.OutputSiteMap_SelectedBoreholes),
                Command("Site map: current", toolbar.OutputSiteMap_CurrentBorehole),
                Command("Histogram: all", toolbar.OutputHistogram_AllBoreholes),
                Command("Histogram: selected", toolbar.OutputHistogram_SelectedBoreholes),
                Command("Histogram: current", toolbar.OutputHistogram_CurrentBorehole),
                Command("Graphs: all", toolbar.OutputGraphs_AllBoreholes),
                Command("Graphs: selected", toolbar.OutputGraphs_SelectedBoreholes),
                Command("Graphs: current", toolbar.OutputGraphs_CurrentBorehole),
                Command("Graphic text: all", toolbar.OutputGraphicTextDocs_AllBoreholes),
                Command("Graphic text: selected", toolbar.OutputGraphicTextDocs_SelectedBoreholes),
                Command("Graphic text: current", toolbar.OutputGraphicTextDocs_CurrentBorehole),
                Command("Graphic tables: all", toolbar.OutputGraphicTable_AllBoreholes),
                Command("Graphic tables: selected", toolbar.OutputGraphicTable_SelectedBoreholes),
                Command("Graphic tables: current", toolbar.OutputGraphicTable_CurrentBorehole),
                Command("Fence: all", toolbar.OutputFence_AllBoreholes),
                Command("Fence: selected", toolbar.OutputFence_SelectedBoreholes),
                Command("Fence: current", toolbar.OutputFence_CurrentBorehole),
                Command("Borehole details", toolbar.BoreholeDetails),
                Command("Borehole details, any table", toolbar.BoreholeDetailsAnyTable),
                Command("Project details", toolbar.ProjectDetails),
                Command("Associated files", toolbar.BoreholeAssociatedFiles),
                Command("Queries", toolbar.Queries),
                Command("About", toolbar.AboutArcGISToolbar),
                Command("Project selection", () => Console.WriteLine("  returned " + toolbar.SelectProjectsFnB(ref belleLia.GPJList, ref belleLia.CoordTable, ref belleLia.EastField, ref belleLia.NorthField))),
                Command("Enterprise database", () => Console.WriteLine("  returned " + toolbar.PromptUserForEnterpriseDBFnB(ref belleLia.sEntServer, ref belleLia.sEntDatabase,
                    ref belleLia.sEntAuthenticationType, ref belleLia.sEntUserName, ref belleLia.sEntPassword, ref belleLia.sEntProviderType, ref belleLia.sEntConnStr))),
                Command("Library", () => Console.WriteLine("  returned '" + toolbar.PromptForLibrary() + "'")),
            };

            foreach (var command in commands)
            {
                clsBelleliaActiveX.Calls.Clear();
                Console.WriteLine(command.Key + ":");
                command.Value();
                foreach (clsBelleliaActiveX.Call call in clsBelleliaActiveX.Calls)
                {
                    Console.WriteLine("  " + call.Method + (call.Method == "ExecuteDialog" ? " " + call.DialogId : "") + " " + Escape(call.Parameter));
                }
            }
            return 0;
        }

        static KeyValuePair<string, Action> Command(string name, Action run)
        {
            return new KeyValuePair<string, Action>(name, run);
        }

        /// <summary>Shows the control characters of a parameter string (\r, \n, \t, the others as \xNN).</summary>
        static string Escape(string parameter)
        {
            StringBuilder shown = new StringBuilder();
            foreach (char c in parameter)
            {
                if (c == '\r') shown.Append("\\r");
                else if (c == '\n') shown.Append("\\n");
                else if (c == '\t') shown.Append("\\t");
                else if (c < ' ' || c > '~') shown.Append("\\x").Append(((int)c).ToString("X2"));
                else shown.Append(c);
            }
            return shown.ToString();
        }
    }
}
