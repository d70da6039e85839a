using System;
using System.Collections.Generic;
using System.IO;
using Bentley.EC.DBStructure;
using Bentley.EC.SchemaMapping;
using Bentley.ECObjects.Schema;
using Xunit;

namespace BackEnd.Tests
{
    /// <summary>007: one class, so the tests that point ECSCHEMA_PATH at their own folder run one after another.</summary>
    public class SchemaMappingTests : IDisposable
    {
        private readonly string m_folder = Path.Combine(Path.GetTempPath(), "SchemaMappingTests" + Guid.NewGuid().ToString("N"));

        public SchemaMappingTests()
        {
            Directory.CreateDirectory(m_folder);
            Environment.SetEnvironmentVariable("ECSCHEMA_PATH", m_folder);
            // The manager keeps the mappings of its last scan; this rescan forgets the other tests' folders.
            MappingManager.Instance.GetMappedSchemas();
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("ECSCHEMA_PATH", null);
            Directory.Delete(m_folder, true);
        }

        /// <summary>CUSTOMER(ID pk, NAME), ORDERS(ORDER_NO, CUSTOMER_ID, AMOUNT) without a primary key, ORDERS.CUSTOMER_ID -> CUSTOMER.ID.</summary>
        private static DatabaseCollection Structure()
        {
            DatabaseCollection databases = new DatabaseCollection();
            Database database = databases.Add("SHOP");
            Table customer = database.Tables.Add("CUSTOMER");
            customer.Columns.Add("ID").Type.DbTypeStr = "Int32";
            customer.Columns.Add("NAME").Type.DbTypeStr = "String";
            customer.CreatePrimaryKey("PK_CUSTOMER");
            customer.PrimaryKey.Columns.Add(customer.Columns["ID"]);
            Table orders = database.Tables.Add("ORDERS");
            orders.Columns.Add("ORDER_NO").Type.DbTypeStr = "Int64";
            orders.Columns.Add("CUSTOMER_ID").Type.DbTypeStr = "Int32";
            orders.Columns.Add("AMOUNT").Type.DbTypeStr = "Decimal";
            ForeignKey fk = orders.ForeignKeys.Add("ORDERS_CUSTOMER", "CUSTOMER");
            fk.Columns.Add(orders.Columns["CUSTOMER_ID"]);
            fk.ParentColumns.Add(customer.Columns["ID"]);
            return databases;
        }

        private static string ToXml(ECSchemaMap map)
        {
            StringWriter text = new StringWriter();
            using (System.Xml.XmlWriter writer = System.Xml.XmlWriter.Create(text))
            {
                writer.WriteStartElement("ECSchemaMap");
                map.WriteXml(writer);
                writer.WriteEndElement();
            }
            return text.ToString();
        }

        [Fact]
        public void GeneratorMakesClassesPropertiesIdsAndRelationshipsFromTheStructure()
        {
            DBSchemaGenerator generator = new DBSchemaGenerator(Structure(), "Shop");
            IECSchema schema = generator.Schema;
            Assert.Equal("Shop.01.00", schema.FullName);
            Assert.Equal("long", schema["ORDERS"]["ORDER_NO"].Type.Name);
            Assert.Equal("double", schema["ORDERS"]["AMOUNT"].Type.Name);
            IECRelationshipClass relationship = (IECRelationshipClass)schema["ORDERS_CUSTOMER"];
            Assert.Same(schema["CUSTOMER"], relationship.Source.Classes[0]);
            Assert.Same(schema["ORDERS"], relationship.Target.Classes[0]);

            ECSchemaMap map = generator.SchemaMap;
            Assert.Equal("CUSTOMER.ID", map.ClassMaps["Shop.01.00:CUSTOMER"].Instance.ID[0].FullName);
            // Without a primary key, the first column whose name ends in ID is the instance ID.
            Assert.Equal("ORDERS.CUSTOMER_ID", map.ClassMaps["Shop.01.00:ORDERS"].Instance.ID[0].FullName);
            ECRelationshipMap relationshipMap = map.ClassMaps.GetRelationship("Shop.01.00:ORDERS_CUSTOMER");
            Assert.Equal("CUSTOMER.ID", relationshipMap.SourceKey[0].FullName);
            Assert.Equal("ORDERS.CUSTOMER_ID", relationshipMap.TargetKey[0].FullName);
            Assert.Throws<Exception>(() => new DBSchemaGenerator(Structure(), "1 bad name"));
        }

        [Fact]
        public void GeneratorRelatesATableWhoseNameHadToBeEncoded()
        {
            DatabaseCollection databases = Structure();
            Table lines = databases["SHOP"].Tables.Add("ORDER LINES");
            lines.Columns.Add("CUSTOMER_ID").Type.DbTypeStr = "Int32";
            ForeignKey fk = lines.ForeignKeys.Add("LINES_CUSTOMER", "CUSTOMER");
            fk.Columns.Add(lines.Columns["CUSTOMER_ID"]);
            fk.ParentColumns.Add(databases["SHOP"].Tables["CUSTOMER"].Columns["ID"]);

            IECSchema schema = new DBSchemaGenerator(databases, "Shop").Schema;
            IECRelationshipClass relationship = (IECRelationshipClass)schema["LINES_CUSTOMER"];
            Assert.Same(schema["CUSTOMER"], relationship.Source.Classes[0]);
            Assert.NotEqual("ORDER LINES", relationship.Target.Classes[0].Name);
        }

        [Fact]
        public void MappingIsSavedListedLoadedEqualAndRemoved()
        {
            DatabaseCollection structure = Structure();
            DBSchemaGenerator generator = new DBSchemaGenerator(structure, "Shop");
            generator.SaveSchemaByDefaultPath();
            generator.SaveMappingByDefaultPath();
            Assert.True(File.Exists(Path.Combine(m_folder, "Shop.01.00.ecschema.xml")));

            MappingManager manager = MappingManager.Instance;
            string name = "Shop.01.00_SampleApplication.01.00";
            Assert.Equal(new[] { name }, ToArray(manager.GetMappings("Shop.01.00", "SampleApplication")));
            Assert.Contains("Shop.01.00", ToArray(manager.GetMappedSchemas()));
            Exception duplicate = Assert.Throws<Exception>(() => manager.CreateMapping("Shop.01.00", "SampleApplication", "1.0"));
            Assert.Equal("Mapping with the name \"" + name + "\" already exists.", duplicate.Message);

            ECSchemaMap loaded;
            DatabaseCollection loadedStructure = new DatabaseCollection();
            manager.LoadMapping(name, out loaded, loadedStructure);
            Assert.Equal(ToXml(generator.SchemaMap), ToXml(loaded));
            Assert.Equal(new[] { "CUSTOMER", "ORDERS" }, loadedStructure["SHOP"].Tables.Names.ToArray());

            string verMajor, verMinor;
            manager.GetRecommendedMappingVersions("Shop.01.00", "SampleApplication", out verMajor, out verMinor);
            Assert.Equal("1.1", verMajor + "." + verMinor);

            string file = Path.Combine(manager.GetMappingDirectory(name), name + ".mapping.xml");
            File.WriteAllText(file, "not a mapping");
            Assert.StartsWith("Failed to load mapping", Assert.Throws<Exception>(() => manager.LoadMapping(name, out loaded, new DatabaseCollection())).Message);

            manager.RemoveMapping(name);
            Assert.Empty(manager.GetMappings("Shop.01.00", "SampleApplication"));
            Assert.Throws<Exception>(() => manager.LoadMapping(name, out loaded, new DatabaseCollection()));
        }

        [Fact]
        public void CustomFolderMappingsAreFoundAndCheckedAgainstTheirFileName()
        {
            DBSchemaGenerator generator = new DBSchemaGenerator(Structure(), "Shop");
            string custom = Path.Combine(m_folder, "custom");
            Environment.SetEnvironmentVariable("ECSCHEMA_PATH", custom);
            Directory.CreateDirectory(custom);
            generator.SaveSchemaByDefaultPath();
            Environment.SetEnvironmentVariable("ECSCHEMA_PATH", m_folder);
            MappingManager manager = MappingManager.Instance;
            manager.SaveMappingAs(generator.SchemaMap, generator.Database, custom);
            Assert.Empty(manager.GetMappings("Shop.01.00", "SampleApplication"));

            manager.AddCustomMappingPath(custom);
            try
            {
                Assert.Equal(new[] { "SampleApplication" }, ToArray(manager.GetMappedTargetApplications("Shop.01.00")));
                ECSchemaMap loaded;
                DatabaseCollection structure;
                manager.LoadMappingFromFile(Path.Combine(custom, "Shop.01.00_SampleApplication.01.00.mapping.xml"), out loaded, out structure);
                Assert.Equal(3, loaded.ClassMaps.Count);

                // A file whose name tells another schema than the one inside is refused.
                string renamed = Path.Combine(custom, "Other.01.00_SampleApplication.01.00.mapping.xml");
                File.Copy(Path.Combine(custom, "Shop.01.00_SampleApplication.01.00.mapping.xml"), renamed);
                Assert.Throws<Exception>(() => manager.LoadMappingFromFile(renamed, out loaded, out structure));
            }
            finally
            {
                manager.RemoveCustomMappingPath(custom);
            }
        }

        [Fact]
        public void ValidatorReportsMissingDatabaseTableAndColumn()
        {
            DatabaseCollection structure = Structure();
            ECSchemaMap map = new DBSchemaGenerator(structure, "Shop").SchemaMap;
            Assert.Empty(new MappingValidator(structure, map).ValidateMapping());

            structure["SHOP"].Tables["ORDERS"].Columns.Remove("AMOUNT");
            List<ValidationResult> column = new MappingValidator(structure, map).ValidateClassMap(map.ClassMaps["Shop.01.00:ORDERS"]);
            Assert.Equal(ErrorLevel.Column, Assert.Single(column).Level);
            Assert.Equal("AMOUNT", column[0].ColumnName);
            Assert.IsType<ECPropertyMap>(column[0].BrokenObject);

            structure["SHOP"].Tables.Remove("CUSTOMER");
            Dictionary<string, List<ValidationResult>> errors = new MappingValidator(structure, map).ValidateMapping();
            Assert.Equal(ErrorLevel.Table, errors["Shop.01.00:CUSTOMER"][0].Level);
            Assert.False(errors.ContainsKey("Shop.01.00:ORDERS_CUSTOMER"));

            map.ClassMaps["Shop.01.00:ORDERS"].DatabaseName = "GONE";
            ValidationResult database = Assert.Single(new MappingValidator(structure, map).ValidateClassMap(map.ClassMaps["Shop.01.00:ORDERS"]));
            Assert.Equal(ErrorLevel.Database, database.Level);
        }

        [Fact]
        public void ActualizerFollowsTheLiveDatabaseAndFixerRepairsRenames()
        {
            // 7c: a mapping generated from a live SQLite database, whose table then loses a column.
            string file = Path.Combine(m_folder, "shop.sqlite");
            string connectionString = "Data Source=" + file + ";Provider Name=SQLite (OLE DB schema stand-in)";
            Execute(file, "create table CUSTOMER (ID integer primary key, NAME text, CITY text)");
            DatabaseCollection structure = new DatabaseCollection();
            Database live = structure.Add("SHOP");
            new DBSchemaProvider(connectionString).LoadDatabase(live, true);
            live.ConnectionString = connectionString;
            ECSchemaMap map = new DBSchemaGenerator(structure, "Shop").SchemaMap;
            Execute(file, "alter table CUSTOMER drop column CITY");

            MappingActualizer actualizer = new MappingActualizer(structure, map);
            actualizer.RefreshDatabaseStructure((classMap, table, pattern) => new[] { table });
            Assert.Equal(new[] { "ID", "NAME" }, live.Tables["CUSTOMER"].Columns.Names.ToArray());
            List<string> deactivated = new List<string>();
            actualizer.OnDeactivateClassMapping += c => deactivated.Add(c.ECClassName);
            actualizer.OnDeactivatePropertyMapping += (c, p) => deactivated.Add(c.ECClassName + "." + p.ECPropertyName);
            actualizer.DeactivateInvalidMappings();
            Assert.Equal(new[] { "CUSTOMER.CITY" }, deactivated.ToArray());
            Assert.Equal(States.Active, map.ClassMaps["Shop.01.00:CUSTOMER"].State);

            Execute(file, "drop table CUSTOMER");
            actualizer.RefreshDatabaseStructure((classMap, table, pattern) => new[] { table });
            actualizer.DeactivateInvalidMappings();
            Assert.Equal(States.Inactive, map.ClassMaps["Shop.01.00:CUSTOMER"].State);

            DatabaseCollection renamed = Structure();
            ECSchemaMap renamedMap = new DBSchemaGenerator(renamed, "Shop").SchemaMap;
            renamed["SHOP"].Tables["ORDERS"].Name = "ORDER_LINES";
            renamed["SHOP"].Tables["CUSTOMER"].Columns["NAME"].Name = "FULL_NAME";
            Assert.NotEmpty(new MappingValidator(renamed, renamedMap).ValidateMapping());
            MappingFixer fixer = new MappingFixer(renamed, renamedMap);
            fixer.FixTableName("SHOP", "ORDERS", "ORDER_LINES");
            fixer.FixColumnName("SHOP", "CUSTOMER", "NAME", "FULL_NAME");
            Assert.Empty(new MappingValidator(renamed, renamedMap).ValidateMapping());
        }

        [Fact]
        public void PickerListsTheMappingsOfTheSelectedSchema()
        {
            DBSchemaGenerator generator = new DBSchemaGenerator(Structure(), "Shop");
            generator.SaveSchemaByDefaultPath();
            generator.SaveMappingByDefaultPath();
            using (System.Windows.Forms.Form dialog = new System.Windows.Forms.Form())
            {
                OpenMappingControl picker = new OpenMappingControl();
                dialog.Controls.Add(picker);
                dialog.Show();
                picker.SelectedSchemaName = "Shop.01.00";
                Assert.Equal("SampleApplication", picker.SelectedTargetApplication);
                Assert.Equal(new[] { "Shop.01.00_SampleApplication.01.00" }, ToArray(picker.AvailableMappings));
                Assert.Equal("Shop.01.00_SampleApplication.01.00", picker.SelectedMapping);
            }
        }

        private static void Execute(string file, string sql)
        {
            using (Mono.Data.Sqlite.SqliteConnection connection = new Mono.Data.Sqlite.SqliteConnection("Data Source=" + file))
            {
                connection.Open();
                new Mono.Data.Sqlite.SqliteCommand(sql, connection).ExecuteNonQuery();
            }
        }

        private static string[] ToArray(System.Collections.Specialized.StringCollection strings)
        {
            string[] array = new string[strings.Count];
            strings.CopyTo(array, 0);
            return array;
        }
    }
}
