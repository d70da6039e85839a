using System;
using System.Collections.Generic;
using IModelBridgeNET;
using System.Windows;

namespace Bentley.Geotechnical.IModelBridge
{
    ///
    /// Command-line entry point that validates arguments and shows the bridge dialog
    /// 
    public class IModelBridge
    {
        /// <summary>
        /// Option names are matched exactly and case-sensitively, since the dictionary uses the
        /// default string comparer.
        /// </summary>
        private const string PROJECT_TYPE = "-projectType";
        private const string PROJECT_FILE = "-projectFile";
        private const string PROJECT_GUID = "-projectGuid";
        private const string PROJECT_ID = "-projectId";
        private const string DATA_FILENAME = "-dataFilename";
        private const string DIALOG_CAPTION = "-dialogCaption";
        private const string SCRIPT = "-script";
        private const string COORDINATE_SYSTEM = "-coordinateSystem";
        ///
        /// Command-Line Exit Codes
        /// 
        public enum ExitCode
        {
            Success = 0,
            InvalidArguments = 1,
            ParsingError = 2,
            /// <summary>
            /// Returned for every dialog outcome other than an explicit true result.
            /// </summary>
            Cancel = 10
        }

        ///
        /// Types of Projects support
        /// 
        public enum ValidProjectType
        {
            GPJ = 1,
            SQL = 4

        }

        ///
        /// Opens Dialog, handles Exit Code, sends command arguments to dialog
        /// 
        ///  Mains this instance.
        [STAThread]
        static int Main(string[] args)
        {
            //parse arguments, store in dictionary
            Dictionary<string, string> dictArguments = ParseArguments(args);

            //if neededparameter not found, return incorrect sintax
            if (dictArguments.Count == 0)
                return (int)ExitCode.ParsingError;
            //else if needed parameter not found, return invalid arguments
            else if (!IsValidArguments(dictArguments))
                return (int)ExitCode.InvalidArguments;
            else if (ShowTheDialog(dictArguments))
                return (int)ExitCode.Success;
            else
                return (int)ExitCode.Cancel;

        }

        ///
        /// Parses arguments.
        /// 
        ///  args.
        /// The ParseArguments.
        public static Dictionary<string, string> ParseArguments(string[] args)
        {
            Dictionary<string, string> dictStartupParams = new Dictionary<string, string>();

            try
            {

                // Arguments are read as name/value pairs: even index is the option, odd index its
                // value. For example, "-projectType 4 -projectFile a.gpj" becomes
                // {"-projectType":"4", "-projectFile":"a.gpj"}.
                for (int count = 0; count < args.Length; count += 2)
                {
                    // An odd argument count makes args[count + 1] run past the end, and a repeated
                    // option name makes Add throw; both land in the catch below.
                    dictStartupParams.Add(args[count], args[count + 1]);
                }

            }
            catch // parsing error
            {
                MessageBox.Show("Error Parsing Arguments", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                // An empty dictionary is the only signal Main reads as ParsingError. Zero
                // arguments take the same path but show no message.
                return new Dictionary<string, string>();
            }

            return dictStartupParams;
        }

        /// 
        /// Shows the missing argument message.
        /// 
        /// The missing argument.
        public static void ShowMissingArgumentMessage(string missingArgument)
        {
            MessageBox.Show("Parameter " + missingArgument + " is missing or is invalid.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
        }

        ///
        /// Ensures the command line argument parameters are valid.
        /// 
        ///  args.
        /// true if [is valid arguments] [the specified args]; otherwise, false.
        public static bool IsValidArguments(Dictionary<string, string> args)
        {
            // check the project type
            if (!args.ContainsKey(PROJECT_TYPE))
            {
                ShowMissingArgumentMessage(PROJECT_TYPE);
                return false;
            }

            int iProjectType;
            // check to make sure that is a supported project type
            if (!int.TryParse(args[PROJECT_TYPE], out iProjectType) || (iProjectType != (int)ValidProjectType.GPJ && iProjectType != (int)ValidProjectType.SQL))
            {
                MessageBox.Show("Project Type ID is invalid.", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }

            ValidProjectType projectType = (ValidProjectType)iProjectType;

            // check the project file
            if (!args.ContainsKey(PROJECT_FILE))
            {
                ShowMissingArgumentMessage(PROJECT_FILE);
                return false;
            }

            // check to make sure the project guid has been specified
            if (!args.ContainsKey(PROJECT_GUID))
            {
                ShowMissingArgumentMessage(PROJECT_GUID);
                return false;
            }

            // check to make sure the dataFilename was specified
            if (!args.ContainsKey(DATA_FILENAME))
            {
                ShowMissingArgumentMessage(DATA_FILENAME);
                return false;
            }

            // check to make sure the script was passed in
            if (!args.ContainsKey(SCRIPT))
            {
                ShowMissingArgumentMessage(SCRIPT);
                return false;
            }

            // The project ID is required only for SQL projects. GPJ may omit it.
            if (projectType == ValidProjectType.SQL)
            {
                // Check to make sure the project ID was specified
                if (!args.ContainsKey(PROJECT_ID))
                {
                    ShowMissingArgumentMessage(PROJECT_ID);
                    return false;
                }
            }

            return true;

        }

        ///
        /// Displays the dialog.
        /// 
        ///  args.
        /// true if the dialog was accepted, false otherwise.
        public static bool ShowTheDialog(Dictionary<string, string> args)
        {
            //create the IModelBridgeDialog
            Bentley.Geotechnical.IModelBridge.IModelBridgeDialog widDialog = new Bentley.Geotechnical.IModelBridge.IModelBridgeDialog();
            // int.Parse and the unchecked indexers rely on IsValidArguments having passed first,
            // as Main ensures.
            widDialog.ProjectType = (ValidProjectType)int.Parse(args[PROJECT_TYPE]);
            widDialog.ProjectFile = args[PROJECT_FILE];
            widDialog.CONNECTProjectGuid = args[PROJECT_GUID];
            widDialog.DataFilename = args[DATA_FILENAME];
            widDialog.Script = args[SCRIPT];
            if (args.ContainsKey(COORDINATE_SYSTEM))
                widDialog.CoordinateSystem = args[COORDINATE_SYSTEM];

            if (args.ContainsKey(DIALOG_CAPTION))
                widDialog.DialogCaption = args[DIALOG_CAPTION];
            // This mirrors the SQL-only check in IsValidArguments. Reading PROJECT_ID for a GPJ
            // project could throw when it is absent.
            if (widDialog.ProjectType == ValidProjectType.SQL)
                widDialog.ProjectID = args[PROJECT_ID];

            bool? bRetVal = widDialog.ShowDialog();
            // A null result, when the window closes without setting DialogResult, is treated as a
            // cancel.
            if (bRetVal.HasValue && (bool)bRetVal)
                return (true);
            else
                return (false);
        }


    }
}
