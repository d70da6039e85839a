using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using Bentley.EC.DBStructure;
using Bentley.EC.DBStructure.Controls;
using Mono.Data.Sqlite;
using Xunit;

namespace BackEnd.Tests
{
    public class DBStructureTests
    {
        // Registered in App.config (stubs/OleDbSchemaSqlite).
        const string Provider = "SQLite (OLE DB schema stand-in)";

        static Database Sample()
        {
            DatabaseCollection dbs = new DatabaseCollection();
            Database db = dbs.Add("Sample");
            Table site = db.Tables.Add("Site");
            site.Columns.Add("SiteId").Type.DbType = DbType.Int32;
            Column code = site.Columns.Add("Code");
            code.Type.DbType = DbType.String;
            code.Type.MaxLength = 20;
            site.CreatePrimaryKey("Site_PK");
            site.PrimaryKey.Columns.Add("SiteId");
            Index index = site.Indexes.Add("Site_Code");
            index.Unique = true;
            index.Columns.Add("Code");
            Table hole = db.Tables.Add("Borehole");
            hole.Columns.Add("HoleId").Type.DbType = DbType.Int32;
            hole.Columns.Add("SiteId").Type.DbType = DbType.Int32;
            ForeignKey fk = hole.ForeignKeys.Add("Hole_Site", "Site");
            fk.Columns.Add("SiteId");
            fk.ParentColumns.Add("SiteId");
            fk.DeleteRule = ForeignKeyRule.CASCADE;
            return db;
        }

        static string Xml(Database db)
        {
            StringWriter text = new StringWriter();
            using (XmlWriter writer = XmlWriter.Create(text))
                new XmlSerializer(typeof(Database)).Serialize(writer, db);
            return text.ToString();
        }

        static Database Read(string xml)
        {
            Database db = new Database();
            using (XmlReader reader = XmlReader.Create(new StringReader(xml)))
            {
                reader.MoveToContent();
                db.ReadXml(reader);
            }
            return db;
        }

        [Fact]
        public void StructureWrittenAsXmlReadsBackEqual()
        {
            Database db = Sample();
            string xml = Xml(db);
            Database read = Read(xml);

            Assert.Equal(xml, Xml(read));
            Table site = read.Tables["SITE"];
            Assert.Equal(new[] { "SITEID" }, site.PrimaryKey.Columns.Names.ToArray());
            Assert.True(site.Indexes["SITE_CODE"].Unique);
            ForeignKey fk = read.Tables["BOREHOLE"].ForeignKeys["HOLE_SITE"];
            Assert.Same(site, fk.ParentTable);
            Assert.Same(site.Columns["SITEID"], fk.ParentColumns[0]);
            Assert.Equal(ForeignKeyRule.CASCADE, fk.DeleteRule);
        }

        [Fact]
        public void XmlWithUnknownColumnsIsRefused()
        {
            string xml = Xml(Sample());
            Assert.Throws<ForeignKeyBrokenParentColumnReferenceException>(() => Read(xml.Replace("ParentColumnReference name=\"SITEID\"", "ParentColumnReference name=\"NOPE\"")));
            Exception ex = Assert.ThrowsAny<Exception>(() => Read(xml.Replace("ColumnReference name=\"CODE\"", "ColumnReference name=\"NOPE\"")));
            Assert.Contains("NOPE", ex.Message);
        }

        [Fact]
        public void ForeignKeyValidationFindsSizeAndTypeMismatches()
        {
            Database db = Sample();
            Table site = db.Tables["SITE"];
            ForeignKey fk = db.Tables["BOREHOLE"].ForeignKeys["HOLE_SITE"];
            fk.Validate();
            fk.ParentColumns.Clear();
            fk.ParentColumns.Add("Code");
            Assert.Throws<ForeignKeyColumnTypeMismatchException>(() => fk.Validate());
            fk.ParentColumns.Add("SiteId");
            Assert.Throws<ForeignKeyCollectionsDifferentSizeException>(() => fk.Validate());
            Assert.Throws<PrimaryKeyAlreadyExistException>(() => site.CreatePrimaryKey("Other"));
        }

        [Fact]
        public void WholeNumberDecimalsConvertToATypeThatHoldsTheirPrecision()
        {
            Database db = new DatabaseCollection().Add("D");
            ColumnType type = db.Tables.Add("T").Columns.Add("C").Type;
            type.DbTypeStr = "Decimal";
            type.Precision = 3;
            Assert.Equal((short)500, type.ConvertValue(500));
            type.Precision = 10;
            Assert.Equal(9999999999L, type.ConvertValue(9999999999m));
            type.DbType = DbType.VarNumeric;
            Assert.Equal(typeof(long), Read(Xml(db)).Tables["T"].Columns["C"].Type.Type);
        }

        [Fact]
        public void LiveSqliteDatabaseLoadsTablesAndKeys()
        {
            string file = Path.Combine(Path.GetTempPath(), "dbstructure-" + Guid.NewGuid().ToString("N") + ".sqlite");
            using (SqliteConnection con = new SqliteConnection("Data Source=" + file))
            {
                con.Open();
                SqliteCommand cmd = con.CreateCommand();
                cmd.CommandText =
                    "create table Site (SiteId integer not null primary key, Code varchar(20) not null, Name text);" +
                    "create unique index Site_Code on Site (Code);" +
                    "create table Borehole (HoleId integer not null, SiteId integer references Site (SiteId) on delete cascade, Depth decimal(10,2), primary key (HoleId));";
                cmd.ExecuteNonQuery();
            }
            try
            {
                Database db = new Database("Live");
                new DatabaseCollection().Add(db);
                DBSchemaProvider provider = new DBSchemaProvider("Data Source=" + file + ";Provider Name=" + Provider);
                Exception failure = null;
                provider.OnLoadingFailed += (s, ex) => failure = ex;
                provider.FillTableConstraints = true;
                provider.LoadDatabase((object)db);

                Assert.Null(failure);
                Assert.Equal(new[] { "BOREHOLE", "SITE" }, db.Tables.Names.ToArray());
                Table site = db.Tables["SITE"];
                Assert.Equal(new[] { "SITEID", "CODE", "NAME" }, site.Columns.Names.ToArray());
                Assert.Equal(20, site.Columns["CODE"].Type.MaxLength);
                Assert.False(site.Columns["CODE"].Nullable);
                Assert.Equal(new[] { "SITEID" }, site.PrimaryKey.Columns.Names.ToArray());
                Assert.Equal(new[] { "CODE" }, site.Indexes["SITE_CODE"].Columns.Names.ToArray());
                Table hole = db.Tables["BOREHOLE"];
                Assert.Equal(DbType.Decimal, hole.Columns["DEPTH"].Type.DbType);
                Assert.Equal(2, hole.Columns["DEPTH"].Type.Scale);
                ForeignKey fk = hole.ForeignKeys[0];
                Assert.Same(site, fk.ParentTable);
                Assert.Equal(new[] { "SITEID" }, fk.Columns.Names.ToArray());
                Assert.Equal(ForeignKeyRule.CASCADE, fk.DeleteRule);
                Assert.Equal(Xml(db), Xml(Read(Xml(db))));
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void BadConnectionStringsFailToOpen()
        {
            Assert.Throws<FailedToOpenConnectionException>(() => new DBSchemaProvider(""));
            Assert.Throws<FailedToOpenConnectionException>(() => new DBSchemaProvider("Data Source=x;Provider Name=No such provider"));

            // A file that cannot be opened is reported through OnLoadingFailed, not thrown.
            Exception failure = null;
            DBSchemaProvider provider = new DBSchemaProvider("Data Source=/nonexistent/dir/x.sqlite;Provider Name=" + Provider);
            provider.OnLoadingFailed += (s, ex) => failure = ex;
            provider.LoadDatabase((object)new Database("X"));
            Assert.IsType<FailedToOpenConnectionException>(failure);
        }

        [Fact]
        public void ConnectionDialogKeepsProviderAndProperties()
        {
            using (DBEditor dlg = new DBEditor(null, "Data Source=/tmp/a.sqlite;Provider Name=" + Provider, null, false))
            {
                DbConnectionStringBuilderCheck(dlg.ConnectionString);
            }
        }

        static void DbConnectionStringBuilderCheck(string connectionString)
        {
            System.Data.Common.DbConnectionStringBuilder builder = new System.Data.Common.DbConnectionStringBuilder();
            builder.ConnectionString = connectionString;
            Assert.Equal("/tmp/a.sqlite", builder["Data Source"]);
            Assert.Equal(Provider, builder["Provider Name"]);
        }

        [Fact]
        public void EditorTreeFollowsAddRemoveAndRename()
        {
            Database db = Sample();
            DatabaseCollection dbs = new DatabaseCollection();
            dbs.Add(db);
            using (TreeView view = new TreeView())
            {
                DataBaseTree tree = new DataBaseTree(dbs, view);
                tree.Refresh();
                TreeNode tables = view.Nodes[0].Nodes[0].Nodes[0];
                Assert.Equal(new[] { "SITE", "BOREHOLE" }, Texts(tables));

                Table added = db.Tables.Add("Sample2");
                Assert.Equal(new[] { "SITE", "BOREHOLE", "SAMPLE2" }, Texts(tables));
                added.Name = "Renamed";
                Assert.Equal(new[] { "SITE", "BOREHOLE", "RENAMED" }, Texts(tables));
                db.Tables.Remove("RENAMED");
                Assert.Equal(new[] { "SITE", "BOREHOLE" }, Texts(tables));

                Table site = db.Tables["SITE"];
                TreeNode indexes = tables.Nodes[0].Nodes[2];
                site.Indexes.Add("Site_Name");
                Assert.Equal(new[] { "SITE_CODE", "SITE_NAME" }, Texts(indexes));
                site.Indexes.Remove("SITE_CODE");
                Assert.Equal(new[] { "SITE_NAME" }, Texts(indexes));
                tree.Dispose();
            }
        }

        static string[] Texts(TreeNode node)
        {
            string[] texts = new string[node.Nodes.Count];
            for (int i = 0; i < texts.Length; i++)
                texts[i] = node.Nodes[i].Text;
            return texts;
        }
    }
}
