using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Bentley.EC.DBStructure;
using Bentley.EC.SchemaMapping;
using Bentley.ECObjects.Schema;

namespace Examples
{
    /// <summary>007: generates an EC schema and its mapping from a database structure into the last folder of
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
            Directory.CreateDirectory(schemaPath.Substring(schemaPath.LastIndexOf(';') + 1));
            Console.WriteLine("ECSCHEMA_PATH={0}", schemaPath);

            DBSchemaGenerator generator = new DBSchemaGenerator(DemoStructure(), "Demo");
            foreach (IECClass ecClass in generator.Schema.GetClasses())
                Console.WriteLine("{0} {1}: {2}", ecClass is IECRelationshipClass ? "relationship" : "class", ecClass.Name,
                    string.Join(", ", new List<IECProperty>(ecClass).ConvertAll(p => p.Name + ":" + p.Type.Name)));
            generator.SaveSchemaByDefaultPath();
            generator.SaveMappingByDefaultPath();
            Bentley.ECObjects.ECObjects.AddSchemaLocater(new Bentley.ECObjects.XML.SchemaFileLocater());
            IECSchema readBack = Bentley.ECObjects.ECObjects.LocateSchema("Demo.01.00", Bentley.ECObjects.SchemaMatchType.Identical, null, null);
            Console.WriteLine("schema read back: {0} classes, relationship {1} -> {2}", readBack.GetClasses().Length,
                ((IECRelationshipClass)readBack["ORDERS_CUSTOMER"]).Source.Classes[0].Name, ((IECRelationshipClass)readBack["ORDERS_CUSTOMER"]).Target.Classes[0].Name);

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

        /// <summary>CUSTOMER(ID, NAME, CITY) and ORDERS(ID, CUSTOMER_ID, AMOUNT, ORDERED) with ORDERS.CUSTOMER_ID -> CUSTOMER.ID.</summary>
        private static DatabaseCollection DemoStructure()
        {
            DatabaseCollection databases = new DatabaseCollection();
            Database database = databases.Add("DEMO");
            Table customer = database.Tables.Add("CUSTOMER");
            AddColumns(customer, "ID", "Int32", "NAME", "String", "CITY", "String");
            Table orders = database.Tables.Add("ORDERS");
            AddColumns(orders, "ID", "Int32", "CUSTOMER_ID", "Int32", "AMOUNT", "Double", "ORDERED", "DateTime");
            ForeignKey fk = orders.ForeignKeys.Add("ORDERS_CUSTOMER", "CUSTOMER");
            fk.Columns.Add(orders.Columns["CUSTOMER_ID"]);
            fk.ParentColumns.Add(customer.Columns["ID"]);
            return databases;
        }

        private static void AddColumns(Table table, params string[] namesAndTypes)
        {
            for (int i = 0; i < namesAndTypes.Length; i += 2)
                table.Columns.Add(namesAndTypes[i]).Type.DbTypeStr = namesAndTypes[i + 1];
            table.CreatePrimaryKey("PK_" + table.Name);
            table.PrimaryKey.Columns.Add(table.Columns["ID"]);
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
