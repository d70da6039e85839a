using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Bentley.EC.DBStructure;
using Bentley.EC.SchemaMapping;
using Bentley.ECObjects.Schema;
using Mono.Data.Sqlite;

namespace Examples
{
    /// <summary>007: generates an EC schema and its mapping from the structure of a SQLite database into the last folder of
    /// ECSCHEMA_PATH (a temporary folder when unset), lists and loads it through MappingManager, validates it,
    /// and with "show" opens the mapping picker (OpenMappingControl) on a form.</summary>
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
            DBSchemaGenerator generator = new DBSchemaGenerator(LoadStructure(file, folder), "Demo");
            foreach (IECClass ecClass in generator.Schema.GetClasses())
                Console.WriteLine("{0} {1}: {2}", ecClass is IECRelationshipClass ? "relationship" : "class", ecClass.Name,
                    string.Join(", ", new List<IECProperty>(ecClass).ConvertAll(p => p.Name + ":" + p.Type.Name)));
            generator.SaveSchemaByDefaultPath();
            generator.SaveMappingByDefaultPath();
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

            Dictionary<string, List<ValidationResult>> errors = new MappingValidator(loadedDatabases, loaded).ValidateMapping();
            Console.WriteLine("validation errors: {0}", errors.Count);
            foreach (KeyValuePair<string, List<ValidationResult>> error in errors)
                foreach (ValidationResult result in error.Value)
                    Console.WriteLine("  {0}: {1} ({2})", error.Key, result.Description, result.BrokenObjectDescription);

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

        /// <summary>Loads the structure of the SQLite database file through 006's DBSchemaProvider; without a file,
        /// first makes one with CUSTOMER(ID, NAME, CITY) and ORDERS(ID, CUSTOMER_ID, AMOUNT, ORDERED) -> CUSTOMER.</summary>
        private static DatabaseCollection LoadStructure(string file, string folder)
        {
            if (file == null)
            {
                file = Path.Combine(folder, "demo.sqlite");
                File.Delete(file);
                using (SqliteConnection connection = new SqliteConnection("Data Source=" + file))
                {
                    connection.Open();
                    new SqliteCommand("create table CUSTOMER (ID integer primary key, NAME varchar(60), CITY varchar(40));" +
                        "create table ORDERS (ID integer primary key, CUSTOMER_ID integer references CUSTOMER (ID), AMOUNT double, ORDERED datetime)",
                        connection).ExecuteNonQuery();
                }
            }
            Console.WriteLine("database structure from {0}", file);
            DatabaseCollection databases = new DatabaseCollection();
            Database database = databases.Add("DEMO");
            database.ConnectionString = "Data Source=" + file + ";Provider Name=SQLite (OLE DB schema stand-in)";
            new DBSchemaProvider(database.ConnectionString).LoadDatabase(database, true);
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

        private static string[] ToArray(System.Collections.Specialized.StringCollection strings)
        {
            string[] array = new string[strings.Count];
            strings.CopyTo(array, 0);
            return array;
        }
    }
}
