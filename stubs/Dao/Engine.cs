// Part of the DAO stand-in: the engine (DBEngine) with its default workspace, which opens and creates
// the SQLite files, lists the databases open in it and runs transactions over them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace Microsoft.Office.Interop.Access.Dao
{
    public class DBEngine
    {
        private readonly Workspace _workspace = new Workspace();

        public Workspaces Workspaces { get { return new Workspaces(_workspace); } }

        /// <summary>Opens a database file; with no name, an "ODBC;" connect string names the file in DBQ= or Database=.</summary>
        public Database OpenDatabase(string Name, object Options = null, object ReadOnly = null, object Connect = null)
        {
            string path = Name;
            string connect = Connect as string ?? "";
            if (string.IsNullOrEmpty(path))
            {
                Match m = Regex.Match(connect, @"(?:^|;)\s*(?:DBQ|Database)\s*=\s*([^;]+)", RegexOptions.IgnoreCase);
                if (!connect.TrimStart().StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) || !m.Success)
                    throw new ArgumentException("ODBC--connection to '" + connect + "' failed.");
                path = m.Groups[1].Value.Trim();
            }
            if (!File.Exists(path)) throw new FileNotFoundException("Could not find file '" + path + "'.", path);
            Database db = new Database(path, ReadOnly != null && Convert.ToBoolean(ReadOnly)) { Connect = connect };
            using (SqliteCommand cmd = db.Command("PRAGMA schema_version")) cmd.ExecuteScalar();
            return _workspace.Add(db);
        }

        /// <summary>Makes a new, empty database file; an existing file is not overwritten, and a locale given must be a collating order (";LANGID=...").</summary>
        public Database CreateDatabase(string Name, string Locale, object Option = null)
        {
            if (!string.IsNullOrEmpty(Locale) && !Locale.StartsWith(";LANGID=", StringComparison.OrdinalIgnoreCase)) throw new ArgumentException("Invalid argument.");
            if (File.Exists(Name)) throw new IOException("Database '" + Name + "' already exists.");
            return _workspace.Add(new Database(Name));
        }

        /// <summary>Writes a compacted copy of a closed database to a new file.</summary>
        public void CompactDatabase(string SrcName, string DstName, object DstLocale = null, object Options = null, object SrcLocale = null)
        {
            if (!File.Exists(SrcName)) throw new FileNotFoundException("Could not find file '" + SrcName + "'.", SrcName);
            if (File.Exists(DstName)) throw new IOException("Database '" + DstName + "' already exists.");
            File.Copy(SrcName, DstName);
            using (Database db = new Database(DstName))
            using (SqliteCommand cmd = db.Command("VACUUM")) cmd.ExecuteNonQuery();
        }

        public void BeginTrans() { _workspace.Run("BEGIN"); }

        public void CommitTrans(int Option = 0) { _workspace.Run("COMMIT"); }

        public void Rollback() { _workspace.Run("ROLLBACK"); }
    }

    public class Workspaces : IEnumerable
    {
        private readonly Workspace _default;

        internal Workspaces(Workspace w) { _default = w; }

        public int Count { get { return 1; } }

        public Workspace this[object Item] { get { if (Convert.ToInt32(Item) != 0) throw new ArgumentOutOfRangeException("Item"); return _default; } }

        public IEnumerator GetEnumerator() { yield return _default; }
    }

    public class Workspace
    {
        public Workspace() { Databases = new Databases(); }

        public Databases Databases { get; private set; }

        internal Database Add(Database db) { db.Workspace = this; Databases.List.Add(db); return db; }

        internal void Run(string sql)
        {
            foreach (Database db in Databases.List)
                using (SqliteCommand cmd = db.Command(sql)) cmd.ExecuteNonQuery();
        }
    }

    /// <summary>The databases open in a workspace, by position or name.</summary>
    public class Databases : IEnumerable
    {
        internal readonly List<Database> List = new List<Database>();

        public int Count { get { return List.Count; } }

        public Database this[object Item]
        {
            get
            {
                if (!(Item is string)) return List[Convert.ToInt32(Item)];
                Database db = List.Find(d => string.Equals(d.Name, (string)Item, StringComparison.OrdinalIgnoreCase));
                if (db == null) throw new KeyNotFoundException("Item '" + Item + "' not found in this collection.");
                return db;
            }
        }

        internal void Remove(Database db) { List.Remove(db); }

        public IEnumerator GetEnumerator() { return List.GetEnumerator(); }
    }
}
