// Stand-in for the iModel bridge library (IModelBridgeNET) that 026's dialog calls: no sign-in
// service and no iModel engine here, so the cloud calls answer "not signed in"; a local iModel file
// can be connected, a coordinate system of the Vendor stand-in's system library set, and the data
// file (CSV) and the import script for the geotechnical project written from what was chosen.
// The library is used both as a namespace (`using IModelBridgeNET;`) and as a class
// (`IModelBridgeNET.Initialize()` from namespace Bentley.Geotechnical.IModelBridge), so the class
// stands in Bentley.Geotechnical, where that lookup finds it before the namespace.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using IModelBridgeNET;

namespace IModelBridgeNET
{
    /// <summary>An iModel of a project in the cloud.</summary>
    public class ManagedIModel
    {
        public string Id { get; set; }
        public string iModelName { get; set; }
    }
}

namespace Bentley.Geotechnical
{
    public static class IModelBridgeNET
    {
        const string NotSignedIn = "Not signed in: the cloud service is not available here.";

        static string s_iModel;
        static string s_coordSystem = "";

        /// <summary>Signs in; false, as no sign-in service is here.</summary>
        public static bool Initialize() { return false; }

        public static void UnInitialize() { s_iModel = null; s_coordSystem = ""; }

        public static unsafe List<string> GetListOfCoordSystems()
        {
            return Bentley.GeoCoordinates.Cartographic.Library.GetMemberNames(Bentley.GeoCoordinates.Cartographic.Library.SystemLibrary).ToList();
        }

        public static List<ManagedIModel> GetIModels(string projectGuid, ref string errorMsg)
        {
            errorMsg = NotSignedIn;
            return new List<ManagedIModel>();
        }

        public static string GetProjectNameFromGuid(string projectGuid) { return string.Empty; }

        public static bool ConnectToIModel(string projectGuid, string iModelId, ref string errorMsg)
        {
            errorMsg = NotSignedIn;
            return false;
        }

        public static bool ConnectAndUpgradeIModel(ref string errorMsg, string projectGuid, string iModelId)
        {
            errorMsg = NotSignedIn;
            return false;
        }

        public static bool ConnectToLocalIModel(string fileName, ref string errorMsg)
        {
            if (!File.Exists(fileName))
            {
                errorMsg = "iModel file not found: " + fileName;
                return false;
            }
            s_iModel = Path.GetFullPath(fileName);
            return true;
        }

        public static bool DisconnectFromIModel()
        {
            s_iModel = null;
            return true;
        }

        /// <summary>The connected iModel's coordinate system: the one set, else none.</summary>
        public static string GetCoordSystem() { return s_coordSystem; }

        public static bool SetCoordSystem(string coordSystem)
        {
            string known = GetListOfCoordSystems().FirstOrDefault(c => string.Equals(c, coordSystem, StringComparison.OrdinalIgnoreCase));
            if (known == null)
                return false;
            s_coordSystem = known;
            return true;
        }

        /// <summary>Writes the data file of the connected iModel; false when none is connected.</summary>
        public static bool GenerateCsvFile(string fileName)
        {
            if (s_iModel == null)
                return false;
            File.WriteAllLines(fileName, new[] { "iModel,CoordinateSystem", Csv(s_iModel) + "," + Csv(s_coordSystem) });
            return true;
        }

        /// <summary>Writes the script that imports the data file into a project file (GPJ).</summary>
        public static bool GenerateScriptAccess(string fileName, string projectFile, string dataFilename, string overwriteOption)
        {
            return WriteScript(fileName, "GPJ", projectFile, null, dataFilename, overwriteOption);
        }

        /// <summary>Writes the script that imports the data file into a project of a SQL database.</summary>
        public static bool GenerateScriptSQL(string fileName, string projectFile, string projectId, string dataFilename, string overwriteOption)
        {
            return WriteScript(fileName, "SQL", projectFile, projectId, dataFilename, overwriteOption);
        }

        static bool WriteScript(string fileName, string projectType, string projectFile, string projectId, string dataFilename, string overwriteOption)
        {
            if (string.IsNullOrEmpty(fileName) || string.IsNullOrEmpty(projectFile) || string.IsNullOrEmpty(dataFilename))
                return false;
            var lines = new List<string> { "ProjectType=" + projectType, "ProjectFile=" + projectFile };
            if (projectId != null)
                lines.Add("ProjectId=" + projectId);
            lines.Add("DataFile=" + dataFilename);
            lines.Add("Overwrite=" + overwriteOption);
            File.WriteAllLines(fileName, lines);
            return true;
        }

        static string Csv(string value)
        {
            return "\"" + value.Replace("\"", "\"\"") + "\"";
        }
    }
}
