// Stand-in for the maker's EC framework (Bentley.ECObjects.Instance): instances of the in-memory classes,
// their property values (held as the CLR type of the property's primitive type), relationship instances
// joining two instances, extended data, the differences between two instances, and the instances written as XML.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using Bentley.Collections;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.Instance
{
    /// <summary>Something with a name and a label (an instance's enabler).</summary>
    public interface IECNamed
    {
        string Name { get; }
        string DisplayLabel { get; }
    }

    public interface IECPropertyValue
    {
        IECProperty Property { get; }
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

    /// <summary>A value with named members, made on first access.</summary>
    public interface IECStructValue : IECPropertyValue, IEnumerable<IECPropertyValue>
    {
        IECPropertyValue this[string propertyName] { get; }
    }

    public interface IECArrayValue : IECPropertyValue
    {
        int Count { get; }
        /// <summary>The member at index; the array grows to reach it.</summary>
        IECPropertyValue this[int index] { get; }
    }

    public interface IECRelationshipInstanceCollection : ICollection<IECRelationshipInstance>
    {
    }

    public interface IECInstance : IEnumerable<IECPropertyValue>, IExtendable
    {
        IECClass ClassDefinition { get; }
        string InstanceId { get; set; }
        IECNamed Enabler { get; set; }
        /// <summary>The value of that property, made (null) when the instance holds none yet.</summary>
        IECPropertyValue this[string accessString] { get; }
        /// <summary>The value the instance holds for that property, or null.</summary>
        IECPropertyValue FindPropertyValue(string accessString, bool includeNulls, bool includeStructs, bool includeArrays);
        IEnumerator<IECPropertyValue> GetEnumerator(bool includeNulls);
        void RemoveValue(IECPropertyValue value);
        IECRelationshipInstanceCollection GetRelationshipInstances();
        IECInstance Clone();
    }

    public interface IECRelationshipInstance : IECInstance
    {
        IECInstance Source { get; set; }
        IECInstance Target { get; set; }
    }

    /// <summary>A property's value; used as a struct or an array, it holds members or items made on first access.</summary>
    public class ECPropertyValue : IECStructValue, IECArrayValue
    {
        private object m_value;
        private readonly List<IECPropertyValue> m_members = new List<IECPropertyValue>();
        private readonly List<IECPropertyValue> m_items = new List<IECPropertyValue>();

        public ECPropertyValue(IECProperty property)
        {
            Property = property;
        }

        public IECProperty Property { get; private set; }
        public string AccessString { get { return Property.Name; } }
        public IECType Type { get { return Property.Type; } }
        public bool IsNull { get { return m_value == null; } }
        public bool IsAlwaysNull { get { return false; } }
        public bool IsStruct { get { return false; } }
        public bool IsArray { get { return false; } }
        public bool IsPrimitive { get { return Property.Type is IECPrimitiveType; } }

        private Type NativeType
        {
            get { return Property.Type is IECPrimitiveType ? ((IECPrimitiveType)Property.Type).NativeCLRType : typeof(string); }
        }

        public object NativeValue
        {
            get { return m_value; }
            set { m_value = value == null || value is DBNull ? null : ToNative(value); }
        }

        public int IntValue
        {
            get { return Convert.ToInt32(m_value, CultureInfo.InvariantCulture); }
            set { NativeValue = value; }
        }

        public double DoubleValue
        {
            get { return Convert.ToDouble(m_value, CultureInfo.InvariantCulture); }
            set { NativeValue = value; }
        }

        public string StringValue
        {
            get { return m_value is DateTime ? ((DateTime)m_value).ToString("o", CultureInfo.InvariantCulture) : Convert.ToString(m_value, CultureInfo.InvariantCulture); }
            set { NativeValue = value; }
        }

        public void SetToNull()
        {
            m_value = null;
        }

        public IECPropertyValue this[string propertyName]
        {
            get
            {
                IECPropertyValue member = m_members.Find(v => v.AccessString == propertyName);
                if (member == null)
                {
                    member = new ECPropertyValue(new ECProperty(propertyName, ECObjects.StringType));
                    m_members.Add(member);
                }
                return member;
            }
        }

        public int Count { get { return m_items.Count; } }

        public IECPropertyValue this[int index]
        {
            get
            {
                while (m_items.Count <= index)
                    m_items.Add(new ECPropertyValue(Property));
                return m_items[index];
            }
        }

        internal IList<IECPropertyValue> Items { get { return m_items; } }
        public IEnumerator<IECPropertyValue> GetEnumerator() { return m_members.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        private object ToNative(object value)
        {
            Type type = NativeType;
            if (type.IsInstanceOfType(value))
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
            if (type == typeof(byte[]))
                return value;
            return Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }

        public override string ToString()
        {
            return AccessString + "=" + StringValue;
        }
    }

    public class ECRelationshipInstanceCollection : List<IECRelationshipInstance>, IECRelationshipInstanceCollection
    {
    }

    public class ECInstance : IECInstance
    {
        private readonly List<IECPropertyValue> m_values = new List<IECPropertyValue>();
        private readonly ECRelationshipInstanceCollection m_relationships = new ECRelationshipInstanceCollection();
        private OptimizedDictionary<object> m_extendedData;

        public ECInstance(IECClass ecClass)
        {
            ClassDefinition = ecClass;
        }

        public IECClass ClassDefinition { get; private set; }
        public string InstanceId { get; set; }
        public IECNamed Enabler { get; set; }

        public IAddAndSetNamedValues<object> ExtendedDataValueSetter
        {
            get { return OptimizedDictionary<object>.GetToAddAndSetNamedValues(ref m_extendedData); }
        }

        public IReadAndRemoveNamedValues<object> ExtendedData
        {
            get { return OptimizedDictionary<object>.GetToReadAndRemoveNamedValues(m_extendedData); }
        }

        public IECPropertyValue this[string accessString]
        {
            get
            {
                IECPropertyValue value = FindPropertyValue(accessString, true, false, false);
                if (value != null)
                    return value;
                IECProperty property = ClassDefinition[accessString];
                if (property == null)
                    throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, "Class {0} has no property {1}.", ClassDefinition.Name, accessString), "accessString");
                value = new ECPropertyValue(property);
                m_values.Add(value);
                return value;
            }
        }

        public IECPropertyValue FindPropertyValue(string accessString, bool includeNulls, bool includeStructs, bool includeArrays)
        {
            return m_values.Find(v => v.AccessString == accessString && (includeNulls || !v.IsNull));
        }

        public IEnumerator<IECPropertyValue> GetEnumerator(bool includeNulls)
        {
            // A list's enumerator, so that callers may Reset it.
            return m_values.FindAll(v => includeNulls || !v.IsNull).GetEnumerator();
        }

        public IEnumerator<IECPropertyValue> GetEnumerator()
        {
            return GetEnumerator(true);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public void RemoveValue(IECPropertyValue value)
        {
            m_values.Remove(value);
        }

        public IECRelationshipInstanceCollection GetRelationshipInstances()
        {
            return m_relationships;
        }

        /// <summary>A copy of the id, values and extended data (not the relationships).</summary>
        public virtual IECInstance Clone()
        {
            ECInstance copy = (ECInstance)ClassDefinition.CreateInstance();
            CopyTo(copy);
            return copy;
        }

        protected void CopyTo(ECInstance copy)
        {
            copy.InstanceId = InstanceId;
            copy.Enabler = Enabler;
            foreach (IECPropertyValue value in m_values)
                copy[value.AccessString].NativeValue = value.NativeValue;
            if (m_extendedData != null)
                foreach (KeyValuePair<string, object> pair in m_extendedData)
                    copy.ExtendedDataValueSetter[pair.Key] = pair.Value;
        }

        public override string ToString()
        {
            return ClassDefinition.Name + ":" + InstanceId;
        }
    }

    public class ECRelationshipInstance : ECInstance, IECRelationshipInstance
    {
        public ECRelationshipInstance(IECRelationshipClass relationshipClass) : base(relationshipClass)
        {
        }

        public IECInstance Source { get; set; }
        public IECInstance Target { get; set; }

        public override IECInstance Clone()
        {
            ECRelationshipInstance copy = (ECRelationshipInstance)base.Clone();
            copy.Source = Source;
            copy.Target = Target;
            return copy;
        }
    }

    /// <summary>Names an instance's class by schema and class name.</summary>
    public class ECTypedKey
    {
        public ECTypedKey(string schemaName, string className)
        {
            SchemaName = schemaName;
            ClassName = className;
        }

        public string SchemaName { get; private set; }
        public string ClassName { get; private set; }
    }

    /// <summary>Remembers which instances a walk over related instances has visited.</summary>
    public class ProcessedInstanceTracker
    {
        private readonly HashSet<IECInstance> m_processed = new HashSet<IECInstance>();

        public bool IsProcessed(IECInstance instance)
        {
            return m_processed.Contains(instance);
        }

        public void MarkProcessed(IECInstance instance)
        {
            m_processed.Add(instance);
        }
    }

    public class PropertyValueDifference
    {
        public PropertyValueDifference(string accessString, object oldValue, object newValue)
        {
            AccessString = accessString;
            OldValue = oldValue;
            NewValue = newValue;
        }

        public string AccessString { get; private set; }
        public object OldValue { get; private set; }
        public object NewValue { get; private set; }
    }

    /// <summary>The property values in which two instances of a class differ.</summary>
    public static class ECInstanceDifferences
    {
        public class DifferenceList : List<string>
        {
            public IList<PropertyValueDifference> GetPropertyValueDifferences(IECInstance oldInstance, IECInstance newInstance, object context, bool includeNulls)
            {
                List<PropertyValueDifference> differences = new List<PropertyValueDifference>();
                foreach (string accessString in this)
                {
                    IECPropertyValue oldValue = oldInstance.FindPropertyValue(accessString, includeNulls, false, false);
                    IECPropertyValue newValue = newInstance.FindPropertyValue(accessString, includeNulls, false, false);
                    differences.Add(new PropertyValueDifference(accessString, oldValue == null ? null : oldValue.NativeValue, newValue == null ? null : newValue.NativeValue));
                }
                return differences;
            }
        }

        public static DifferenceList GetInstanceDifferences(IECInstance oldInstance, IECInstance newInstance)
        {
            DifferenceList list = new DifferenceList();
            foreach (IECProperty property in newInstance.ClassDefinition)
            {
                IECPropertyValue oldValue = oldInstance.FindPropertyValue(property.Name, false, false, false);
                IECPropertyValue newValue = newInstance.FindPropertyValue(property.Name, false, false, false);
                if (!Equals(oldValue == null ? null : oldValue.NativeValue, newValue == null ? null : newValue.NativeValue))
                    list.Add(property.Name);
            }
            return list;
        }
    }

    /// <summary>The instances of one query or object.</summary>
    public class ECInstanceList : List<IECInstance> { }

    /// <summary>Several instance lists shown together (e.g. by a property pane).</summary>
    public class ECInstanceListSet : List<ECInstanceList> { }

    /// <summary>Writes an instance as XML: an element per property, array members repeated.</summary>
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
                WriteMembers(writer, instance);
                writer.WriteEndElement();
            }
        }

        static void WriteMembers(XmlWriter writer, IEnumerable<IECPropertyValue> values)
        {
            foreach (ECPropertyValue value in values)
            {
                if (value.Count > 0)
                {
                    foreach (ECPropertyValue item in value.Items)
                        WriteValue(writer, item);
                }
                else
                    WriteValue(writer, value);
            }
        }

        static void WriteValue(XmlWriter writer, ECPropertyValue value)
        {
            writer.WriteStartElement(value.AccessString);
            if (!value.IsNull)
                writer.WriteString(value.StringValue);
            WriteMembers(writer, value);
            writer.WriteEndElement();
        }

        public void Dispose() { m_stream.Dispose(); }
    }
}

namespace Bentley.ECObjects
{
    public static class ECObjectsException
    {
        [Serializable]
        public class ClassHasNoSchema : Exception
        {
            public ClassHasNoSchema(string className) : base("Class " + className + " belongs to no schema.") { }
        }
    }
}
