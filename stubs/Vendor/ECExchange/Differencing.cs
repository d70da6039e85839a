// Stand-in for the maker's differencing engine (Bentley.ECExchange.Differencing): two sets of
// instances (source and target) hashed by their property values, compared key by key (same
// schema, class and instance id), the status of each pair, and the change set and commit
// sequences that make the target like the source for the chosen keys, with their validation.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Bentley.EC.Persistence;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;

namespace Bentley.ECExchange.Differencing
    {
    /// <summary>Status of a compared pair. Synonyms share a value.</summary>
    [Flags]
    public enum DiffStatus
        {
        Equal = 0, Identical = Equal, Unchanged = Equal,
        New = 1, Inserted = New,
        Deleted = 2, Removed = Deleted,
        Modified = 4, Changed = Modified,
        ModifiedInTarget = Modified,
        Conflicted = 16,
        DeleteOriginal = 32,
        }

    public class Pair<T>
        {
        public Pair (T source, T target) { Source = source; Target = target; }
        public T Source { get; set; }
        public T Target { get; set; }
        }

    public class ComparedItem
        {
        public ComparedItem (IECInstance instance) { Instance = instance; Key = new ECKey (instance); }
        public IECInstance Instance { get; private set; }
        public ECKey Key { get; private set; }
        }

    public class ComparedPair
        {
        public ComparedPair (IECInstance source, IECInstance target, DiffStatus status)
            {
            Source = null == source ? null : new ComparedItem (source);
            Target = null == target ? null : new ComparedItem (target);
            Status = status;
            }
        public ComparedItem Source { get; private set; }
        public ComparedItem Target { get; private set; }
        public DiffStatus Status { get; private set; }
        public DiffStatus InstanceStatus { get { return Status; } }
        public bool IsFileBacked { get { return false; } }
        public bool IsResourceBacked { get { return IsFileBacked || IsFolderBacked; } }
        public bool IsFolderBacked { get { return false; } }
        public DiffStatus BackedFileStatus { get { return DiffStatus.Equal; } }
        public DiffStatus BackedFolderStatus { get { return DiffStatus.Equal; } }
        }

    /// <summary>Hashes an instance's property values (instance id and ignored properties left out).</summary>
    public class InstanceHasher
        {
        public InstanceHasher () { DoublePrecision = -1; }
        public int DoublePrecision { get; set; }
        public bool StringsCaseSensitive { get; set; }
        public List<string> IgnoredProperties { get; set; }

        public string GetHashValue (IECInstance instance)
            {
            List<string> parts = new List<string> { instance.ClassDefinition.Name };
            foreach (IECPropertyValue value in ((IEnumerable<IECPropertyValue>)instance).OrderBy (v => v.AccessString, StringComparer.Ordinal))
                {
                if (null != IgnoredProperties && IgnoredProperties.Contains (value.AccessString))
                    continue;
                object native = value.NativeValue;
                string text;
                if (native is double && DoublePrecision >= 0)
                    text = Math.Round ((double)native, DoublePrecision).ToString (CultureInfo.InvariantCulture);
                else
                    text = value.StringValue;
                if (null != text && !StringsCaseSensitive)
                    text = text.ToUpperInvariant ();
                parts.Add (value.AccessString + "=" + text);
                }
            IECRelationshipInstance relationship = instance as IECRelationshipInstance;
            if (null != relationship)
                parts.Add (Id (relationship.Source) + "->" + Id (relationship.Target));
            return String.Join ("\u0001", parts);
            }

        private static string Id (IECInstance instance) { return null == instance ? "" : instance.InstanceId; }
        }

    /// <summary>Decides whether two instances with different hashes still count as equal.</summary>
    public class InstanceComparer
        {
        public virtual bool Compare (IECInstance source, IECInstance target) { return false; }
        }

    /// <summary>Instances by key, with their relationships in a set of their own.</summary>
    public class HashedObjectSet
        {
        private readonly Dictionary<ECKey, IECInstance> m_instances = new Dictionary<ECKey, IECInstance> ();
        private HashedObjectSet m_relationships;
        private bool m_holdsRelationships;

        public HashedObjectSet () { Hasher = new InstanceHasher (); }

        public HashedObjectSet (RepositoryConnection connection, InstanceHasher hasher, bool addSyncId, bool useSyncId)
            {
            Connection = connection;
            Hasher = hasher ?? new InstanceHasher ();
            }

        public RepositoryConnection Connection { get; set; }
        public InstanceHasher Hasher { get; set; }
        public int Count { get { return m_instances.Count; } }
        public IEnumerable<ECKey> Keys { get { return m_instances.Keys; } }

        public HashedObjectSet Relationships
            {
            get
                {
                if (null == m_relationships)
                    m_relationships = new HashedObjectSet { Hasher = Hasher, Connection = Connection, m_holdsRelationships = true };
                return m_relationships;
                }
            }

        public void Add (IECInstance instance)
            {
            if (instance is IECRelationshipInstance && !m_holdsRelationships)
                Relationships.Add (instance);
            else
                m_instances[new ECKey (instance)] = instance;
            }

        public void AddRange (IEnumerable<IECInstance> instances)
            {
            foreach (IECInstance instance in instances)
                {
                Add (instance);
                foreach (IECRelationshipInstance relationship in instance.GetRelationshipInstances ())
                    {
                    Relationships.Add (relationship);
                    // Each instance that a relationship reaches is known to the set, as the navigator names both ends.
                    foreach (IECInstance end in new[] { relationship.Source, relationship.Target })
                        if (null != end && !m_instances.ContainsKey (new ECKey (end)))
                            Add (end);
                    }
                }
            }

        public IECInstance GetInstance (ECKey key)
            {
            IECInstance instance;
            if (m_instances.TryGetValue (key, out instance))
                return instance;
            return null != m_relationships ? m_relationships.GetInstance (key) : null;
            }

        public void Clear ()
            {
            m_instances.Clear ();
            if (null != m_relationships)
                m_relationships.Clear ();
            }
        }

    /// <summary>Compares a source and a target set key by key.</summary>
    public class ObjectSetComparer
        {
        private readonly Dictionary<ECKey, DiffStatus> m_statusCache = new Dictionary<ECKey, DiffStatus> ();

        public ObjectSetComparer (HashedObjectSet sourceSet, HashedObjectSet targetSet) : this (sourceSet, targetSet, null) { }

        public ObjectSetComparer (HashedObjectSet sourceSet, HashedObjectSet targetSet, InstanceComparer instanceComparer)
            {
            SourceSet = sourceSet;
            TargetSet = targetSet;
            InstanceComparer = instanceComparer;
            }

        public HashedObjectSet SourceSet { get; private set; }
        public HashedObjectSet TargetSet { get; private set; }
        public InstanceComparer InstanceComparer { get; set; }

        public void ClearStatusCache () { m_statusCache.Clear (); }

        public ECKey GetSyncKey (IECInstance instance) { return null == instance ? null : new ECKey (instance); }

        public List<ECKey> GetAllInstanceKeys () { return SourceSet.Keys.Union (TargetSet.Keys).ToList (); }

        public List<ECKey> GetAllRelationshipKeys () { return SourceSet.Relationships.Keys.Union (TargetSet.Relationships.Keys).ToList (); }

        public Pair<IECInstance> GetInstancePair (ECKey key) { return new Pair<IECInstance> (SourceSet.GetInstance (key), TargetSet.GetInstance (key)); }

        public DiffStatus GetStatus (ECKey key)
            {
            DiffStatus status;
            if (m_statusCache.TryGetValue (key, out status))
                return status;
            Pair<IECInstance> pair = GetInstancePair (key);
            if (null == pair.Source && null == pair.Target)
                throw new ArgumentException ("Key " + key + " is in neither set.");
            if (null == pair.Target)
                status = DiffStatus.New;
            else if (null == pair.Source)
                status = DiffStatus.Deleted;
            else
                {
                InstanceHasher hasher = SourceSet.Hasher ?? new InstanceHasher ();
                status = hasher.GetHashValue (pair.Source) == hasher.GetHashValue (pair.Target) ||
                         (null != InstanceComparer && InstanceComparer.Compare (pair.Source, pair.Target))
                    ? DiffStatus.Equal : DiffStatus.Modified;
                }
            return m_statusCache[key] = status;
            }

        public ComparedPair GetPair (ECKey key)
            {
            Pair<IECInstance> pair = GetInstancePair (key);
            return new ComparedPair (pair.Source, pair.Target, GetStatus (key));
            }
        }

    /// <summary>The chosen instances grouped by the operation that writes each into the target.</summary>
    public class CommitSequences : IDisposable
        {
        public void Dispose () { }

        internal readonly List<IECInstance> NewList = new List<IECInstance> ();
        internal readonly List<IECInstance> UpdatedList = new List<IECInstance> ();
        internal readonly List<IECInstance> DeletedList = new List<IECInstance> ();

        private static List<IECInstance> OrNull (List<IECInstance> list) { return list.Count > 0 ? list : null; }

        public IEnumerable<IECInstance> New { get { return OrNull (NewList); } }
        public int NewCount { get { return NewList.Count; } }
        public IEnumerable<IECInstance> Updated { get { return OrNull (UpdatedList); } }
        public int UpdatedCount { get { return UpdatedList.Count; } }
        public IEnumerable<IECInstance> NewOrUpdated { get { return OrNull (NewList.Concat (UpdatedList).ToList ()); } }
        public int NewOrUpdatedCount { get { return NewList.Count + UpdatedList.Count; } }
        public IEnumerable<IECInstance> Deleted { get { return OrNull (DeletedList); } }
        public int DeletedCount { get { return DeletedList.Count; } }
        public IEnumerable<IECInstance> RemovedBackedFiles { get { return null; } }
        public int RemovedBackedFilesCount { get { return 0; } }
        }

    /// <summary>The result of checking a selection of keys.</summary>
    public abstract class ValidationResults
        {
        protected ValidationResults (ObjectSetComparer comparer, List<ECKey> selectedKeys)
            {
            Comparer = comparer;
            SelectedKeys = selectedKeys;
            }

        public ObjectSetComparer Comparer { get; private set; }
        public List<ECKey> SelectedKeys { get; private set; }
        public abstract bool HasErrors { get; }
        public abstract List<ECKey> GetAllKeys ();
        }

    /// <summary>Chosen relationships whose source or target instance is neither chosen nor in the target.</summary>
    public class HangingRelationshipsValidationResults : ValidationResults
        {
        public HangingRelationshipsValidationResults (ObjectSetComparer comparer, List<ECKey> selectedKeys, List<ECKey> hangingRelationshipKeys, List<ECKey> requiredKeys)
            : base (comparer, selectedKeys)
            {
            HangingRelationshipKeys = hangingRelationshipKeys;
            RequiredInstanceKeys = requiredKeys;
            }

        public List<ECKey> HangingRelationshipKeys { get; private set; }
        public List<ECKey> RequiredInstanceKeys { get; private set; }
        public override bool HasErrors { get { return HangingRelationshipKeys.Count > 0; } }

        /// <summary>The selection plus the instances the hanging relationships need.</summary>
        public override List<ECKey> GetAllKeys () { return SelectedKeys.Concat (RequiredInstanceKeys).Distinct ().ToList (); }

        public List<ECKey> GetWithoutHangingRelationshipKeys () { return SelectedKeys.Except (HangingRelationshipKeys).ToList (); }
        }

    /// <summary>A chosen instance held by an owner (through a holding or embedding relationship) that is not chosen.</summary>
    public class OwnershipChain
        {
        public OwnershipChain (ECKey instanceKey, ECKey relationshipKey, ECKey ownerInstanceKey)
            {
            InstanceKey = instanceKey;
            RelationshipKey = relationshipKey;
            OwnerInstanceKey = ownerInstanceKey;
            }
        public ECKey InstanceKey { get; private set; }
        public ECKey RelationshipKey { get; private set; }
        public ECKey OwnerInstanceKey { get; private set; }
        }

    public class RelationshipStrengthValidationResults : ValidationResults
        {
        public RelationshipStrengthValidationResults (ObjectSetComparer comparer, List<ECKey> selectedKeys, List<OwnershipChain> brokenChains)
            : base (comparer, selectedKeys)
            {
            BrokenOwnershipChains = brokenChains;
            RequiredOwnerInstanceKeys = brokenChains.Select (c => c.OwnerInstanceKey).Distinct ().ToList ();
            RequiredRelationshipKeys = brokenChains.Select (c => c.RelationshipKey).Distinct ().ToList ();
            }

        public List<OwnershipChain> BrokenOwnershipChains { get; private set; }
        public List<ECKey> RequiredOwnerInstanceKeys { get; private set; }
        public List<ECKey> RequiredRelationshipKeys { get; private set; }
        public override bool HasErrors { get { return BrokenOwnershipChains.Count > 0; } }

        public override List<ECKey> GetAllKeys ()
            {
            return SelectedKeys.Concat (RequiredOwnerInstanceKeys).Concat (RequiredRelationshipKeys).Distinct ().ToList ();
            }
        }

    /// <summary>Turns a selection of compared keys into the writes that make the target like the source.</summary>
    public class CommitAssistant
        {
        private readonly ObjectSetComparer m_comparer;

        public CommitAssistant (ObjectSetComparer comparer) { m_comparer = comparer; }

        public ChangeSet GetChangeSet (List<ECKey> keys)
            {
            ChangeSet changeSet = new ChangeSet ();
            foreach (ECKey key in Ordered (keys))
                {
                Pair<IECInstance> pair = m_comparer.GetInstancePair (key);
                switch (m_comparer.GetStatus (key))
                    {
                    case DiffStatus.New:
                        changeSet.Add (pair.Source, ChangeSetElementState.ToBeInserted);
                        break;
                    case DiffStatus.Modified:
                        changeSet.Add (pair.Source, ChangeSetElementState.ToBeUpdated);
                        break;
                    case DiffStatus.Deleted:
                        changeSet.Add (pair.Target, ChangeSetElementState.ToBeDeleted);
                        break;
                    }
                }
            return changeSet;
            }

        public CommitSequences GetCommitSequences (List<ECKey> keys) { return GetCommitSequences (keys, false); }

        public CommitSequences GetCommitSequences (List<ECKey> keys, bool pageable)
            {
            CommitSequences sequences = new CommitSequences ();
            foreach (ECKey key in Ordered (keys))
                {
                Pair<IECInstance> pair = m_comparer.GetInstancePair (key);
                switch (m_comparer.GetStatus (key))
                    {
                    case DiffStatus.New: sequences.NewList.Add (pair.Source); break;
                    case DiffStatus.Modified: sequences.UpdatedList.Add (pair.Source); break;
                    case DiffStatus.Deleted: sequences.DeletedList.Add (pair.Target); break;
                    }
                }
            return sequences;
            }

        /// <summary>Instances before relationships, so a relationship finds both its ends written.</summary>
        private IEnumerable<ECKey> Ordered (List<ECKey> keys)
            {
            return keys.Where (k => !IsRelationship (k)).Concat (keys.Where (IsRelationship)).Distinct ();
            }

        private bool IsRelationship (ECKey key)
            {
            Pair<IECInstance> pair = m_comparer.GetInstancePair (key);
            return (pair.Source ?? pair.Target) is IECRelationshipInstance;
            }

        private bool WillBeInTarget (ECKey key, HashSet<ECKey> selected)
            {
            if (selected.Contains (key))
                return m_comparer.GetStatus (key) != DiffStatus.Deleted;
            return null != m_comparer.TargetSet.GetInstance (key);
            }

        public HangingRelationshipsValidationResults ValidateHangingRelationships (List<ECKey> keys)
            {
            HashSet<ECKey> selected = new HashSet<ECKey> (keys);
            List<ECKey> hanging = new List<ECKey> ();
            List<ECKey> required = new List<ECKey> ();
            foreach (ECKey key in keys.Where (IsRelationship))
                {
                if (m_comparer.GetStatus (key) == DiffStatus.Deleted)
                    continue;
                IECRelationshipInstance relationship = (IECRelationshipInstance)m_comparer.GetInstancePair (key).Source;
                foreach (IECInstance end in new[] { relationship.Source, relationship.Target })
                    {
                    ECKey endKey = new ECKey (end);
                    if (!WillBeInTarget (endKey, selected))
                        {
                        if (!hanging.Contains (key)) hanging.Add (key);
                        if (!required.Contains (endKey)) required.Add (endKey);
                        }
                    }
                }
            return new HangingRelationshipsValidationResults (m_comparer, keys, hanging, required);
            }

        public RelationshipStrengthValidationResults ValidateRelationshipStrength (List<ECKey> keys)
            {
            HashSet<ECKey> selected = new HashSet<ECKey> (keys);
            List<OwnershipChain> broken = new List<OwnershipChain> ();
            foreach (ECKey key in keys.Where (k => !IsRelationship (k) && m_comparer.GetStatus (k) == DiffStatus.New))
                {
                IECInstance instance = m_comparer.SourceSet.GetInstance (key);
                foreach (IECRelationshipInstance relationship in instance.GetRelationshipInstances ())
                    {
                    IECRelationshipClass relClass = relationship.ClassDefinition as IECRelationshipClass;
                    if (null == relClass || relClass.Strength == StrengthType.Referencing)
                        continue;
                    IECInstance owner = relClass.StrengthDirection == RelatedInstanceDirection.Forward ? relationship.Source : relationship.Target;
                    if (owner == instance)
                        continue;
                    ECKey ownerKey = new ECKey (owner), relationshipKey = new ECKey (relationship);
                    if (!WillBeInTarget (ownerKey, selected) || !WillBeInTarget (relationshipKey, selected))
                        broken.Add (new OwnershipChain (key, relationshipKey, ownerKey));
                    }
                }
            return new RelationshipStrengthValidationResults (m_comparer, keys, broken);
            }

        /// <summary>
        /// The keys that can still be committed: those whose source instance is still in the source
        /// repository, and deletions; nonDeletedKeys gets the keys whose source instance is there.
        /// </summary>
        public List<ECKey> FilterOutNonDeleted (RepositoryConnection sourceConnection, List<ECKey> keys, out List<ECKey> nonDeletedKeys)
            {
            nonDeletedKeys = new List<ECKey> ();
            List<ECKey> result = new List<ECKey> ();
            foreach (ECKey key in keys)
                {
                DiffStatus status = m_comparer.GetStatus (key);
                bool inSource = null == sourceConnection || null != m_comparer.SourceSet.GetInstance (key);
                if (inSource && status != DiffStatus.Deleted)
                    nonDeletedKeys.Add (key);
                if (inSource || status == DiffStatus.Deleted)
                    result.Add (key);
                }
            return result;
            }
        }

    /// <summary>Changes instances before they are written into the target.</summary>
    public interface IInstanceTransformer
        {
        void Transform (IECInstance instance);
        }

    public class InstanceTransformationChain
        {
        public InstanceTransformationChain () { Transformers = new List<IInstanceTransformer> (); }

        public List<IInstanceTransformer> Transformers { get; private set; }
        public RepositoryConnection SourceRepositoryConnection { get; set; }
        public RepositoryConnection TargetRepositoryConnection { get; set; }
        public bool Empty { get { return 0 == Transformers.Count; } }

        /// <summary>The definition's options add no transformer here (sync ids and ownership are not rebuilt).</summary>
        public void SetupStandardTransformers (Definition definition) { }

        public void Apply (IEnumerable<IECInstance> instances)
            {
            foreach (IECInstance instance in instances)
                foreach (IInstanceTransformer transformer in Transformers)
                    transformer.Transform (instance);
            }
        }

    public static class Utility
        {
        /// <summary>Copies the named property values from one instance to another.</summary>
        public static void CopyProperties (List<string> accessStrings, IECInstance from, IECInstance to)
            {
            foreach (string accessString in accessStrings)
                {
                IECPropertyValue value = from.FindPropertyValue (accessString, false, false, false);
                IECPropertyValue target = to.FindPropertyValue (accessString, true, false, false);
                if (null != target)
                    target.NativeValue = null == value ? null : value.NativeValue;
                }
            }
        }
    }
