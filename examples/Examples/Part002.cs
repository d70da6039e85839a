using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Bentley.EC.Controls;
using Bentley.EC.DBStructure;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.EC.SchemaMapping;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Standards;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.SQLECPlugin;
using Mono.Data.Sqlite;

namespace Examples
{
    /// <summary>
    /// 002/015: does the EC framework's part for the SQL plug-in. Makes a SQLite database (CUSTOMER, ORDERS and
    /// their foreign key), generates its schema and mapping with 007 into ECSCHEMA_PATH, registers the plug-in's
    /// provider classes, opens the repository, queries, commits a change set, executes operations and closes it;
    /// with "show" it opens the framework's open-repository dialog with the plug-in's connection control.
    /// </summary>
    public static class Part002
    {
        public static int Run(string[] args)
        {
            string folder = Path.Combine(Path.GetTempPath(), "Part002");
            Directory.CreateDirectory(folder);
            string given = Environment.GetEnvironmentVariable("ECSCHEMA_PATH");
            Environment.SetEnvironmentVariable("ECSCHEMA_PATH", string.IsNullOrEmpty(given) ? folder : given + ";" + folder);
            string file = Path.Combine(folder, "shop.sqlite");
            File.Delete(file);
            using (SqliteConnection db = new SqliteConnection("Data Source=" + file))
            {
                db.Open();
                new SqliteCommand("create table CUSTOMER (ID integer primary key, NAME varchar(60), CITY varchar(40));" +
                    "create table ORDERS (ID integer primary key, CUSTOMER_ID integer references CUSTOMER (ID), AMOUNT double);" +
                    "insert into CUSTOMER values (1, 'Smith', 'Leeds'); insert into CUSTOMER values (2, 'Jones', 'York');" +
                    "insert into ORDERS values (10, 1, 25.5); insert into ORDERS values (11, 1, 12); insert into ORDERS values (12, 2, 7.25)", db).ExecuteNonQuery();
            }
            DatabaseCollection databases = new DatabaseCollection();
            Database database = databases.Add("SHOP");
            database.ConnectionString = "Data Source=" + file + ";Provider Name=SQLite (OLE DB schema stand-in)";
            new DBSchemaProvider(database.ConnectionString).LoadDatabase(database, true);
            DBSchemaGenerator generator = new DBSchemaGenerator(databases, "Shop");
            // A generated mapping maps every property read-only; the mapping editor's part: make them writable.
            foreach (ECClassMap classMap in generator.SchemaMap.ClassMaps)
                foreach (ECPropertyMap propertyMap in classMap.PropertyMaps)
                    propertyMap.IsReadOnly = false;
            generator.SaveSchemaByDefaultPath();
            generator.SaveMappingByDefaultPath();

            // The framework creates the plug-in's providers and hook handler (015's classes).
            string pluginId = ECPluginRegistry.Register(typeof(SqlDbRepositoryConnectionProvider).AssemblyQualifiedName,
                typeof(SqlDbPersistenceProvider).AssemblyQualifiedName);
            EventHookManager.RegisterEventHook(new SqlDbAuthenticationControlExtension());
            string connectionString = "Data Source=" + file + ";Provider Name=Mono Sqlite Provider";
            ConnectionInfo info = new ConnectionInfo(4);
            info.Fields[0] = new ConnectionFieldInfo("Schema", generator.Schema.FullName);
            info.Fields[1] = new ConnectionFieldInfo("Application", generator.SchemaMap.Application);
            info.Fields[2] = new ConnectionFieldInfo("Mapping", generator.SchemaMap.FullName);
            info.Fields[3] = new ConnectionFieldInfo("ConnectionString", connectionString);

            string location = LocationBuilder.BuildLocation(connectionString);
            if (Array.IndexOf(args, "show") >= 0)
            {
                using (OpenRepositoryDialog dialog = new OpenRepositoryDialog(pluginId, info))
                {
                    dialog.Location = location;
                    Console.WriteLine("dialog shows {0}", dialog.ConnectionControl == null ? "no control" : dialog.ConnectionControl.GetType().Name);
                    if (dialog.ShowDialog() == DialogResult.OK)
                    {
                        info = dialog.ConnectionInfo;
                        location = dialog.Location;
                    }
                }
            }

            ECSession session = new ECSession();
            RepositoryConnectionProvider provider = Bentley.EC.Plugin.ECPluginRegistry.GetConnectionProvider(pluginId);
            RepositoryConnection connection = provider.Open(session, location, info, null);
            Console.WriteLine("2a opened {0} at {1}: {2}", connection.RepositoryIdentifier.ECPluginID, connection.RepositoryIdentifier.Location, provider.GetState(connection, null));
            PersistenceService service = PersistenceServiceFactory.GetService();
            IECSchema schema = service.GetSchema(connection, generator.Schema.FullName);
            ECQuery count = new ECQuery(StandardClassesHelper.InstanceCountClass);
            if (schema == null)
            {
                // Another mapping was chosen in the dialog: what it opened (its classes and their instance counts), then close.
                Print("2b opened " + info.GetFieldValue("Schema") + ", instance counts", service.ExecuteQuery(connection, count, -1, null));
                provider.Close(connection, null);
                Console.WriteLine("2a closed: {0}", provider.GetState(connection, null));
                return 0;
            }
            IECClass customer = schema.GetClass("CUSTOMER");
            IECClass orders = schema.GetClass("ORDERS");
            IECRelationshipClass placed = Array.Find(schema.GetClasses(), c => c is IECRelationshipClass) as IECRelationshipClass;

            ECQuery query = new ECQuery(customer);
            query.WhereClause.Add(new PropertyExpression(RelationalOperator.EqualTo, customer["CITY"], "Leeds"));
            query.SelectClause.SelectAllProperties = false;
            query.SelectClause.SelectedProperties.Add(customer["NAME"]);
            query.SelectClause.SelectedRelatedInstances.Add(new RelatedInstanceSelectCriteria(
                new QueryRelatedClassSpecifier(placed, RelatedInstanceDirection.Forward, orders), true));
            Print("2b customers in Leeds with their orders", service.ExecuteQuery(connection, query, -1, null));
            ECQuery all = new ECQuery(orders) { MaxResults = 2 };
            Print("2b at most 2 orders", service.ExecuteQuery(connection, all, -1, null));
            Print("2b instance counts", service.ExecuteQuery(connection, count, -1, null));

            BatchExecutionController<IECInstance> controller = new BatchExecutionController<IECInstance>();
            controller.ExecutionResultAvailable += (sender, e) => Console.WriteLine("   record {0} {1}: {2}", e.Result.Operations[0].GetType().Name,
                e.Result.Instance, e.Result.Succeeded ? "ok" : e.Result.Error.Exception.Message);
            ChangeSet changes = new ChangeSet();
            changes.Add(NewCustomer(customer, "3", "Brown", "Hull"), ChangeSetElementState.Added);
            changes.Add(NewCustomer(customer, "1", "Smith", "Harrogate"), ChangeSetElementState.Changed);
            changes.Add(NewCustomer(customer, "2", "Jones", "York"), ChangeSetElementState.Added);
            IECInstance order = orders.CreateInstance();
            order.InstanceId = "12";
            changes.Add(order, ChangeSetElementState.Deleted);
            IECRelationshipInstance orderOfJones = (IECRelationshipInstance)placed.CreateInstance();
            orderOfJones.InstanceId = "2.11";
            orderOfJones.Source = NewCustomer(customer, "2", "Jones", "York");
            IECInstance order11 = orders.CreateInstance();
            order11.InstanceId = "11";
            orderOfJones.Target = order11;
            changes.Add(orderOfJones, ChangeSetElementState.Added);
            Console.WriteLine("2c commit: insert 3, update 1, insert 2 again (fails), delete order 12, relate order 11 to customer 2");
            service.CommitChangeSet(connection, changes, null, null, controller);
            ECQuery withOrders = new ECQuery(customer);
            withOrders.SelectClause.SelectedRelatedInstances.Add(new RelatedInstanceSelectCriteria(
                new QueryRelatedClassSpecifier(placed, RelatedInstanceDirection.Forward, orders), true));
            Print("2c customers and their orders", service.ExecuteQuery(connection, withOrders, -1, null));

            Console.WriteLine("2d operations");
            service.ExecuteOperation(connection, Container(NewCustomer(customer, "4", "Green", "Ripon")), new InsertOperation(), controller);
            service.ExecuteOperation(connection, Container(NewCustomer(customer, "4", "Green", "Selby")), new UpdateOperation(), controller);
            service.ExecuteOperation(connection, Container(NewCustomer(customer, "5", "White", "Wakefield"), NewCustomer(customer, "3", "Brown", "Hornsea")), new InsertOrUpdateOperation(), controller);
            service.ExecuteOperation(connection, Container(NewCustomer(customer, "2", null, null)), new DeleteOperation(), controller);
            Print("2d customers", service.ExecuteQuery(connection, new ECQuery(customer), -1, null));

            provider.Close(connection, null);
            Console.WriteLine("2a closed: {0}", provider.GetState(connection, null));
            return 0;
        }

        private static IECInstance NewCustomer(IECClass customer, string id, string name, string city)
        {
            IECInstance instance = customer.CreateInstance();
            instance.InstanceId = id;
            instance["ID"].StringValue = id;
            if (name != null)
                instance["NAME"].StringValue = name;
            if (city != null)
                instance["CITY"].StringValue = city;
            return instance;
        }

        private static Bentley.ECSystem.PageableContainer<IECInstance> Container(params IECInstance[] instances)
        {
            return new Bentley.ECSystem.PageableContainer<IECInstance>(null, instances.Length, -1, new Bentley.ECSystem.ForwardCursorDataSupplier<IECInstance>(instances));
        }

        /// <summary>The values the instance holds (not null), as name=value.</summary>
        private static List<string> Values(IECInstance instance)
        {
            List<string> values = new List<string>();
            IEnumerator<IECPropertyValue> set = instance.GetEnumerator(false);
            while (set.MoveNext())
                values.Add(set.Current.AccessString + "=" + set.Current.StringValue);
            return values;
        }

        private static void Print(string title, QueryResults results)
        {
            Console.WriteLine("{0}:", title);
            foreach (IECInstance instance in results.ElementsInAllPages)
            {
                List<string> values = Values(instance);
                Console.WriteLine("   {0} {{{1}}}", instance, string.Join(", ", values.ToArray()));
                foreach (IECRelationshipInstance related in instance.GetRelationshipInstances())
                {
                    List<string> relatedValues = Values(related.Target);
                    Console.WriteLine("      {0} -> {1} {{{2}}}", related.ClassDefinition.Name, related.Target, string.Join(", ", relatedValues.ToArray()));
                }
            }
        }
    }
}
