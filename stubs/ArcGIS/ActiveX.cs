// Stand-in for the host's ActiveX (gINTX.clsBelleliaActiveX, CLSID 64E1882E-90DA-4E8D-AB46-F6679582E535)
// that 020's toolbar drives. Its dialogs are not rebuilt: each call is recorded in Calls (for
// ExecuteDialog the dialog id and the parameter string) and answers as a dialog closed without a choice.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace gINTX
{
    [Guid("64E1882E-90DA-4E8D-AB46-F6679582E535")]
    public class clsBelleliaActiveX
    {
        /// <summary>One call that reached the ActiveX.</summary>
        public class Call
        {
            public string Method;
            public short DialogId;
            public string Parameter;
        }

        /// <summary>The calls of every instance, in order.</summary>
        public static readonly List<Call> Calls = new List<Call>();

        static void Record(string method, short dialogId, string parameter)
        {
            lock (Calls) Calls.Add(new Call { Method = method, DialogId = dialogId, Parameter = parameter });
        }

        public string Library { get { return ""; } }

        public void ExecuteDialog(short dialogId, ref string parameter)
        {
            Record("ExecuteDialog", dialogId, parameter);
            parameter = "";
        }

        public void MarkFeatureAX(string guid)
        {
            Record("MarkFeatureAX", 0, guid);
        }

        public void AboutArcGISToolbar(string appPath, string version, string programInfo, string copyright)
        {
            Record("AboutArcGISToolbar", 0, string.Join("|", appPath, version, programInfo, copyright));
        }

        public bool SelectProjectsFnB(ref string gpjList, ref string coordTable, ref string eastField, ref string northField)
        {
            Record("SelectProjectsFnB", 0, string.Join("|", gpjList, coordTable, eastField, northField));
            return false;
        }

        public string IntegrateProjectsGeoDataFnS(ref string gpjList, string coordTable, string eastField, string northField)
        {
            Record("IntegrateProjectsGeoDataFnS", 0, string.Join("|", gpjList, coordTable, eastField, northField));
            return "";
        }

        public bool PromptUserForEnterpriseDBFnB(int parentWindow, ref string server, ref string database, ref string authenticationType,
            ref string userName, ref string password, ref string providerType, ref string connectionString)
        {
            Record("PromptUserForEnterpriseDBFnB", 0, string.Join("|", parentWindow, server, database, authenticationType, userName, providerType, connectionString));
            return false;
        }
    }
}
