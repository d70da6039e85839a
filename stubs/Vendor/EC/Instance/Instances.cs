// Stand-in for the maker's EC framework (Bentley.ECObjects.Instance and Bentley.ECObjects.XML):
// instances and relationship instances of the in-memory classes, their property values and
// change events, cloning, and the instances written as XML and read back.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using Bentley.Collections;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.Instance
{
    /// <summary>Names an instance: its schema (or type system), class and id.</summary>
    public partial class ECKey
    {
        public ECKey(string schemaName, string className, string instanceId)
        {
            SchemaName = schemaName;
            ClassName = className;
            InstanceId = instanceId;
        }

        public string SchemaName { get; private set; }
        public string ClassName { get; private set; }
        public string InstanceId { get; private set; }
    }

    public class ECObjectsException : Exception
    {
        public ECObjectsException(string message) : base(message) { }

        /// <summary>A class whose schema is not known.</summary>
        [Serializable]
        public class ClassHasNoSchema : ECObjectsException
        {
            public ClassHasNoSchema(string className) : base("Class " + className + " belongs to no schema.") { }
        }
    }

    public interface IECPropertyValue
    {
        IECProperty Property { get; }
        IECInstance Instance { get; }
        string AccessString { get; }
        IECType Type { get; }
        bool IsNull { get; }
        bool IsAlwaysNull { get; }
        bool IsStruct { get; }
        bool IsArray { get; }
        bool IsPrimitive { get; }
        int IntValue { get; set; }
        double DoubleValue { get; set; }
        string StringValue { get; set; }
        object NativeValue { get; set; }
        void SetToNull();
    }

    public class ECPropertyValueChangedEventArgs : EventArgs
    {
        public ECPropertyValueChangedEventArgs(IECPropertyValue propertyValue)
        {
            PropertyValue = propertyValue;
        }

        public IECPropertyValue PropertyValue { get; private set; }
    }

    public delegate void ECPropertyValueChangedHandler(object sender, ECPropertyValueChangedEventArgs args);

    public interface IECInstance : IECNamedValueContainer, IEnumerable<IECPropertyValue>, IExtendable
    {
        event ECArrayCountChangedHandler ECArrayCountChanged;
        string InstanceId { get; set; }
        IECClass ClassDefinition { get; }
        /// <summary>The instance's enabler (its name and label), or null.</summary>
        IECNamed Enabler { get; set; }
        /// <summary>The value of the class's property of that name, or null when the class has none.</summary>
        IECPropertyValue this[string propertyName] { get; }
        IECPropertyValue GetPropertyValue(string propertyName);
        IECPropertyValue FindPropertyValue(string accessString, bool includeNulls, bool includeStructs, bool includeArrays);
        /// <summary>The values of the class's properties; without includeNulls only those set.</summary>
        IEnumerator<IECPropertyValue> GetEnumerator(bool includeNulls);
        /// <summary>Unsets the value.</summary>
        void RemoveValue(IECPropertyValue value);
        IECRelationshipInstanceCollection GetRelationshipInstances();
        event ECPropertyValueChangedHandler ECPropertyValueChanged;
        IECInstance Clone();
        /// <summary>Raises ECPropertyValueChanged, as an editor does after it sets a value.</summary>
        void OnECPropertyValueChanged(IECPropertyValue value);
    }

    public interface IECRelationshipInstance : IECInstance
    {
        IECInstance Source { get; set; }
        IECInstance Target { get; set; }
    }

    /// <summary>The relationship instances of an instance (its owner).</summary>
    public interface IECRelationshipInstanceCollection : ICollection<IECRelationshipInstance>
    {
        IECInstance Owner { get; }
    }

    internal class ECRelationshipInstanceCollection : List<IECRelationshipInstance>, IECRelationshipInstanceCollection
    {
        public ECRelationshipInstanceCollection(IECInstance owner) { Owner = owner; }
        public IECInstance Owner { get; private set; }
    }

    /// <summary>A value with named members, made on first access.</summary>
    public interface IECStructValue : IECPropertyValue, IEnumerable<IECPropertyValue>, IECNamedValueContainer
    {
        IECPropertyValue this[string propertyName] { get; }
    }

    public interface IECArrayValue : IECPropertyValue, IEnumerable<IECPropertyValue>
    {
        int Count { get; }
        /// <summary>The member at index; the array grows to reach it.</summary>
        IECPropertyValue this[int index] { get; }
    }

    /// <summary>A struct member or an array item: a string value with members or items of its own, made on first access.</summary>
    internal class ECCompositeValue : IECStructValue, IECArrayValue
    {
        private readonly IECInstance m_instance;
        internal readonly List<IECPropertyValue> Members = new List<IECPropertyValue>();
        internal readonly List<IECPropertyValue> Items = new List<IECPropertyValue>();

        public ECCompositeValue(IECInstance instance, string accessString)
        {
            m_instance = instance;
            Property = new ECProperty(accessString, ECObjects.StringType);
        }

        public IECClass ClassDefinition { get { return Property.Type as IECClass; } }
        public IECPropertyValue FindPropertyValue(string accessString, bool includeNulls, bool includeStructs, bool includeArrays) { return ((IECStructValue)this)[accessString]; }
        public IECProperty Property { get; private set; }
        public IECInstance Instance { get { return m_instance; } }
        public string AccessString { get { return Property.Name; } }
        public IECType Type { get { return Property.Type; } }
        public bool IsNull { get { return StringValue == null; } }
        public bool IsAlwaysNull { get { return false; } }
        public bool IsStruct { get { return Members.Count > 0; } }
        public bool IsArray { get { return Items.Count > 0; } }
        public bool IsPrimitive { get { return true; } }
        public string StringValue { get; set; }
        public object NativeValue { get { return StringValue; } set { StringValue = value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture); } }
        public int IntValue { get { return Convert.ToInt32(StringValue, CultureInfo.InvariantCulture); } set { NativeValue = value; } }
        public double DoubleValue { get { return Convert.ToDouble(StringValue, CultureInfo.InvariantCulture); } set { NativeValue = value; } }
        public void SetToNull() { StringValue = null; }

        public IECPropertyValue this[string propertyName]
        {
            get
            {
                IECPropertyValue member = Members.Find(v => v.AccessString == propertyName);
                if (member == null)
                {
                    member = new ECCompositeValue(m_instance, propertyName);
                    Members.Add(member);
                }
                return member;
            }
        }

        public int Count { get { return Items.Count; } }

        public IECPropertyValue this[int index]
        {
            get
            {
                while (Items.Count <= index)
                    Items.Add(new ECCompositeValue(m_instance, AccessString));
                return Items[index];
            }
        }

        /// <summary>Never set: no value, no members, no items.</summary>
        internal bool IsEmpty { get { return StringValue == null && Members.Count == 0 && Items.Count == 0; } }

        public IEnumerator<IECPropertyValue> GetEnumerator() { return Members.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>Several instance lists shown together (e.g. by a property pane).</summary>
    public class ECInstanceListSet : List<ECInstanceList> { }

    /// <summary>Writes an instance as XML: an element per property, struct members nested, array items repeated, values never set left out.</summary>
    public class ECInstanceXmlStreamWriter : IDisposable
    {
        readonly Stream m_stream;
        readonly Encoding m_encoding;

        public ECInstanceXmlStreamWriter(Stream stream, Encoding encoding)
        {
            m_stream = stream;
            m_encoding = encoding;
            Indent = 2;
        }

        public bool Unformatted { get; set; }
        public int Indent { get; set; }

        public void Serialize(IECInstance instance)
        {
            XmlWriterSettings settings = new XmlWriterSettings { Encoding = m_encoding, Indent = !Unformatted, IndentChars = new string(' ', Indent) };
            using (XmlWriter writer = XmlWriter.Create(m_stream, settings))
            {
                writer.WriteStartElement(instance.ClassDefinition.Name, null == instance.ClassDefinition.Schema ? "" : instance.ClassDefinition.Schema.FullName);
                foreach (IECProperty property in instance.ClassDefinition.AllProperties())
                {
                    ECCompositeValue composite = ((ECInstance)instance).FindComposite(property.Name);
                    IECPropertyValue value = instance[property.Name];
                    if (composite != null && !composite.IsEmpty)
                        WriteComposite(writer, composite);
                    else if (!value.IsNull)
                        writer.WriteElementString(property.Name, value.StringValue);
                }
                writer.WriteEndElement();
            }
        }

        static void WriteComposite(XmlWriter writer, ECCompositeValue value)
        {
            if (value.IsEmpty)
                return;
            if (value.Count > 0)
            {
                foreach (ECCompositeValue item in value.Items)
                    WriteComposite(writer, item);
                return;
            }
            writer.WriteStartElement(value.AccessString);
            if (null != value.StringValue)
                writer.WriteString(value.StringValue);
            foreach (ECCompositeValue member in value.Members)
                WriteComposite(writer, member);
            writer.WriteEndElement();
        }

        public void Dispose() { m_stream.Dispose(); }
    }

    public class ECInstanceList : List<IECInstance>
    {
    }

    /// <summary>A property's value in an instance, held as the CLR type of the property's primitive type.</summary>
    internal class ECPropertyValue : IECStructValue, IECArrayValue
    {
        private readonly ECInstance m_instance;

        public ECPropertyValue(ECInstance instance, IECProperty property)
        {
            m_instance = instance;
            Property = property;
        }

        public IECClass ClassDefinition { get { return Property.Type as IECClass; } }
        public IECPropertyValue FindPropertyValue(string accessString, bool includeNulls, bool includeStructs, bool includeArrays) { return ((IECStructValue)this)[accessString]; }
        public IECProperty Property { get; private set; }
        public IECInstance Instance { get { return m_instance; } }
        public string AccessString { get { return Property.Name; } }
        public IECType Type { get { return Property.Type; } }
        public bool IsArray { get { return false; } }
        public bool IsAlwaysNull { get { return false; } }
        public bool IsStruct { get { return false; } }
        public bool IsPrimitive { get { return Property.Type is IECPrimitiveType; } }
        public bool IsNull { get { return NativeValue == null; } }

        public object NativeValue
        {
            get { object value; return m_instance.Values.TryGetValue(Property.Name, out value) ? value : null; }
            set { m_instance.Values[Property.Name] = value == null || value is DBNull ? null : ToNative(value); }
        }

        public string StringValue
        {
            get
            {
                object value = NativeValue;
                if (value is DateTime)
                    return ((DateTime)value).ToString("o", CultureInfo.InvariantCulture);
                return value == null ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
            }
            set { NativeValue = value; }
        }

        public int IntValue
        {
            get { return Convert.ToInt32(NativeValue, CultureInfo.InvariantCulture); }
            set { NativeValue = value; }
        }

        public double DoubleValue
        {
            get { return Convert.ToDouble(NativeValue, CultureInfo.InvariantCulture); }
            set { NativeValue = value; }
        }

        public void SetToNull()
        {
            m_instance.Values[Property.Name] = null;
        }

        private object ToNative(object value)
        {
            IECPrimitiveType primitive = Property.Type as IECPrimitiveType;
            Type type = primitive == null ? null : primitive.NativeCLRType;
            if (type == null || type.IsInstanceOfType(value) || type == typeof(byte[]))
                return value;
            if (type == typeof(bool) && value is string)
            {
                bool b;
                if (bool.TryParse((string)value, out b))
                    return b;
                return Convert.ToDouble(value, CultureInfo.InvariantCulture) != 0;
            }
            if (type == typeof(DateTime) && value is string)
                return DateTime.Parse((string)value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
            return Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }

        public override string ToString() { return StringValue; }

        /// <summary>Used as a struct or an array, the value keeps its members or items in the instance.</summary>
        private ECCompositeValue Composite { get { return m_instance.Composite(Property.Name); } }
        public IECPropertyValue this[string propertyName] { get { return Composite[propertyName]; } }
        public int Count { get { return Composite.Count; } }
        public IECPropertyValue this[int index] { get { return Composite[index]; } }
        public IEnumerator<IECPropertyValue> GetEnumerator() { return Composite.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class ECInstance : IECInstance, ICloneable
    {
        internal readonly Dictionary<string, object> Values = new Dictionary<string, object>();
        private readonly Dictionary<string, ECCompositeValue> m_composites = new Dictionary<string, ECCompositeValue>();

        internal ECCompositeValue Composite(string propertyName)
        {
            ECCompositeValue composite;
            if (!m_composites.TryGetValue(propertyName, out composite))
                m_composites[propertyName] = composite = new ECCompositeValue(this, propertyName);
            return composite;
        }

        internal ECCompositeValue FindComposite(string propertyName)
        {
            ECCompositeValue composite;
            return m_composites.TryGetValue(propertyName, out composite) ? composite : null;
        }
        private ECRelationshipInstanceCollection m_relationships;
        private OptimizedDictionary<object> m_extendedData;

        public ECInstance(IECClass ecClass)
        {
            ClassDefinition = ecClass;
        }

        public string InstanceId { get; set; }
        public IECClass ClassDefinition { get; private set; }
        public IECNamed Enabler { get; set; }
        public event ECPropertyValueChangedHandler ECPropertyValueChanged;
        public event ECArrayCountChangedHandler ECArrayCountChanged;

        public IAddAndSetNamedValues<object> ExtendedDataValueSetter
        {
            get { return OptimizedDictionary<object>.GetToAddAndSetNamedValues(ref m_extendedData); }
        }

        public IReadAndRemoveNamedValues<object> ExtendedData
        {
            get { return OptimizedDictionary<object>.GetToReadAndRemoveNamedValues(m_extendedData); }
        }

        public IECPropertyValue this[string propertyName]
        {
            get { return GetPropertyValue(propertyName); }
        }

        public IECPropertyValue GetPropertyValue(string propertyName)
        {
            foreach (IECProperty property in ClassDefinition.AllProperties())
                if (property.Name == propertyName)
                    return new ECPropertyValue(this, property);
            return null;
        }

        public IECPropertyValue FindPropertyValue(string accessString, bool includeNulls, bool includeStructs, bool includeArrays)
        {
            IECPropertyValue value = GetPropertyValue(accessString);
            return value == null || (value.IsNull && !includeNulls) ? null : value;
        }

        public void RemoveValue(IECPropertyValue value)
        {
            Values.Remove(value.AccessString);
        }

        public IECRelationshipInstanceCollection GetRelationshipInstances()
        {
            if (m_relationships == null)
                m_relationships = new ECRelationshipInstanceCollection(this);
            return m_relationships;
        }

        /// <summary>Raises ECPropertyValueChanged, as an editor does after it sets a value.</summary>
        public void OnECPropertyValueChanged(IECPropertyValue value)
        {
            if (ECPropertyValueChanged != null)
                ECPropertyValueChanged(this, new ECPropertyValueChangedEventArgs(value));
        }

        public IEnumerator<IECPropertyValue> GetEnumerator(bool includeNulls)
        {
            // A list's enumerator, so that callers may Reset it.
            List<IECPropertyValue> values = new List<IECPropertyValue>();
            foreach (IECProperty property in ClassDefinition.AllProperties())
                if (includeNulls || Values.ContainsKey(property.Name) && Values[property.Name] != null)
                    values.Add(new ECPropertyValue(this, property));
            return values.GetEnumerator();
        }

        public IEnumerator<IECPropertyValue> GetEnumerator()
        {
            return GetEnumerator(true);
        }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        /// <summary>A copy with the same id, values and extended data, and no event handlers or relationships.</summary>
        public virtual IECInstance Clone()
        {
            ECInstance copy = (ECInstance)ClassDefinition.CreateInstance();
            copy.InstanceId = InstanceId;
            copy.Enabler = Enabler;
            foreach (KeyValuePair<string, object> pair in Values)
                copy.Values[pair.Key] = pair.Value;
            if (m_extendedData != null)
                foreach (KeyValuePair<string, object> pair in m_extendedData)
                    copy.ExtendedDataValueSetter[pair.Key] = pair.Value;
            IECRelationshipInstance relationship = this as IECRelationshipInstance;
            if (relationship != null)
            {
                ((IECRelationshipInstance)copy).Source = relationship.Source;
                ((IECRelationshipInstance)copy).Target = relationship.Target;
            }
            return copy;
        }

        object ICloneable.Clone() { return Clone(); }

        public override string ToString() { return ClassDefinition.Name + ":" + InstanceId; }
    }

    public class ECRelationshipInstance : ECInstance, IECRelationshipInstance
    {
        public ECRelationshipInstance(IECRelationshipClass relationshipClass) : base(relationshipClass) { }

        public IECInstance Source { get; set; }
        public IECInstance Target { get; set; }
    }
}

namespace Bentley.ECObjects.Schema
{
    using Bentley.ECObjects.Instance;

    /// <summary>A class of a relationship end.</summary>
    public interface IECRelationshipConstraintClass
    {
        IECClass Class { get; }
    }

    public static class ECRelationshipConstraintExtensions
    {
        private sealed class ConstraintClass : IECRelationshipConstraintClass
        {
            public ConstraintClass(IECClass ecClass) { Class = ecClass; }
            public IECClass Class { get; private set; }
        }

        public static IECRelationshipConstraintClass[] GetClasses(this IECRelationshipConstraint constraint)
        {
            return Array.ConvertAll(constraint.Classes, c => (IECRelationshipConstraintClass)new ConstraintClass(c));
        }

        public static int GetClassCount(this IECRelationshipConstraint constraint)
        {
            return constraint.Classes.Length;
        }
    }

    public interface IECCustomAttributeContainer
    {
        void SetCustomAttribute(IECInstance attribute);
    }

    /// <summary>The class members of the stand-in kept beside the classes: base classes, custom attributes, instances.</summary>
    public static class ECClassExtensions
    {
        private static readonly ConditionalWeakTable<object, List<object>> s_attributes = new ConditionalWeakTable<object, List<object>>();

        public static IECInstance CreateInstance(this IECClass ecClass)
        {
            IECRelationshipClass relationshipClass = ecClass as IECRelationshipClass;
            return relationshipClass != null ? new ECRelationshipInstance(relationshipClass) : new ECInstance(ecClass);
        }

        /// <summary>True for the class itself and for any class that derives from it.</summary>
        public static bool Is(this IECClass ecClass, IECClass other)
        {
            if (ecClass == null || other == null)
                return false;
            if (ecClass == other || (ecClass.Name == other.Name && ecClass.Schema == other.Schema))
                return true;
            foreach (IECClass baseClass in ecClass.BaseClasses)
                if (baseClass.Is(other))
                    return true;
            return false;
        }

        /// <summary>The class's own properties, then those of its base classes not hidden by one of its own.</summary>
        public static IEnumerable<IECProperty> AllProperties(this IECClass ecClass)
        {
            List<string> seen = new List<string>();
            foreach (IECProperty property in ecClass)
            {
                seen.Add(property.Name);
                yield return property;
            }
            foreach (IECClass baseClass in ecClass.BaseClasses)
                foreach (IECProperty property in baseClass.AllProperties())
                    if (!seen.Contains(property.Name))
                    {
                        seen.Add(property.Name);
                        yield return property;
                    }
        }

        public static void SetCustomAttribute(this IECProperty property, IECInstance attribute)
        {
            AddCustomAttribute(property, attribute);
        }

        internal static void AddCustomAttribute(object container, IECInstance attribute)
        {
            s_attributes.GetOrCreateValue(container).Add(attribute);
        }

        /// <summary>The custom attribute of that class set on the property, or null.</summary>
        public static IECInstance GetCustomAttribute(this IECProperty property, string className)
        {
            List<object> attributes;
            if (s_attributes.TryGetValue(property, out attributes))
                foreach (IECInstance attribute in attributes)
                    if (attribute.ClassDefinition.Name == className)
                        return attribute;
            return null;
        }

        public static void TrimToSize(this IECSchema schema)
        {
        }
    }
}

namespace Bentley.ECObjects.XML
{
    using System.IO;
    using Bentley.ECObjects.Instance;

    /// <summary>
    /// Writes an instance as an element named after its class, with its id and its non-null values;
    /// a relationship also names the class and id of its source and target.
    /// </summary>
    public class ECInstanceXmlWriter
    {
        public void Serialize(XmlWriter writer, IECInstance instance)
        {
            writer.WriteStartElement(instance.ClassDefinition.Name);
            writer.WriteAttributeString("instanceID", instance.InstanceId ?? "");
            IECRelationshipInstance relationship = instance as IECRelationshipInstance;
            if (relationship != null)
            {
                WriteEnd(writer, "source", relationship.Source);
                WriteEnd(writer, "target", relationship.Target);
            }
            foreach (IECPropertyValue value in instance)
                if (!value.IsNull)
                    writer.WriteElementString(value.Property.Name, value.StringValue);
            writer.WriteEndElement();
        }

        private static void WriteEnd(XmlWriter writer, string end, IECInstance instance)
        {
            if (instance == null)
                return;
            writer.WriteAttributeString(end + "Class", instance.ClassDefinition.Name);
            writer.WriteAttributeString(end + "InstanceID", instance.InstanceId ?? "");
        }
    }

    /// <summary>Reads one instance written by ECInstanceXmlWriter against the schema; relationship ends come back as instances holding only their class and id.</summary>
    public class ECInstanceXmlStringReader
    {
        private readonly IECSchema m_schema;
        private readonly string m_xml;

        public ECInstanceXmlStringReader(IECSchema schema, string xml)
        {
            m_schema = schema;
            m_xml = xml;
        }

        public IECInstance Deserialize()
        {
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            document.LoadXml(m_xml);
            XmlElement element = document.DocumentElement;
            IECClass ecClass = m_schema[element.LocalName];
            if (ecClass == null)
                throw new ECObjectsException("Class " + element.LocalName + " is not in schema " + m_schema.FullName);
            IECInstance instance = ecClass.CreateInstance();
            instance.InstanceId = element.GetAttribute("instanceID");
            IECRelationshipInstance relationship = instance as IECRelationshipInstance;
            if (relationship != null)
            {
                relationship.Source = ReadEnd(element, "source");
                relationship.Target = ReadEnd(element, "target");
            }
            foreach (XmlNode node in element.ChildNodes)
            {
                IECPropertyValue value = node is XmlElement ? instance[node.LocalName] : null;
                if (value != null)
                    value.StringValue = node.InnerText;
            }
            return instance;
        }

        private IECInstance ReadEnd(XmlElement element, string end)
        {
            IECClass ecClass = m_schema[element.GetAttribute(end + "Class")];
            if (ecClass == null)
                return null;
            IECInstance instance = ecClass.CreateInstance();
            instance.InstanceId = element.GetAttribute(end + "InstanceID");
            return instance;
        }
    }
}

namespace Bentley.ECObjects.Instance
{
    public static class ECPropertyValueExtensions
    {
        /// <summary>The value when it is not null.</summary>
        public static bool TryGetNativeValue(this IECPropertyValue propertyValue, out object value)
        {
            value = propertyValue.IsNull ? null : propertyValue.NativeValue;
            return value != null;
        }
    }
}

namespace Bentley.ECObjects.DataAccess
{
    using Bentley.ECObjects.Instance;

    public static class ECMultiInstancePropertyAdapter
    {
        /// <summary>The value as the user sees it: its text, or empty when null.</summary>
        public static string GetDefaultDisplayString(IECPropertyValue propertyValue)
        {
            return propertyValue == null || propertyValue.IsNull ? string.Empty : propertyValue.StringValue;
        }
    }
}

namespace Bentley.ECObjects.Instance.Support
{
    using Bentley.ECObjects.Instance;

    public static class ECRelationshipUtility
    {
        /// <summary>The value of the instance's property named by the accessor, or null when its class has none.</summary>
        public static IECPropertyValue GetRelatedPropertyValue(IECInstance instance, string propertyAccessor, object schemaContext)
        {
            return instance.GetPropertyValue(propertyAccessor);
        }
    }
}

namespace Bentley.ECObjects.ECObjectsException
{
    public class ClassNotFound : Bentley.ECObjects.Instance.ECObjectsException
    {
        public ClassNotFound(string message) : base(message) { }
    }

    public class SchemaNotFound : Bentley.ECObjects.Instance.ECObjectsException
    {
        public SchemaNotFound(string schemaName) : base("Schema not found: " + schemaName) { }
    }
}

namespace Bentley.Serialization
{
    public class XmlFormatError : Exception
    {
        public XmlFormatError(string message) : base(message) { }
    }
}
