// Plain stand-in for the host program's rules-data object, the one the host hands to a rules plug-in
// (clsStats.StartClass). It carries the current project database (the DAO stand-in over SQLite), the
// procedure to run, the batch mode, the outcome, and the few host services the plug-in calls. The
// host's licence level is fixed at the lowest level, which the plug-in's licence check refuses.
using System;
using System.Collections.Generic;
using Microsoft.Office.Interop.Access.Dao;

namespace RulesHost
{
    public class RulesData
    {
        public RulesData(Database project, string libraryFile)
        {
            CurrentProject = project;
            BelleliaConfig = new Config { LibraryFile = libraryFile };
            GridData = new GridData();
            Success = true;
            ErrorMessage = "";
        }

        public Database CurrentProject { get; set; }

        public string ProcedureName { get; set; }

        /// <summary>0 for an interactive run; the host's convert, import and recalculate runs are 1, 2, 3.</summary>
        public int BatchModeType { get; set; }

        public bool Success { get; set; }

        public string ErrorMessage { get; set; }

        /// <summary>The host's licence level: the basic level, always.</summary>
        public int LicenseLevel { get { return 0; } }

        public Config BelleliaConfig { get; private set; }

        public GridData GridData { get; private set; }

        /// <summary>The scripts handed to the host's script runner, in order.</summary>
        public List<string> Scripts { get; } = new List<string>();

        /// <summary>The project is a plain project database, not an enterprise one.</summary>
        public bool EnterpriseDB(ref string projectIdField, ref string projectDescField) { return false; }

        public int EnterpriseCurrPrjID { get { return 0; } }

        public string FolderPath(int folder) { return AppDomain.CurrentDomain.BaseDirectory; }

        public void RunScript(string script, bool wait) { Scripts.Add(script); }

        public bool ProjectTableFieldExistsFnB(string table, string field)
        {
            try { return CurrentProject.TableDefs[table].Fields[field] != null; }
            catch (Exception) { return false; }
        }

        /// <summary>
        /// Reads one field of the library table's row whose key (its first column) is the given value;
        /// the library is a DAO database like the project.
        /// Returns False when found, True when the table, row or field is missing.
        /// </summary>
        public bool LibraryTableDataGetFnB(string table, string key, string field, ref string value)
        {
            try
            {
                using (Database library = new Database(BelleliaConfig.LibraryFile))
                {
                    for (Recordset rows = library.OpenRecordset(table); !rows.EOF; rows.MoveNext())
                    {
                        if (Convert.ToString(rows.Fields[0].Value) != key) continue;
                        value = Convert.ToString(rows.Fields[field].Value);
                        return false;
                    }
                    return true;
                }
            }
            catch (Exception) { return true; }
        }
    }

    public class Config
    {
        public string LibraryFile { get; set; }
    }

    /// <summary>The host's grid of the open table; the plug-in only asks it to refresh.</summary>
    public class GridData
    {
        public void ForceRefresh() { }
    }
}
