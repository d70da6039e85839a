// Stand-in for the maker's EC instance library (Bentley.ECObjects.Instance), beside the instances
// of EC/ECObjects/Instance.cs: the key (schema, class, instance id) that names an instance across
// repositories, the containers of named values, the instance lists of a property pane, and the
// value-change handlers.
using System;
using System.Collections.Generic;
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
        IECPropertyValue FindPropertyValue (string accessString, bool includeNulls, bool includeStructs, bool includeArrays);
        }

    public interface IECArrayValue : IECPropertyValue, IEnumerable<IECPropertyValue>
        {
        int Count { get; }
        }

    public interface IECStructValue : IECPropertyValue, IECNamedValueContainer
        {
        }

    public class ECInstanceList : List<IECInstance> { }

    public class ECInstanceListSet : List<ECInstanceList> { }

    public static class ECClassInstanceExtensions
        {
        /// <summary>The class's properties (the stand-in's classes have no base classes to include).</summary>
        public static IEnumerator<IECProperty> GetEnumerator (this IECClass ecClass, bool includeBaseClasses)
            {
            return ecClass.GetEnumerator ();
            }

        public static IECInstance CreateInstance (this IECClass ecClass, int capacity)
            {
            return ecClass.CreateInstance ();
            }

        /// <summary>Relates two instances: the relationship is listed on both of them.</summary>
        public static IECRelationshipInstance Relate (this IECRelationshipClass relationshipClass, IECInstance source, IECInstance target)
            {
            IECRelationshipInstance relationship = (IECRelationshipInstance)relationshipClass.CreateInstance ();
            relationship.Source = source;
            relationship.Target = target;
            source.GetRelationshipInstances ().Add (relationship);
            if (target != source)
                target.GetRelationshipInstances ().Add (relationship);
            return relationship;
            }
        }
    }
