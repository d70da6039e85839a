using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Bentley.EC.DBStructure;
using Bentley.EC.SchemaMapping;
using Bentley.ECObjects.Schema;
using Mono.Data.Sqlite;

namespace Examples
{
    /// <summary>007: generates an EC schema and its mapping from the structure of a SQLite database into the last folder of
    /// ECSCHEMA_PATH (a temporary folder when unset), lists and loads it through MappingManager, validates it; its own sample
    /// database then changes (a column dropped, one added, a table renamed), and the mapping is validated against it, fixed and
    /// actualized (7c); with "show" opens the mapping picker (OpenMappingControl) on a form.</summary>
    public static class Part007
    {
        public static int Run(string[] args)
        {
            string schemaPath = Environment.GetEnvironmentVariable("ECSCHEMA_PATH");
            if (string.IsNullOrEmpty(schemaPath))
            {
                schemaPath = Path.Combine(Path.GetTempPath(), "Part007");
                Environment.SetEnvironmentVariable("ECSCHEMA_PATH", schemaPath);
            }
            string folder = schemaPath.Substring(schemaPath.LastIndexOf(';') + 1);
            Directory.CreateDirectory(folder);
            Console.WriteLine("ECSCHEMA_PATH={0}", schemaPath);

            string file = Array.Find(args, a => a != "show");
            bool sample = file == null;
            if (sample)
                file = MakeSample(folder);
            DatabaseCollection structure = LoadStructure(file);
            if (structure == null)
                return 1;
            DBSchemaGenerator generator = new DBSchemaGenerator(structure, "Demo");
            // A given file's mapping saved by an earlier run is loaded as it is, so the changes made to the database since show.
            if (!sample && MappingManager.Instance.MappingExists(generator.SchemaMap.ECSchemaFullName, generator.SchemaMap.Application, generator.SchemaMap.Version))
                Console.WriteLine("mapping {0} exists: loaded, not generated", generator.SchemaMap.FullName);
            else
            {
                foreach (IECClass ecClass in generator.Schema.GetClasses())
                    Console.WriteLine("{0} {1}: {2}", ecClass is IECRelationshipClass ? "relationship" : "class", ecClass.Name,
                        string.Join(", ", new List<IECProperty>(ecClass).ConvertAll(p => p.Name + ":" + p.Type.Name)));
                generator.SaveSchemaByDefaultPath();
                generator.SaveMappingByDefaultPath();
            }
            Bentley.ECObjects.ECObjects.AddSchemaLocater(new Bentley.ECObjects.XML.SchemaFileLocater());
            IECSchema readBack = Bentley.ECObjects.ECObjects.LocateSchema("Demo.01.00", Bentley.ECObjects.SchemaMatchType.Identical, null, null);
            foreach (IECClass ecClass in readBack.GetClasses())
                Console.WriteLine("schema read back: {0} {1}", ecClass.Name, ecClass is IECRelationshipClass
                    ? ((IECRelationshipClass)ecClass).Source.Classes[0].Name + " -> " + ((IECRelationshipClass)ecClass).Target.Classes[0].Name
                    : new List<IECProperty>(ecClass).Count + " properties");

            MappingManager manager = MappingManager.Instance;
            foreach (string schema in manager.GetMappedSchemas())
                foreach (string application in manager.GetMappedTargetApplications(schema))
                    foreach (string mapping in manager.GetMappings(schema, application))
                        Console.WriteLine("mapping {0} in {1}", mapping, manager.GetMappingDirectory(mapping));

            ECSchemaMap loaded;
            DatabaseCollection loadedDatabases = new DatabaseCollection();
            manager.LoadMapping(generator.SchemaMap.FullName, out loaded, loadedDatabases);
            Console.WriteLine("loaded {0}: {1} class maps, equal to the generated one: {2}", loaded.FullName, loaded.ClassMaps.Count,
                ToXml(loaded) == ToXml(generator.SchemaMap));

            Dictionary<string, List<ValidationResult>> errors = Validate("validation errors", loadedDatabases, loaded);

            // 7c: the database changes after its mapping was made (the example changes its own sample only).
            if (sample)
            {
                using (SqliteConnection connection = new SqliteConnection("Data Source=" + file))
                {
                    connection.Open();
                    new SqliteCommand("alter table ORDERS drop column ORDERED; alter table ORDERS add column STATUS varchar(10);" +
                        "alter table CUSTOMER rename to CLIENT", connection).ExecuteNonQuery();
                }
                Console.WriteLine("sample changed: ORDERS.ORDERED dropped, ORDERS.STATUS added, CUSTOMER renamed to CLIENT");
            }
            DatabaseCollection live = LoadStructure(file);
            if (live == null)
                return 1;
            Validate("validation errors against the live database", live, loaded);
            if (sample)
            {
                loadedDatabases["DEMO"].Tables["CUSTOMER"].Name = "CLIENT";
                new MappingFixer(loadedDatabases, loaded).FixTableName("DEMO", "CUSTOMER", "CLIENT");
                Console.WriteLine("fixed: table CUSTOMER renamed to CLIENT");
            }
            // A mapping keeps no connection string (006 writes none to XML): the plug-in gives it, as here.
            loadedDatabases["DEMO"].ConnectionString = live["DEMO"].ConnectionString;
            MappingActualizer actualizer = new MappingActualizer(loadedDatabases, loaded);
            actualizer.OnDeactivateClassMapping += c => Console.WriteLine("deactivated class map {0}", c.ECClassName);
            actualizer.OnDeactivatePropertyMapping += (c, p) => Console.WriteLine("deactivated property map {0}.{1}", c.ECClassName, p.ECPropertyName);
            actualizer.RefreshDatabaseStructure((classMap, table, pattern) => new[] { table });
            foreach (Table table in loadedDatabases["DEMO"].Tables)
                Console.WriteLine("actualized table {0}: {1}", table.Name, string.Join(", ", table.Columns.Names));
            actualizer.DeactivateInvalidMappings();
            // The schema made anew from the live database no longer has the dropped columns' properties.
            MappingFixer.RemovePropertyMapsForPropertiesNotInSchema(new DBSchemaGenerator(live, "Demo").Schema, loaded);
            foreach (ECClassMap classMap in loaded.ClassMaps)
                Console.WriteLine("class map {0} ({1}) on {2}: {3}", classMap.ECClassName, classMap.State, string.Join(", ", ToArray(classMap.Tables)),
                    string.Join(", ", classMap.PropertyMaps.Cast<ECPropertyMap>().Select(p => p.ECPropertyName + "=" + string.Join(" ", p.Columns))));
            errors = Validate("validation errors of the fixed mapping", loadedDatabases, loaded);
            if (!sample)
            {
                manager.SaveMapping(loaded, loadedDatabases);
                Console.WriteLine("saved mapping {0} in {1}", loaded.FullName, manager.GetMappingDirectory(loaded.FullName));
            }

            OpenMappingControl picker = new OpenMappingControl();
            Console.WriteLine("picker: schema {0}, application {1}, mappings {2}", picker.SelectedSchemaName, picker.SelectedTargetApplication,
                string.Join(", ", ToArray(picker.AvailableMappings)));
            if (Array.IndexOf(args, "show") >= 0)
            {
                Form form = new Form { Text = "Open mapping", ClientSize = picker.Size };
                picker.Dock = DockStyle.Fill;
                form.Controls.Add(picker);
                Application.Run(form);
            }
            return errors.Count == 0 ? 0 : 1;
        }

        /// <summary>Makes the sample database CUSTOMER(ID, NAME, CITY) and ORDERS(ID, CUSTOMER_ID, AMOUNT, ORDERED) -> CUSTOMER.</summary>
        private static string MakeSample(string folder)
        {
            string file = Path.Combine(folder, "demo.sqlite");
            File.Delete(file);
            using (SqliteConnection connection = new SqliteConnection("Data Source=" + file))
            {
                connection.Open();
                new SqliteCommand("create table CUSTOMER (ID integer primary key, NAME varchar(60), CITY varchar(40));" +
                    "create table ORDERS (ID integer primary key, CUSTOMER_ID integer references CUSTOMER (ID), AMOUNT double, ORDERED datetime)",
                    connection).ExecuteNonQuery();
            }
            return file;
        }

        /// <summary>Loads the structure of the SQLite database file through 006's DBSchemaProvider; null when it reports a failure.</summary>
        private static DatabaseCollection LoadStructure(string file)
        {
            Console.WriteLine("database structure from {0}", file);
            DatabaseCollection databases = new DatabaseCollection();
            Database database = databases.Add("DEMO");
            database.ConnectionString = "Data Source=" + file + ";FailIfMissing=True;Provider Name=SQLite (OLE DB schema stand-in)";
            DBSchemaProvider provider = new DBSchemaProvider(database.ConnectionString) { FillTableConstraints = true };
            Exception failure = null;
            provider.OnLoadingFailed += (sender, ex) => { if (failure == null) Console.WriteLine("loading failed: {0}", (failure = ex).Message); };
            provider.LoadDatabase((object)database);
            return failure == null ? databases : null;
        }

        private static Dictionary<string, List<ValidationResult>> Validate(string title, DatabaseCollection databases, ECSchemaMap map)
        {
            Dictionary<string, List<ValidationResult>> errors = new MappingValidator(databases, map).ValidateMapping();
            Console.WriteLine("{0}: {1}", title, errors.Count);
            foreach (KeyValuePair<string, List<ValidationResult>> error in errors)
                foreach (ValidationResult result in error.Value)
                    Console.WriteLine("  {0}: {1} ({2})", error.Key, result.Description, result.BrokenObjectDescription);
            return errors;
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

        private static string[] ToArray(System.Collections.Specialized.StringCollection strings)
        {
            string[] array = new string[strings.Count];
            strings.CopyTo(array, 0);
            return array;
        }
    }
}
