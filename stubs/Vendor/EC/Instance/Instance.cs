// Stand-in for the maker's EC instance library (Bentley.ECObjects.Instance): instances of the
// schema stand-in's classes holding their property values by name, relationship instances, and the
// key (schema, class, instance id) that names an instance across repositories.
using System;
using System.Collections.Generic;
using System.Globalization;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.Instance
    {
    public delegate void ECPropertyValueChangedHandler (object sender, Bentley.ECObjects.UI.ECPropertyValueChangedEventArgs args);
    public delegate void ECArrayCountChangedHandler (object sender, Bentley.ECObjects.UI.ECArrayCountChangedEventArgs args);

    /// <summary>Names one instance: schema, class and instance id.</summary>
    public class ECKey : IEquatable<ECKey>
        {
        public ECKey (string schemaName, string className, string instanceId)
            {
            SchemaName = schemaName;
            ClassName = className;
            InstanceId = instanceId;
            }

        public ECKey (IECInstance instance)
            : this (instance.ClassDefinition.Schema == null ? null : instance.ClassDefinition.Schema.Name, instance.ClassDefinition.Name, instance.InstanceId)
            {
            }

        public string SchemaName { get; private set; }
        public string ClassName { get; private set; }
        public string InstanceId { get; private set; }

        public bool Equals (ECKey other)
            {
            return null != other && SchemaName == other.SchemaName && ClassName == other.ClassName && InstanceId == other.InstanceId;
            }

        public override bool Equals (object obj) { return Equals (obj as ECKey); }
        public override int GetHashCode () { return (SchemaName + ":" + ClassName + ":" + InstanceId).GetHashCode (); }
        public override string ToString () { return SchemaName + ":" + ClassName + ":" + InstanceId; }
        }

    public interface IECNamedValueContainer
        {
        IECClass ClassDefinition { get; }
        IECPropertyValue FindPropertyValue (string accessString, bool create, bool includeNull, bool includeDefault);
        }

    public interface IECInstance : IECNamedValueContainer, IEnumerable<IECPropertyValue>
        {
        IECPropertyValue this[string accessString] { get; }
        string InstanceId { get; set; }
        IEnumerable<IECPropertyValue> Values { get; }
        List<IECRelationshipInstance> GetRelationshipInstances ();
        event ECPropertyValueChangedHandler ECPropertyValueChanged;
        event ECArrayCountChangedHandler ECArrayCountChanged;
        }

    public interface IECRelationshipInstance : IECInstance
        {
        IECInstance Source { get; set; }
        IECInstance Target { get; set; }
        }

    public interface IECPropertyValue
        {
        IECProperty Property { get; }
        IECInstance Instance { get; }
        string AccessString { get; }
        IECType Type { get; }
        bool IsNull { get; }
        bool IsArray { get; }
        bool IsStruct { get; }
        bool IsPrimitive { get; }
        string StringValue { get; set; }
        object NativeValue { get; set; }
        void SetToNull ();
        }

    public interface IECArrayValue : IECPropertyValue, IEnumerable<IECPropertyValue>
        {
        int Count { get; }
        }

    public interface IECStructValue : IECPropertyValue, IECNamedValueContainer
        {
        }

    /// <summary>A property value of an instance (primitive; arrays and structs are not kept here).</summary>
    public class ECPropertyValue : IECPropertyValue
        {
        private object m_value;

        internal ECPropertyValue (ECInstance instance, IECProperty property)
            {
            Instance = instance;
            Property = property;
            }

        public IECProperty Property { get; private set; }
        public IECInstance Instance { get; private set; }
        public string AccessString { get { return Property.Name; } }
        public IECType Type { get { return Property.Type; } }
        public bool IsNull { get { return null == m_value; } }
        public bool IsArray { get { return false; } }
        public bool IsStruct { get { return false; } }
        public bool IsPrimitive { get { return true; } }

        public object NativeValue
            {
            get { return m_value; }
            set
                {
                m_value = value;
                ((ECInstance)Instance).RaiseValueChanged (this);
                }
            }

        public string StringValue
            {
            get { return null == m_value ? null : Convert.ToString (m_value, CultureInfo.InvariantCulture); }
            set { NativeValue = value; }
            }

        public void SetToNull () { NativeValue = null; }

        public override string ToString () { return StringValue; }
        }

    /// <summary>An instance of a class, with its values by property name.</summary>
    public class ECInstance : IECInstance
        {
        private readonly Dictionary<string, ECPropertyValue> m_values = new Dictionary<string, ECPropertyValue> ();
        private readonly List<IECRelationshipInstance> m_relationships = new List<IECRelationshipInstance> ();

        public ECInstance (IECClass ecClass)
            {
            ClassDefinition = ecClass;
            InstanceId = Guid.NewGuid ().ToString ();
            }

        public IECClass ClassDefinition { get; private set; }
        public string InstanceId { get; set; }

        public event ECPropertyValueChangedHandler ECPropertyValueChanged;
        public event ECArrayCountChangedHandler ECArrayCountChanged;

        /// <summary>The value of the property (made on first use); null when the class has no such property.</summary>
        public IECPropertyValue this[string accessString]
            {
            get { return FindPropertyValue (accessString, true, true, false); }
            }

        public IEnumerator<IECPropertyValue> GetEnumerator () { return Values.GetEnumerator (); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator () { return GetEnumerator (); }

        public IEnumerable<IECPropertyValue> Values
            {
            get
                {
                foreach (IECProperty property in ClassDefinition)
                    {
                    ECPropertyValue value;
                    if (m_values.TryGetValue (property.Name, out value))
                        yield return value;
                    }
                }
            }

        public IECPropertyValue FindPropertyValue (string accessString, bool create, bool includeNull, bool includeDefault)
            {
            ECPropertyValue value;
            if (m_values.TryGetValue (accessString, out value))
                return value;
            IECProperty property = ClassDefinition[accessString];
            if (null == property || !(create || includeNull))
                return null;
            value = new ECPropertyValue (this, property);
            m_values[accessString] = value;
            return value;
            }

        public List<IECRelationshipInstance> GetRelationshipInstances () { return m_relationships; }

        internal void RaiseValueChanged (ECPropertyValue value)
            {
            if (null != ECPropertyValueChanged)
                ECPropertyValueChanged (this, new Bentley.ECObjects.UI.ECPropertyValueChangedEventArgs (value));
            }

        public override string ToString () { return ClassDefinition.Name + " " + InstanceId; }
        }

    /// <summary>A relationship between two instances; it is listed on both of them.</summary>
    public class ECRelationshipInstance : ECInstance, IECRelationshipInstance
        {
        public ECRelationshipInstance (IECRelationshipClass relationshipClass, IECInstance source, IECInstance target)
            : base (relationshipClass)
            {
            Source = source;
            Target = target;
            if (null != source)
                source.GetRelationshipInstances ().Add (this);
            if (null != target && target != source)
                target.GetRelationshipInstances ().Add (this);
            }

        public IECInstance Source { get; set; }
        public IECInstance Target { get; set; }
        }

    public class ECInstanceList : List<IECInstance> { }

    public class ECInstanceListSet : List<ECInstanceList> { }

    public static class ECClassInstanceExtensions
        {
        public static IECInstance CreateInstance (this IECClass ecClass)
            {
            IECRelationshipClass relationshipClass = ecClass as IECRelationshipClass;
            return null != relationshipClass ? new ECRelationshipInstance (relationshipClass, null, null) : new ECInstance (ecClass);
            }

        /// <summary>The class's properties (the stand-in's classes have no base classes to include).</summary>
        public static IEnumerator<IECProperty> GetEnumerator (this IECClass ecClass, bool includeBaseClasses)
            {
            return ecClass.GetEnumerator ();
            }

        public static IECInstance CreateInstance (this IECClass ecClass, int capacity)
            {
            return CreateInstance (ecClass);
            }
        }
    }
