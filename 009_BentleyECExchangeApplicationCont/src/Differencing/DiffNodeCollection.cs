/*
 * A list view over one DiffNode's children that stores nothing of its own: every read and write
 * goes to the owner's children array and childCount. Adding a node sets its parent, slot index and
 * builder. Removal goes through DiffNode.Remove, which shifts the remaining siblings. The
 * non-generic IList members cast objects to DiffNode and forward to the typed members.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Collections.Generic;
using Bentley.Exceptions;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// class collection
    /// </summary>
    internal class DiffNodeCollection : IList
        {
        /// <summary>
        /// Node whose children this collection edits; for a tree's top level this is a placeholder
        /// node made by DiffTreeBuilder.
        /// </summary>
        DiffNode owner;
        /// <summary>
        /// Builder stamped on each node added through Add. It may be null, for example in a
        /// collection created on a clone.
        /// </summary>
        DiffTreeBuilder  _builder;

        public DiffNodeCollection (DiffNode owner, DiffTreeBuilder builder)
            {
            this._builder = builder;
            this.owner = owner;
            }

        public DiffNode Parent { get { return owner; } }

        /// <summary>
        /// Add a new node with the specified text
        /// </summary>
        public virtual DiffNode Add (string text) 
            {           
            DiffNode node = new DiffNode (text);
            Add (node);
            return node;
            }

        public virtual int Add (DiffNode node) 
            {
            if (node == null)
                throw new ArgumentNullException("node");

            // A node that already has a builder is refused. A node removed with notification has
            // its builder cleared and can be added again.
            if (node._builder != null)
                throw new ProgrammerException(LocalizedStrings.NodeAlreadyBelongsToAnotherDiffTree);
           
            // Room is made first; the post-increment then gives the node the old count as its
            // index. For example, the third child gets index 2 and childCount becomes 3.
            owner.EnsureCapacity();
            
            node.parent = owner;
            node._builder = this._builder;            
            node.index = owner.childCount++;
            owner.children[node.index] = node;
            return node.index;
            }


        public virtual void AddRange (DiffNode[] nodes) 
            {
            if (nodes == null)
                throw new ArgumentNullException("nodes");

            // Nodes are added one by one, so an exception part-way through leaves the earlier ones
            // in place.
            for (int i = 0; i < nodes.Length; i++)
                {                
                DiffNode node = nodes[i];
                Add(node);
                }
            }

        public virtual void AddRange (IEnumerable nodes) 
            {
            if (nodes == null)
                throw new ArgumentNullException("nodes");
            
            // foreach casts each element to DiffNode, so an element of another type throws.
            foreach (DiffNode node in nodes)
                {
                Add(node);
                }
            }

        public virtual void Clear() 
            {
            owner.Clear();
            }

        public bool Contains (DiffNode node) 
            {
            return (IndexOf(node) != -1);
            }

        public void CopyTo(Array dest, int index) 
            {            
            // Copies only the live slots; with no children the array may be null, so nothing is
            // copied.
            if (owner.childCount > 0)
                Array.Copy(owner.children, 0, dest, index, owner.childCount);            
            }

        public IEnumerator GetEnumerator() 
            {
            // Passes the children array together with childCount, the number of live slots in it.
            return new ArraySubsetEnumerator(owner.children, owner.childCount);
            }

        public int IndexOf (DiffNode node) 
            {        
            for (int i = 0; i < Count; i++)            
                {                
                // Compares references through object, so a different node with the same text is
                // not matched.
                if ((object)this[i] == (object)node) 
                    {
                    return i;
                    }
                }
            return -1;
            }

        public virtual void Insert (int index, DiffNode node) 
            {
            // check "fenceposts"
            if (index < 0)
                index = 0;

            // Out-of-range positions are clamped rather than rejected: -3 becomes 0, and 10 with
            // four children becomes 4, which is an append.
            if (index > owner.childCount)
                index = owner.childCount;

            owner.InsertNodeAt (index, node);
            }

        public void Remove (DiffNode node) 
            {
            node.Remove();
            }

        public virtual void RemoveAt (int index) 
            {
            // The indexer throws for a bad index before anything is removed.
            this[index].Remove();
            }

        public int Count
            {
            get
                {                
                return owner.childCount;
                }
            }

        public bool IsReadOnly 
            {
            get
                {
                return false;
                }
            }

        public virtual DiffNode this[int index] 
            {
            get
                {
                if (index < 0 || index >= owner.childCount)
                    throw new ArgumentOutOfRangeException("index");
            
                return owner.children[index];
                }
            set
                {
                // Replaces the slot in place, setting only the new node's parent and index.
                if (index < 0 || index >= owner.childCount)
                    throw new ArgumentOutOfRangeException("index", index, (string.Format(CultureInfo.InvariantCulture, LocalizedStrings.IndexValueShouldBeBetween0AndCountOfChildNodes1, 0, owner.childCount)));

                value.parent = owner;
                value.index = index;            
                owner.children[index] = value;
                }
            }

        bool ICollection.IsSynchronized 
            {
            get
                {
                return false;
                }
            }

        object ICollection.SyncRoot
            {
            get
                {
                return this;
                }
            }

        int IList.Add (object node) 
            {
            if (node == null) throw new ArgumentNullException("node");
            
            DiffNode realNode = node as DiffNode;
            if (realNode != null)
                return Add(realNode);

            // A value that is not a node becomes a new node whose text is the value's ToString(),
            // and the new node's index is returned.
            return Add (node.ToString()).index;
            }

        bool IList.Contains (object node) 
            {
            DiffNode realNode = node as DiffNode;
            // Anything that is not a DiffNode, null included, is reported as absent.
            return (realNode != null && Contains (realNode));
            }

        bool IList.IsFixedSize 
            {
            get
                {
                return false;
                }
            }

        object IList.this[ int index ] 
            {
            get
                {
                return this[index];
                }
            set
                {
                DiffNode node = value as DiffNode;
                // Only DiffNode values are accepted; anything else throws ArgumentException.
                if (node == null) throw new ArgumentException("value");
                this[index] = node;
                }
            }

        int IList.IndexOf (object node) 
            {
            DiffNode realNode = node as DiffNode;
            if (realNode != null)                           
                return IndexOf(realNode);
                
            return -1;
            }

        void IList.Insert (int index, object node) 
            {
            DiffNode realNode = node as DiffNode;
            if (realNode == null) 
                throw new ArgumentException("node");
            
            Insert(index, realNode);
            }

        void IList.Remove (object node) 
            {
            DiffNode realNode = node as DiffNode;
            // Values that are not nodes are ignored without error.
            if (realNode != null)
                Remove (realNode);
            }

        /// <summary>
        /// Sums the descendant counts of each node in this collection but does not count those
        /// nodes themselves. For example, two top-level nodes with 3 and 2 descendants give 5.
        /// </summary>
        public int GetAllNodesCount(bool countOnlyNodesWithDifferences)
            {
            int count = 0;

            foreach (DiffNode node in this)
                {
                count += node.GetAllChildrenCount(countOnlyNodesWithDifferences);
                }

            return count;
            }
        }
    }
