/*
 * Holds one node of a difference tree. The node keeps its children in an array that it grows by
 * hand, next to a live count. Each child records its parent and its slot index, so siblings can be
 * reached and shifted in place. Children are attached through the DiffNodeCollection that Nodes
 * creates lazily, and that collection writes into this same array and count. A node also carries
 * its comparison status as bit flags, a check state, the ECKeys it stands for and an
 * Owner/OwnedNodes link. Check changes take effect only once the node has a DiffTreeBuilder, which
 * is told of them through OnNodeChecked.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Bentley.ECObjects.Instance;
using System.ComponentModel;
using System.Xml.Serialization;
using Bentley.Exceptions;
using Bentley.ECObjects.Schema;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class DiffNode : MarshalByRefObject, ICloneable, IComparable
        {
        #region Public Fields

        /// <summary>
        /// Number of used slots in children; slots at or past this count are not live children.
        /// </summary>
        internal int    childCount;
        /// <summary>
        /// Backing array. It gets four slots on first growth and doubles when full, and it may be
        /// null while there are no children.
        /// </summary>
        internal DiffNode[] children; 
        /// <summary>
        /// Position of this node within parent.children, renumbered whenever earlier siblings are
        /// inserted or removed.
        /// </summary>
        internal int    index;
        /// <summary>
        /// Created on first access to Nodes and bound to whatever builder this node has at that
        /// moment.
        /// </summary>
        DiffNodeCollection   nodes; 
        internal DiffNode    parent;  
        internal string text; 
        object userData;
        bool _checked;
        /// <summary>
        /// When this node is checked, its Owner is checked as well (see
        /// DiffTreeBuilder.OnNodeChecked).
        /// </summary>
        DiffNode _owner;
        /// <summary>
        /// Nodes that are unchecked together with this one when this is a New node being unchecked;
        /// may be null.
        /// </summary>
        List<DiffNode> _ownedNodes;

        /// <summary>
        /// Builder this node belongs to. It is set when the node is added to a collection and
        /// cleared when the node is removed with notification. DiffNodeCollection.Add refuses a
        /// node whose builder is already set.
        /// </summary>
        internal DiffTreeBuilder _builder;

        /// <summary>
        /// Starts true, so a node counts as expandable until told otherwise; PopulateChildNodes
        /// skips nodes where this is false.
        /// </summary>
        private bool _hasChildren = true;
        /// <summary>
        /// A fresh GUID string for each instance; Clone does not copy it, so a clone gets its own.
        /// </summary>
        private string _id = Guid.NewGuid().ToString();

        private List<ECKey> _backedKeys = new List<ECKey>(2);

        #endregion
        #region Underlying Data
        public bool IsResourceBacked;

        public int ExpandedImageIndex = -1;
        public int CollapsedImageIndex = -1;

        /// <summary>
        /// Bit flags, so a node can for example be both Modified and DifferentByChild; the Is*
        /// properties below each test single bits.
        /// </summary>
        public DiffNodeStatus Status;
        public bool IsCommitable;
        /// <summary>
        /// Gates every change to IsChecked, unchecking included.
        /// </summary>
        public bool IsCheckable;
        #endregion

        /// <summary>
        /// Create an empty node.
        /// </summary>
        public DiffNode()
            {            
            }

        /// <summary>
        /// Create a node with specified text.
        /// </summary>
        public DiffNode (string text)
            {
            this.text = text;
            }

        /// <summary>
        /// Set/Get the Unique Identifier for this Node.
        /// </summary>
        public string ID
            {
            get
                {
                return _id;
                }            
            set
                {
                _id = value;
                }
            }

        /// <summary>
        /// Whether the node is checked
        /// </summary>
        public bool IsChecked
            {
            get
                {
                return _checked;
                }
            set
                {
                // Without a builder the assignment is dropped silently, so only nodes attached to
                // a builder's tree can change check state.
                if (_builder == null)
                    {
                    return;
                    }

                // Only a real change on a checkable node is stored and reported. Assigning the
                // current value again raises nothing, which is what ends the owner/owned cascades
                // in OnNodeChecked.
                if (_checked != value && this.IsCheckable)
                    {
                    _checked = value;
                    _builder.OnNodeChecked (this);
                    }
                }
            }

        /// <summary>
        /// ECKeys for this node 
        /// </summary>
        public List<ECKey> BackedKeys
            {            
            get
                {
                return _backedKeys;
                }
            set
                {
                // Null is replaced by an empty list, so the getter does not return null.
                if (value == null)
                    {
                    _backedKeys = new List<ECKey>();
                    }
                else
                    {
                    _backedKeys = value;
                    }
                }
            }

        public DiffNode Owner
            {
            get
                {
                return _owner;
                }
            set
                {
                _owner = value;                  
                }
            }
        
        public List<DiffNode> OwnedNodes
            {
            get
                {
                return _ownedNodes;
                }
            set
                {
                _ownedNodes = value;
                }
            }


        /// <summary>
        /// Makes room before an append: a null array becomes 4 slots, and a full array doubles. For
        /// example, 4 children in 4 slots become 8 slots, with the first 4 copied over.
        /// </summary>
        internal void EnsureCapacity ()
            {
            if (this.children == null)
                {
                this.children = new DiffNode[4];
                }
            else if (childCount == children.Length) 
                {
                DiffNode[] temp = new DiffNode[childCount * 2];          
                Array.Copy(children, 0, temp, 0, childCount);            
                children = temp;
                }
            }

        internal void Clear ()
            {
            // Each Remove(true) takes out the last child and decrements childCount, so the loop
            // ends when none remain. Working from the end means no sibling has to be shifted.
            while (childCount > 0) 
                {
                children[childCount-1].Remove(true);
                }
            this.children = null;
            }

        /// <summary>     
        /// Clones this node     
        /// </summary>  
        public virtual object Clone ()         
            {            
            // Copies the text, the Tag reference and a deep copy of the children in their order.
            // Status, flags, check state, BackedKeys and owner links are not copied, and the clone
            // has no parent or builder.
            DiffNode theClone; 
            Type t = this.GetType();
            if (t == typeof(DiffNode))
                theClone = new DiffNode (this.text);
            else
                {
                // Subclasses are created through their parameterless constructor.
                theClone = (DiffNode)Activator.CreateInstance (t);
                
                }
            theClone.Text = this.text;

            if ( childCount > 0)
                {
                // Sizing the array to childCount up front means Add never has to grow it while the
                // copies are appended.
                theClone.children = new DiffNode[childCount]; 
                // order added should be same as order cloned.  (can't just copy array)
                for (int i=0; i<childCount; ++i)         
                    {                
                    // Going through Nodes.Add sets each copy's parent, its index and the clone's
                    // childCount. The clone's collection was made without a builder, so the copies
                    // get none.
                    theClone.Nodes.Add ((DiffNode)children[i].Clone());            
                    }
                }
            theClone.Tag = this.Tag;             
            return theClone;        
            }

        /// <summary>
        /// return count of all children under this node
        /// </summary>
        public int GetAllChildrenCount (bool countOnlyNodesWithDifferences)
            {
            // Counts descendants, not this node. Unfiltered, each level adds its childCount and
            // recurses into every child. Filtered, only children whose Status is not Equal are
            // counted and descended into, so an Equal child hides its whole subtree. Example: 3
            // children, one of them Modified with 2 Equal children of its own, give 3 + 2 = 5
            // unfiltered and 1 + 0 = 1 filtered.
            int count = 0;

            if (!countOnlyNodesWithDifferences)
                count = childCount;

            for (int i = 0; i < childCount; i++)
                {
                if (countOnlyNodesWithDifferences)
                    {
                    if (children[i].Status != DiffNodeStatus.Equal)
                        {
                        count++;
                        count += children[i].GetAllChildrenCount(countOnlyNodesWithDifferences);
                        }

                    continue;
                    }
                
                count += children[i].GetAllChildrenCount(countOnlyNodesWithDifferences);
                }

            return count;
            }

        /// <summary>
        /// Inserting a node into the list of children 
        /// </summary>
        /// <param name="index">Index at which new node will be added</param>
        /// <param name="node">Node to add</param>
        internal  void InsertNodeAt (int index, DiffNode node)
            {
            // Writes up to children[childCount], so the array must already have a free slot past
            // the last child. The inserted node takes this node's builder.
            node.parent = this;
            node._builder = this._builder;
            node.index  = index;

            // move nodes up
            for (int i = childCount; i > index ; i--)
                {
                (children[i] = children[i-1]).index = i;                  
                }
            
            // The loop walks down from the end, moving each later sibling one slot right and
            // renumbering it. Example: inserting at 1 into [a,b,c] gives [a,node,b,c], with b and
            // c at 2 and 3.
            children[index] = node;
            childCount++;
            }

        public void Remove ()
            {
            Remove(true);
            }

        internal void Remove (bool notify)
            {
            // Descendants are detached with notify false, so they keep their parent links; only
            // this node is unlinked from its parent.
            for (int i = 0; i < childCount; i++) 
                children[i].Remove(false);

            if (notify) 
                {
                // Closes the gap by shifting later siblings one slot left and renumbering them.
                // Example: removing index 1 from [a,b,c] leaves [a,c] with c at 1, and the old
                // last slot now lies outside childCount.
                for (int i = index; i<parent.childCount-1; i++)
                    {                    
                    (parent.children[i] = parent.children[i+1]).index = i;                    
                    }
               
                parent.childCount--;
                parent = null;
                // With the builder cleared, the node can be added to a collection again.
                _builder = null;
                }
            }

        public override string ToString()
            {
            return text == null ? "" : text;
            }

        public DiffNode FirstNode
            {
            get
                {
                if (childCount == 0)                
                    return null;

                return children[0];
                }
            }

        public int Index
            {
            get
                {             
                return index;
                }
            }
        public DiffNode LastNode
            {
            get
                {
                if (childCount == 0)
                    return null;
               
                return children [childCount - 1];
                }
            }

        public DiffNode NextNode
            {
            get
                {
                // Needs a parent. The lookup goes through parent.Nodes, so the index is checked
                // against the live child count.
                if (index + 1 < parent.Nodes.Count)
                    return parent.Nodes[index + 1];
                
                return null;
                }
            }

        [ListBindable(false)]
        public DiffNodeCollection Nodes
            {
            get
                {
                // The builder captured here is the one stamped on every child later added through
                // this collection.
                if (nodes == null)
                    {
                    nodes = new DiffNodeCollection (this, this._builder);
                    }

                return nodes;
                }
            }

        public DiffNode Parent
            {
            get
                {
                return parent;
                }
            }

        public DiffNode PrevNode
            {
            get
                {
                if (index > 0 && index <= parent.Nodes.Count)
                    return parent.Nodes[index - 1];
                
                return null;
                }
            }

        public bool HasChildren
            {
            get
                {
                return this._hasChildren;
                }
            set
                {
                this._hasChildren = value;
                }
            }

        public bool HasDifferences
            {
            get
                {
                // True when any of the four difference bits is set; Indefinite or Equal alone does
                // not count.
                return (this.Status & (DiffNodeStatus.Modified | DiffNodeStatus.DifferentByChild | DiffNodeStatus.New | DiffNodeStatus.Deleted)) > 0;
                }
            }

        public bool IsNew
            {
            get
                {
                return (this.Status & DiffNodeStatus.New) > 0;
                }
            }

        public bool IsDeleted
            {
            get
                {
                return (this.Status & DiffNodeStatus.Deleted) > 0;
                }
            }

        public bool IsModified
            {
            get
                {
                return (this.Status & DiffNodeStatus.Modified) > 0;
                }
            }

        public bool HasBackedKeys
            {
            get
                {
                return _backedKeys != null && _backedKeys.Count > 0;
                }
            }

        public bool IsDifferentByChild
            {
            get
                {
                return (this.Status & DiffNodeStatus.DifferentByChild) > 0;
                }
            }

        public bool IsIndefinite
            {
            get
                {
                return (this.Status & DiffNodeStatus.Indefinite) > 0;
                }
            }

        public bool IsEqual
            {
            get
                {
                // A node counts as equal when none of Modified, New or Deleted is set, so a node
                // that is only DifferentByChild or Indefinite is still equal here.
                return Status == DiffNodeStatus.Equal || ((Status & (DiffNodeStatus.Modified | DiffNodeStatus.New | DiffNodeStatus.Deleted)) == 0);
                }
            }

        public object Tag
            {
            get
                {                
                return userData;
                }
            set
                {
                userData = value;
                }
            }

        [Localizable(true)]
        public string Text
            {
            get
                {
                return text == null ? "" : text;
                }
            set
                {
                text = value;
                }
            }

        public int CompareTo (object obj)
            {
            DiffNode node = (DiffNode)obj;
            // Ordinal comparison of Text, which decides the order when sibling lists are sorted.
            // The cast throws for anything that is not a DiffNode.
            return string.Compare(this.Text, node.Text, StringComparison.Ordinal);
            }
        }
    }
