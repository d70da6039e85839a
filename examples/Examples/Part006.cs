using System;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using Bentley.EC.DBStructure;
using Bentley.EC.DBStructure.Controls;
using Mono.Data.Sqlite;

namespace Examples
{
    /// <summary>
    /// 006: shows the connection dialog as 002 does, loads the chosen SQLite database's structure
    /// with the progress form, writes it as XML and reads it back, then opens the structure editor and prints the structure when it closes.
    /// Args: [database.sqlite] [structure.xml]; a database file that does not exist is made with
    /// two tables, a primary key, an index and a foreign key.
    /// </summary>
    public static class Part006
    {
        // The provider registered in App.config (stubs/OleDbSchemaSqlite).
        const string Provider = "SQLite (OLE DB schema stand-in)";

        public static int Run(string[] args)
        {
            string file = Path.GetFullPath(args.Length > 0 ? args[0] : "part006.sqlite");
            string xmlFile = args.Length > 1 ? args[1] : Path.ChangeExtension(file, ".xml");
            if (!File.Exists(file))
                MakeSample(file);

            string connectionString = "Data Source=" + file + ";Provider Name=" + Provider;
            using (DBEditor dlg = new DBEditor(null, connectionString, null, false))
            {
                if (dlg.ShowDialog() != DialogResult.OK)
                    return 1;
                connectionString = dlg.ConnectionString;
            }
            Console.WriteLine("Connection string: " + connectionString);

            Database db = new Database(Path.GetFileNameWithoutExtension(file));
            db.ConnectionString = connectionString;
            new DBLoadForm().LoadDatabase(db, connectionString);
            DatabaseCollection dbs = new DatabaseCollection();
            dbs.Add(db);
            Print(db);

            using (XmlWriter writer = XmlWriter.Create(xmlFile, new XmlWriterSettings { Indent = true }))
                new XmlSerializer(typeof(Database)).Serialize(writer, db);
            Database read = new Database();
            using (XmlReader reader = XmlReader.Create(xmlFile))
            {
                reader.MoveToContent();
                read.ReadXml(reader);
            }
            Console.WriteLine("XML written to {0}, read back {1}", xmlFile, Xml(read) == Xml(db) ? "equal" : "DIFFERENT");

            Application.Run(new DBStructureEditForm(dbs));
            Console.WriteLine("After the editor closed:");
            Print(db);
            return 0;
        }

        static string Xml(Database db)
        {
            StringWriter text = new StringWriter();
            using (XmlWriter writer = XmlWriter.Create(text))
                new XmlSerializer(typeof(Database)).Serialize(writer, db);
            return text.ToString();
        }

        static void Print(Database db)
        {
            Console.WriteLine("Database " + db.Name);
            foreach (Table table in db.Tables)
            {
                Console.WriteLine("  Table " + table.Name);
                foreach (Column column in table.Columns)
                    Console.WriteLine("    Column {0} {1}{2}", column.Name, column.Type.DbTypeStr, column.Nullable ? "" : " not null");
                if (table.PrimaryKey != null)
                    Console.WriteLine("    Primary key {0} ({1})", table.PrimaryKey.Name, string.Join(", ", table.PrimaryKey.Columns.Names));
                foreach (Index index in table.Indexes)
                    Console.WriteLine("    Index {0} ({1}){2}", index.Name, string.Join(", ", index.Columns.Names), index.Unique ? " unique" : "");
                foreach (ForeignKey fk in table.ForeignKeys)
                    Console.WriteLine("    Foreign key {0} ({1}) -> {2} ({3})", fk.Name, string.Join(", ", fk.Columns.Names),
                        fk.ParentTable == null ? "?" : fk.ParentTable.Name, string.Join(", ", fk.ParentColumns.Names));
            }
        }

        static void MakeSample(string file)
        {
            using (SqliteConnection con = new SqliteConnection("Data Source=" + file))
            {
                con.Open();
                SqliteCommand cmd = con.CreateCommand();
                cmd.CommandText =
                    "create table Site (SiteId integer not null primary key, Code varchar(20) not null, Name varchar(80));" +
                    "create unique index Site_Code on Site (Code);" +
                    "create table Borehole (HoleId integer not null primary key, SiteId integer not null references Site (SiteId) on delete cascade, Depth decimal(10,2));";
                cmd.ExecuteNonQuery();
            }
        }
    }
}
