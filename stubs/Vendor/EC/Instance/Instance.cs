// Stand-in for the maker's EC instance library (Bentley.ECObjects.Instance), beside Instances.cs and
// EC/ECObjects/Instance.cs: the key's equality and its form from an instance, the containers of
// named values, and the helpers 009 calls on classes (relate two instances, enumerate properties).
using System;
using System.Collections.Generic;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.Instance
    {
    public partial class ECKey : IEquatable<ECKey>
        {
        public ECKey (IECInstance instance)
            : this (instance.ClassDefinition.Schema == null ? null : instance.ClassDefinition.Schema.Name, instance.ClassDefinition.Name, instance.InstanceId)
            {
            }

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

    public static class ECClassInstanceExtensions
        {
        /// <summary>The class's properties, with those of its base classes when asked.</summary>
        public static IEnumerator<IECProperty> GetEnumerator (this IECClass ecClass, bool includeBaseClasses)
            {
            return includeBaseClasses ? ecClass.AllProperties ().GetEnumerator () : ecClass.GetEnumerator ();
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
