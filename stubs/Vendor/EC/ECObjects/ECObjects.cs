// Stand-in for the maker's EC framework (Bentley.ECObjects): the primitive types and the registry
// of schema locaters through which a schema is found by its full name.
using System;
using System.Collections.Generic;
using System.Globalization;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects
{
    public enum SchemaMatchType { Identical, LatestReadCompatible }

    /// <summary>Finds a schema by name and version; ECObjects asks each registered locater in turn.</summary>
    public interface IECSchemaLocater
    {
        IECSchema LocateSchema(string schemaName, int versionMajor, int versionMinor, SchemaMatchType matchType, IECSchema parentSchema, object context);
    }

    public static class ECObjects
    {
        private sealed class PrimitiveType : IECPrimitiveType
        {
            public PrimitiveType(string name, Type nativeType) { Name = name; NativeCLRType = nativeType; }
            public string Name { get; private set; }
            public Type NativeCLRType { get; private set; }
            public override string ToString() { return Name; }
        }

        private static readonly Dictionary<string, IECType> s_types = new Dictionary<string, IECType>();
        private static readonly List<IECSchemaLocater> s_locaters = new List<IECSchemaLocater>();

        public static readonly IECType StringType = Primitive("string", typeof(string));
        public static readonly IECType DoubleType = Primitive("double", typeof(double));
        public static readonly IECType IntegerType = Primitive("int", typeof(int));
        public static readonly IECType LongType = Primitive("long", typeof(long));
        public static readonly IECType DateTimeType = Primitive("dateTime", typeof(DateTime));
        public static readonly IECType BooleanType = Primitive("boolean", typeof(bool));
        public static readonly IECType BinaryType = Primitive("binary", typeof(byte[]));

        private static IECType Primitive(string name, Type nativeType)
        {
            IECType type = new PrimitiveType(name, nativeType);
            s_types.Add(name, type);
            return type;
        }

        /// <summary>The primitive type written under that name, or null.</summary>
        internal static IECType GetPrimitiveType(string name)
        {
            IECType type;
            return s_types.TryGetValue(name, out type) ? type : null;
        }

        public static void AddSchemaLocater(IECSchemaLocater locater)
        {
            lock (s_locaters)
                s_locaters.Add(locater);
        }

        /// <summary>The registered locaters of that type.</summary>
        public static IList<IECSchemaLocater> FindSchemaLocater(Type locaterType)
        {
            lock (s_locaters)
                return s_locaters.FindAll(l => l.GetType() == locaterType);
        }

        /// <summary>Finds "Name.MM.mm" through the registered locaters; null when none has it.</summary>
        public static IECSchema LocateSchema(string schemaFullName, SchemaMatchType matchType, IECSchema parentSchema, object context)
        {
            string[] parts = schemaFullName.Split('.');
            int major, minor;
            if (parts.Length != 3 || !int.TryParse(parts[1], NumberStyles.None, CultureInfo.InvariantCulture, out major)
                || !int.TryParse(parts[2], NumberStyles.None, CultureInfo.InvariantCulture, out minor))
                throw new ArgumentException("Schema full name must be Name.MM.mm: " + schemaFullName, "schemaFullName");
            IECSchemaLocater[] locaters;
            lock (s_locaters)
                locaters = s_locaters.ToArray();
            foreach (IECSchemaLocater locater in locaters)
            {
                IECSchema schema = locater.LocateSchema(parts[0], major, minor, matchType, parentSchema, context);
                if (schema != null)
                    return schema;
            }
            return null;
        }
    }
}
