// Stand-in for the maker's EC framework: the schema analyzer (class hierarchy and referenced schemas,
// Bentley.ECObjects.Schema) and the standard classes and custom attributes (Bentley.ECObjects.Standards).
using System.Collections.Generic;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.Schema
{
    /// <summary>Answers questions about the classes of a schema and the schemas it references.</summary>
    public class ECSchemaAnalyzer
    {
        private readonly List<IECSchema> m_schemas = new List<IECSchema>();

        public class ECClassDescriptor
        {
            private readonly IECClass m_class;
            private readonly ECSchemaAnalyzer m_analyzer;

            internal ECClassDescriptor(ECSchemaAnalyzer analyzer, IECClass ecClass)
            {
                m_analyzer = analyzer;
                m_class = ecClass;
            }

            /// <summary>The classes derived, directly or not, from this one.</summary>
            public List<IECClass> GetDerivedClasses()
            {
                List<IECClass> derived = new List<IECClass>();
                foreach (IECSchema schema in m_analyzer.m_schemas)
                    foreach (IECClass ecClass in schema.GetClasses())
                        if (!ECClassHelper.AreEqual(ecClass, m_class) && ecClass.Is(m_class))
                            derived.Add(ecClass);
                return derived;
            }
        }

        public ECSchemaAnalyzer(bool includeStandardSchemas, params IECSchema[] schemas)
        {
            foreach (IECSchema schema in schemas)
                Collect(schema, m_schemas);
        }

        private static void Collect(IECSchema schema, List<IECSchema> schemas)
        {
            if (schema == null || schemas.Exists(s => s.FullName == schema.FullName))
                return;
            schemas.Add(schema);
            foreach (IECSchema referenced in schema.GetReferencedSchemas())
                Collect(referenced, schemas);
        }

        public ECClassDescriptor GetClassDescriptor(string schemaName, string className)
        {
            IECSchema schema = m_schemas.Find(s => s.Name == schemaName || s.FullName == schemaName);
            IECClass ecClass = schema == null ? null : schema.GetClass(className);
            if (ecClass == null)
                throw new System.ArgumentException("Class " + schemaName + ":" + className + " is not known.");
            return new ECClassDescriptor(this, ecClass);
        }

        /// <summary>The schema of that full name (found through the schema locaters) and all it references.</summary>
        public static IECSchema[] GetAllReferencedSchemas(string schemaFullName, object context)
        {
            List<IECSchema> schemas = new List<IECSchema>();
            Collect(ECObjects.LocateSchema(schemaFullName, SchemaMatchType.Identical, null, context), schemas);
            return schemas.ToArray();
        }
    }
}

namespace Bentley.ECObjects.Standards
{
    /// <summary>
    /// The custom attribute that names the property holding an instance's global id. The schemas here
    /// carry no custom attributes (their XML form has none), so no class has it.
    /// </summary>
    public class GlobalIdSpecification
    {
        public string PropertyName { get; private set; }

        public static bool ExistsOn(IECClass ecClass)
        {
            return false;
        }

        public static GlobalIdSpecification Get(IECClass ecClass)
        {
            return null;
        }
    }

    /// <summary>The standard classes the framework answers queries with (instance counts).</summary>
    public static class StandardClassesHelper
    {
        private static readonly ECSchema s_schema = CreateSchema();

        private static ECSchema CreateSchema()
        {
            ECSchema schema = new ECSchema("Bentley_Standard_Classes", 1, 0, "bsca");
            ECClass count = new ECClass("InstanceCount");
            count.Add(new ECProperty("ECSchemaName", ECObjects.StringType));
            count.Add(new ECProperty("ECClassName", ECObjects.StringType));
            count.Add(new ECProperty("Count", ECObjects.IntegerType));
            schema.AddClass(count);
            return schema;
        }

        /// <summary>Query it to count the instances of classes (ECSchemaName, ECClassName, Count).</summary>
        public static IECClass InstanceCountClass
        {
            get { return s_schema.GetClass("InstanceCount"); }
        }

        public static IECInstance CreateInstanceCountInstance(string schemaFullName, string className, int count)
        {
            IECInstance instance = InstanceCountClass.CreateInstance();
            instance.InstanceId = schemaFullName + ":" + className;
            instance["ECSchemaName"].StringValue = schemaFullName;
            instance["ECClassName"].StringValue = className;
            instance["Count"].IntValue = count;
            return instance;
        }
    }
}
