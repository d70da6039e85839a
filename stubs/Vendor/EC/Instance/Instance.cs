// Stand-in for the maker's EC framework (Bentley.ECObjects.Instance): instances of a class whose
// property values (primitive, struct or array, made on first access) are kept in memory, and their
// XML writer.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.Instance
{
    public interface IECPropertyValue
    {
        string AccessString { get; }
        string StringValue { get; set; }
    }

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

    public interface IECInstance : IECStructValue
    {
        IECClass ClassDefinition { get; }
    }

    /// <summary>A value that becomes a primitive, a struct or an array by the way it is used.</summary>
    internal class ECValue : IECStructValue, IECArrayValue
    {
        readonly List<IECPropertyValue> m_members = new List<IECPropertyValue>();
        readonly List<IECPropertyValue> m_items = new List<IECPropertyValue>();

        public ECValue(string accessString) { AccessString = accessString; }

        public string AccessString { get; private set; }
        public string StringValue { get; set; }

        public IECPropertyValue this[string propertyName]
        {
            get
            {
                foreach (IECPropertyValue v in m_members)
                    if (v.AccessString == propertyName)
                        return v;
                ECValue value = new ECValue(propertyName);
                m_members.Add(value);
                return value;
            }
        }

        public int Count { get { return m_items.Count; } }

        public IECPropertyValue this[int index]
        {
            get
            {
                while (m_items.Count <= index)
                    m_items.Add(new ECValue(AccessString));
                return m_items[index];
            }
        }

        internal IList<IECPropertyValue> Items { get { return m_items; } }
        public IEnumerator<IECPropertyValue> GetEnumerator() { return m_members.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    internal class ECInstance : ECValue, IECInstance
    {
        public ECInstance(IECClass ecClass) : base(ecClass.Name) { ClassDefinition = ecClass; }
        public IECClass ClassDefinition { get; private set; }
    }

    public static class ECClassInstanceExtensions
    {
        public static IECInstance CreateInstance(this IECClass ecClass) { return new ECInstance(ecClass); }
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

        static void WriteMembers(XmlWriter writer, IECStructValue value)
        {
            foreach (IECPropertyValue member in value)
            {
                ECValue v = (ECValue)member;
                if (v.Count == 0 && null == v.StringValue && !v.Any())
                    continue;               // never set: an empty array or a null value
                if (v.Count > 0)
                {
                    foreach (IECPropertyValue item in v.Items)
                        WriteValue(writer, (ECValue)item);
                }
                else
                    WriteValue(writer, v);
            }
        }

        static void WriteValue(XmlWriter writer, ECValue value)
        {
            writer.WriteStartElement(value.AccessString);
            if (null != value.StringValue)
                writer.WriteString(value.StringValue);
            WriteMembers(writer, value);
            writer.WriteEndElement();
        }

        public void Dispose() { m_stream.Dispose(); }
    }
}
