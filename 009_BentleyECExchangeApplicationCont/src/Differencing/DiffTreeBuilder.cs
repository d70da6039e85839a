/*
 * Base for the object that fills a difference tree on demand and keeps its check state and
 * difference flags consistent. Subclasses supply DoPopulateChildNodes and SetNodeImage. The base
 * creates the top-level collection and expands nodes level by level. After each expansion it
 * pushes DifferentByChild, and the removal of Indefinite, up through the ancestors. Nodes report
 * check changes through OnNodeChecked, which counts checked nodes that carry keys and raises
 * HasCheckedKeysChanged when that count crosses zero. GetCheckedKeys walks the whole tree to
 * gather the keys of checked nodes without duplicates.
 */
#region Using Clauses
using System;
using System.Collections.Generic;

using System.Windows.Forms;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.ECExchange.Differencing;


#endregion

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// Carries the nodes whose status, image or check state has just changed, so a view can refresh
    /// them.
    /// </summary>
    internal class DiffTreeEventArgs : EventArgs
        {
        List<DiffNode> _nodes;

        public DiffTreeEventArgs (List<DiffNode> nodes)
            {
            _nodes = nodes;
            }

        public List<DiffNode> Nodes
            {
            get
                {
                return _nodes;
                }
            }    
        }

    internal abstract class DiffTreeBuilder
        {        
        /// <summary>
        /// Created on first access to RootNodes; its owner is a placeholder node that has no
        /// parent.
        /// </summary>
        DiffNodeCollection _roots = null;

        /// <summary>
        /// Number of checked nodes that have backed keys; changed only in OnNodeChecked.
        /// </summary>
        int _checkedNodesCount = 0;

        public DiffNodeCollection RootNodes
            {
            get
                {
                if (this._roots == null)
                    {
                    this._roots = new DiffNodeCollection(new DiffNode(), this);
                    // The field is assigned before population because subclasses add their
                    // top-level nodes through RootNodes; in the other order the getter would keep
                    // re-entering itself. The null argument tells the subclass to build the top
                    // level.
                    this.DoPopulateChildNodes(null);
                    }
                return this._roots;                
                }
            }

        /// <param name="node">node</param>
        /// <param name="levelsCount">levels to populate, -1-to populate all levels</param>
        public void PopulateChildNodes (DiffNode node, int levelsCount)
            {
            if (node == null)
                {
                throw new ArgumentNullException("node");
                }

            // A node that already has children is not populated again.
            if (!node.HasChildren || node.Nodes.Count > 0)
                {
                return;
                }

            this.DoPopulateChildNodes(node);
            // The status flags of the node and its ancestors are brought up to date from the new
            // children straight away.
            this.UpdateParentNodesStatuses(node);

            // Zero populates only this node; a positive count is passed down to the children one
            // less, and a negative one unchanged.
            if (levelsCount < 0 || levelsCount > 0)
                {
                foreach (DiffNode child in node.Nodes)
                    {
                    // For example, levelsCount 1 populates the node and then each child with 0,
                    // which populates only that child.
                    this.PopulateChildNodes(child, levelsCount < 0 ? levelsCount : levelsCount - 1);
                    }
                }
            }

        protected abstract void DoPopulateChildNodes (DiffNode node);
        protected abstract void SetNodeImage (DiffNode dn);

        public event EventHandler<DiffTreeEventArgs> NodesStateUpdated;

        protected DiffTreeBuilder ()
            {            
            }

        public event EventHandler HasCheckedKeysChanged;

        public bool HasCheckedNodes
            {
            get
                {
                return this.CheckedNodesCount > 0;
                }
            }

        public List<ECKey> GetCheckedKeys ()
            {
            if (this.HasCheckedNodes)
                {
                // The dictionary serves as a set, so a key backed by several checked nodes is
                // listed once, going by ECKey's equality.
                Dictionary<ECKey, object> map = new Dictionary<ECKey, object>(1000);                
                this.FillCheckedKeysMap(this.RootNodes, map);

                List<ECKey> result = new List<ECKey>(map.Count);
                result.AddRange(map.Keys); 
                
                return result;
                }

            // Returns an empty list, not null, when nothing is checked.
            return new List<ECKey>();
            }

        public void CheckAll ()
            {
            CheckUncheckNodes(this.RootNodes, true, true);
            }        

        public void UncheckAll ()
            {
            using (new WaitCursor())
                {
                CheckUncheckNodes(this.RootNodes, false, true);
                }
            }

        protected static void CheckUncheckNodes(DiffNodeCollection diffNodes, bool check, bool recursively)
            {
            foreach (DiffNode node in diffNodes)
                {
                // When checking, non-checkable nodes are skipped. When unchecking, every node is
                // set to false, though the IsChecked setter itself ignores non-checkable nodes.
                if ((check && node.IsCheckable) || (!check))
                    node.IsChecked = check;

                if (recursively)
                    CheckUncheckNodes(node.Nodes, check, recursively);
                }
            }

        public void CheckUncheckSubNodes (DiffNode node, bool check, bool recursively)
            {
            CheckUncheckNodes(node.Nodes, check, recursively);
            }

        private void FillCheckedKeysMap(DiffNodeCollection diffNodes, Dictionary<ECKey, object> map)
            {
            foreach (DiffNode node in diffNodes)
                {
                // The walk descends under every node, checked or not, so checked nodes deep under
                // an unchecked parent still contribute their keys.
                if (node.IsChecked)
                    {
                    foreach (ECKey key in this.GetCheckedKeys(node))
                        {
                        if (!(map.ContainsKey(key)))
                            {
                            map.Add(key, null);
                            }
                        }
                    }

                if (node.Nodes.Count > 0)
                    {
                    this.FillCheckedKeysMap(node.Nodes, map);
                    }
                }
            }

        protected virtual List<ECKey> GetCheckedKeys (DiffNode node)
            {
            // Keys contributed by one checked node; subclasses can override this to supply other
            // keys.
            return node.BackedKeys;
            }

        /// <summary>
        /// Responds to click on tree node (checked/unchecked)
        /// </summary>
        protected internal virtual void OnNodeChecked(DiffNode node)
            {
            // Listeners are told before the counter and the owner links change.
            this.RaiseNodesStateUpdated(node);

            // Only nodes with keys change the counter, so folder nodes without keys never change
            // HasCheckedNodes.
            if (node.HasBackedKeys)
                {
                if (node.IsChecked)
                    {
                    this.CheckedNodesCount++; 
                    }
                else
                    {
                    this.CheckedNodesCount--;                    
                    }

                if (node.IsChecked && node.Owner != null)
                    {
                    // Checking a node checks its owner, and that re-enters this method for the
                    // owner. The setter ignores values that do not change, so the chain stops.
                    if (!node.Owner.IsChecked)
                        {
                        node.Owner.IsChecked = true;
                        }
                    }
                else if (!node.IsChecked && node.OwnedNodes != null && node.IsNew)
                    {                    
                    // Unchecking a New node unchecks every node it owns, and each of those
                    // re-enters this method.
                    foreach (DiffNode onode in node.OwnedNodes)
                        {
                        if (onode.IsChecked)
                            {
                            onode.IsChecked = false;                         
                            }
                        }
                    }
                }
            }

        protected int CheckedNodesCount
            {
            get
                {
                return this._checkedNodesCount;
                }
            set
                {
                // HasCheckedKeysChanged is raised only when the count crosses between zero and
                // non-zero: 0→1 and 1→0 raise it, while 1→2 does not.
                if (value != this._checkedNodesCount)
                    {
                    bool beforeValue = this.HasCheckedNodes;
                    this._checkedNodesCount = value;
                    if (beforeValue != this.HasCheckedNodes)
                        {
                        this.RaiseHasCheckedNodesChanged();
                        }
                    }
                }
            }

        protected void RaiseHasCheckedNodesChanged ()
            {
            if (this.HasCheckedKeysChanged != null)
                {
                this.HasCheckedKeysChanged(this, EventArgs.Empty);
                }
            }

        protected void RaiseNodesStateUpdated (List<DiffNode> nodes)
            {
            if (this.NodesStateUpdated != null)
                {                                
                this.NodesStateUpdated(this, new DiffTreeEventArgs(nodes));
                }
            }

        protected void RaiseNodesStateUpdated (DiffNode node)
            {
            if (this.NodesStateUpdated != null)
                {
                this.NodesStateUpdated(this, new DiffTreeEventArgs(new List<DiffNode>(new DiffNode[]{node})));
                }
            }

        protected virtual bool UpdateCheckableState (DiffNode dn)
            {
            // Returns whether the node's checkability changed; the base changes nothing.
            return false;
            }

        protected List<DiffNode> UpdateParentNodesStatuses(DiffNode closestParent)
            {
            bool differenceFound = false;
            // This stays true only when no child is Indefinite, and it then means Indefinite can
            // be cleared from the ancestors.
            bool allIndefinite = true;

            foreach (DiffNode childNode in closestParent.Nodes)
                {
                if ((childNode.Status & DiffNodeStatus.Modified) > 0 ||
                    (childNode.Status & DiffNodeStatus.New) > 0 ||
                    (childNode.Status & DiffNodeStatus.Deleted) > 0)
                    {
                    differenceFound = true;
                    }

                if ((childNode.Status & DiffNodeStatus.Indefinite) > 0)
                    {
                    allIndefinite = false;
                    } 
                }

            // There is nothing to push up when no child differs and some child is still
            // Indefinite.
            if (!differenceFound && !allIndefinite)
                {
                return new List<DiffNode>();
                }

            List<DiffNode> updatedNodes = new List<DiffNode>();
            // The walk starts at closestParent itself and climbs; only the nodes whose flags
            // actually change are collected in updatedNodes.
            this.UpdateParentNodesStatuses(closestParent,  updatedNodes, allIndefinite, differenceFound);

            if (updatedNodes.Count > 0)
                {
                foreach (DiffNode node in updatedNodes)
                    {
                    this.UpdateCheckableState(node);
                    }
                // One event carries every changed node.
                this.RaiseNodesStateUpdated(updatedNodes);
                }

            return updatedNodes;
            }

        protected void UpdateParentNodesStatuses (DiffNode parent, List<DiffNode> nodes, bool removeIndefinite, bool addDifferentByChild)
            {
            if (parent == null)
                {
                return;            
                }

            // update stays true only if neither flag changes on this node. That ends the climb, so
            // ancestors above an already-flagged node are not visited.
            bool update = true;

            if (addDifferentByChild)
                {
                if ((parent.Status & DiffNodeStatus.DifferentByChild) == 0)
                    {
                    // Example: a child is Modified, the parent is Indefinite, and no child is
                    // Indefinite any more. The parent gains DifferentByChild and loses Indefinite,
                    // is collected, and the same two changes are then tried on the grandparent.
                    parent.Status |= DiffNodeStatus.DifferentByChild;
                    update = false;
                    }
                }

            if (removeIndefinite)
                {
                if ((parent.Status & DiffNodeStatus.Indefinite) > 0)
                    {
                    parent.Status &= ~DiffNodeStatus.Indefinite;
                    update = false;
                    }
                }

            if (update)
                {
                return;
                }            

            nodes.Add(parent);

            // The placeholder owner of the top-level collection has no parent, so it is collected
            // but gets no image, and the recursion ends there.
            if (parent.Parent != null)
                {
                this.SetNodeImage(parent);
                this.UpdateParentNodesStatuses(parent.Parent,  nodes, removeIndefinite, addDifferentByChild);
                }
            }
        
        protected static DiffNodeStatus GetStatus(DiffStatus diffStatus)
            {
            switch (diffStatus)
                {
                case DiffStatus.Modified:
                    return DiffNodeStatus.Modified;
                case DiffStatus.Equal:
                    return DiffNodeStatus.Equal;
                case DiffStatus.New:
                    return DiffNodeStatus.New;
                case DiffStatus.Deleted:
                    return DiffNodeStatus.Deleted;
                default:
                    // Any DiffStatus other than the four listed maps to Indefinite.
                    return DiffNodeStatus.Indefinite;
                }           
            }
        }
    }
