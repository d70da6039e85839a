/*
 * Builds a hierarchical diff tree. Each level lists instances from the source and target sides,
 * matched by key, and children are found by following relationship instances. A
 * PageableContainerNavigator walks each side over the data source's SourceResults and
 * TargetResults, so only query, exchange-definition and container data sources are accepted.
 * DoPopulateChildNodes fetches both sides' InstanceNodes for a node, or the roots for null.
 * PopulateDiffNodes pairs and sorts them, and CreateDiffNode derives each node's status,
 * commitability and image from the manager's comparer and policy provider. SetOwnership then links
 * new nodes that are joined by an embedding relationship.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Bentley.ECExchange.Differencing;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.Exceptions;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    internal class HierarchyDiffTreeBuilder : DiffTreeBuilder
    {
        private DiffManager _manager;
        private IInstanceNavigator _source;
        private IInstanceNavigator _target;

        public HierarchyDiffTreeBuilder(DiffManager diffManager)
        {
            _manager = diffManager;
            // Only these types expose result containers to navigate; the other data sources return
            // null results.
            if (_manager.DataSource is DataSource.Query || _manager.DataSource is DataSource.PageableContainers || _manager.DataSource is DataSource.ExchangeDefinition)
            {
                _source = new PageableContainerNavigator(_manager.DataSource.SourceResults, _manager);
                _target = new PageableContainerNavigator(_manager.DataSource.TargetResults, _manager);
            }
            else
            {
                throw new ProgrammerException(LocalizedStrings.CannotBuildHierarchyWithoutQueryOrPageableContainer);
            }
        }

        /// <summary>
        /// A null node means the root level. Otherwise the node's Tag must be a NodePairContext
        /// made by CreateDiffNode, and a side missing from the pair contributes no children.
        /// </summary>
        protected override void DoPopulateChildNodes(DiffNode node)
        {
            if (node == null)
            {
                PopulateDiffNodes(RootNodes, _source.GetNodes(null), _target.GetNodes(null));
                return;
            }

            var pair = ((NodePairContext)node.Tag).Pair;
            var sourceNodes = pair.Source != null ? _source.GetNodes(pair.Source) : new List<InstanceNode>();
            var targetNodes = pair.Target != null ? _target.GetNodes(pair.Target) : new List<InstanceNode>();

            PopulateDiffNodes(node.Nodes, sourceNodes, targetNodes);
        }

        /// <summary>
        /// Pairs nodes by InstanceNode.Key, e.g. source keys {A, B} and target keys {B, C} give the
        /// pairs (A, null), (B, B) and (null, C). A source key seen twice throws. A target key seen
        /// twice sets the Target of the same pair again.
        /// </summary>
        private void PopulateDiffNodes(DiffNodeCollection nodes, List<InstanceNode> sourceNodes, List<InstanceNode> targetNodes)
        {
            Dictionary<string, Pair<InstanceNode>> map = new Dictionary<string, Pair<InstanceNode>>();
            foreach (var sourceNode in sourceNodes)
            {
                if (!map.ContainsKey(sourceNode.Key))
                {
                    map.Add(sourceNode.Key, new Pair<InstanceNode>(sourceNode, null));
                }
                else
                {
                    throw new ProgrammerException(LocalizedStrings.CannotBuildHierarchyWhenThereAreTwoInstancesWithTheSameID);
                }
            }
            foreach (var targetNode in targetNodes)
            {
                Pair<InstanceNode> result;
                if (map.TryGetValue(targetNode.Key, out result))
                {
                    result.Target = targetNode;
                }
                else
                {
                    map.Add(targetNode.Key, new Pair<InstanceNode>(null, targetNode));
                }
            }
            // The capacity is an upper bound; every matched pair makes the real count smaller.
            var list = new List<DiffNode>(sourceNodes.Count + targetNodes.Count);
            foreach (Pair<InstanceNode> pair in map.Values)
            {
                list.Add(CreateDiffNode(pair));
            }
            // Sorting before insertion gives a fixed order, since Dictionary value order is not
            // guaranteed.
            list.Sort(new Comparer());
            foreach (DiffNode dn in list)
            {
                nodes.Add(dn);
                // Ownership is set per node as it is added, reading its Parent and the parent's
                // IsNew flag.
                SetOwnership(dn);
            }
        }

        /// <summary>
        /// Label, tag and backed keys come from the target side when it exists, else from the
        /// source. BackedKeys holds the relationship sync key first, when there is one, and then
        /// the instance sync key. GetCheckedKeys depends on that order.
        /// </summary>
        private DiffNode CreateDiffNode(Pair<InstanceNode> pair)
        {
            var representation = pair.Target != null ? pair.Target : pair.Source;
            var label = representation.Label;
            if (_manager.Options.ShowClassesInHierarchicalMode)
            {
                label = label + " : " + _manager.NamingProvider.GetName(representation.Instance.ClassDefinition);
            }
            DiffNode node = new DiffNode(label);
            node.Tag = new NodePairContext(representation.Label, pair);
            if (representation.Relationship != null)
            {
                node.BackedKeys.Add(_manager.Comparer.GetSyncKey(representation.Relationship));
            }
            if (representation.Instance != null)
            {
                node.BackedKeys.Add(_manager.Comparer.GetSyncKey(representation.Instance));
            }

            ECKey srcSyncKey;
            ECKey trgSyncKey;
            // Status follows which sides are present. With both sides, the comparer's status for
            // the shared sync key is used; source only is New, and target only is Deleted. Both
            // sides must carry instances with equal sync keys, or a ProgrammerException is thrown.
            if (pair.Source != null && pair.Target != null)
            {
                if (pair.Source.Instance != null && pair.Target.Instance != null)
                {
                    srcSyncKey = _manager.Comparer.GetSyncKey(pair.Source.Instance);
                    trgSyncKey = _manager.Comparer.GetSyncKey(pair.Target.Instance);
                    if (!srcSyncKey.Equals(trgSyncKey))
                    {
                        throw new ProgrammerException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.IncomparableObjectsSource0Target1, srcSyncKey, trgSyncKey));
                    }
                    node.Status = GetStatus(_manager.Comparer.GetStatus(srcSyncKey));
                }
                else
                {
                    throw new ProgrammerException(LocalizedStrings.NodesWithoutUnderlyingInstancesAreNotSupported);
                }
            }
            else if (pair.Source != null && pair.Target == null)
            {
                node.Status = DiffNodeStatus.New;
            }
            else if (pair.Source == null && pair.Target != null)
            {
                node.Status = DiffNodeStatus.Deleted;
            }
            else
            {
                throw new ProgrammerException(LocalizedStrings.ImpossibleToHaveDiffNodeWithoutUnderlyingInstanceNodesAtAll);
            }

            // Indefinite is OR-ed onto the base status whenever either side has relationships.
            node.HasChildren = HasChildren(pair);
            if (node.HasChildren)
            {
                node.Status |= DiffNodeStatus.Indefinite;
            }

            var instanceSyncKey = _manager.Comparer.GetSyncKey(representation.Instance);
            var relationshipSyncKey = representation.Relationship != null ? _manager.Comparer.GetSyncKey(representation.Relationship) : null;
            var comparedPair = _manager.Comparer.GetPair(instanceSyncKey);
            var relationshipComparedPair = (relationshipSyncKey != null) ? _manager.Comparer.GetPair(relationshipSyncKey) : null;
            // The policy provider is asked about whichever key carries the change. A conflicted
            // instance also needs its changed relationship to be commitable, and a removed
            // instance is judged on its own key. Otherwise a conflicted or removed relationship
            // decides, and failing that the instance key does. For example, an unchanged instance
            // under a removed relationship takes its answer from the relationship key.
            if (DiffStatus.Conflicted == comparedPair.Status)
            {
                node.IsCommitable = _manager.PolicyProvider.IsCommitable(instanceSyncKey);
                if ((relationshipSyncKey != null) && node.IsCommitable && (relationshipComparedPair.Status != DiffStatus.Unchanged))
                {
                    node.IsCommitable = _manager.PolicyProvider.IsCommitable(relationshipSyncKey);
                }
            }
            else if (DiffStatus.Removed == comparedPair.Status)
            {
                node.IsCommitable = _manager.PolicyProvider.IsCommitable(instanceSyncKey);
            }
            else
            {
                if ((relationshipSyncKey != null) && ((DiffStatus.Conflicted == relationshipComparedPair.Status) || (DiffStatus.Removed == relationshipComparedPair.Status)))
                {
                    node.IsCommitable = _manager.PolicyProvider.IsCommitable(relationshipSyncKey);
                }
                else
                {
                    node.IsCommitable = _manager.PolicyProvider.IsCommitable(instanceSyncKey);
                }
            }
            // Checkboxes are enabled only on nodes that can be committed.
            node.IsCheckable = node.IsCommitable;
            node.IsResourceBacked = _manager.Comparer.GetPair(instanceSyncKey).IsResourceBacked;

            SetNodeImage(node);
            return node;
        }

        /// <summary>
        /// Orders nodes by class name, then label, using an ordinal comparison. For example, "Pipe
        /// : B" sorts before "Valve : A", and uppercase letters sort before lowercase.
        /// </summary>
        private class Comparer : IComparer<DiffNode>
        {
            public int Compare(DiffNode x, DiffNode y)
            {
                return string.Compare(GetCompareString(x), GetCompareString(y), StringComparison.Ordinal);
            }

            private static string GetCompareString(DiffNode n)
            {
                var pair = ((NodePairContext)n.Tag).Pair;
                var representation = pair.Target != null ? pair.Target : pair.Source;
                return representation.Instance.ClassDefinition.Name + " : " + representation.Label;
            }
        }

        /// <summary>
        /// Acts only when both the node and its parent report IsNew, and the relationship is read
        /// from the source side of the pair. With an embedding relationship whose strength
        /// direction is Forward, the parent owns the child. With any other direction, the child
        /// owns the parent.
        /// </summary>
        private static void SetOwnership(DiffNode dn)
        {
            if (dn.Parent != null && dn.Parent.IsNew && dn.IsNew)
            {
                NodePairContext context = (NodePairContext)dn.Tag;
                if (context.Pair.Source.Relationship != null)
                {
                    IECRelationshipClass relClass = (IECRelationshipClass)context.Pair.Source.Relationship.ClassDefinition;
                    if (StrengthType.Embedding == relClass.Strength)
                    {
                        if (RelatedInstanceDirection.Forward == relClass.StrengthDirection)
                        {
                            if (dn.Parent.OwnedNodes == null)
                            {
                                dn.Parent.OwnedNodes = new List<DiffNode>();
                            }
                            dn.Parent.OwnedNodes.Add(dn);
                            dn.Owner = dn.Parent;
                        }
                        else
                        {
                            dn.Parent.Owner = dn;
                            if (dn.OwnedNodes == null)
                            {
                                dn.OwnedNodes = new List<DiffNode>();
                            }
                            dn.OwnedNodes.Add(dn.Parent);
                        }
                    }
                }
            }
        }

        protected override void SetNodeImage(DiffNode dn)
        {
            Pair<InstanceNode> pair = ((NodePairContext)dn.Tag).Pair;
            var representation = pair.Target != null ? pair.Target : pair.Source;
            IECClass ecClass = representation.Instance.ClassDefinition;
            // The modified flag is a bit test on the status, so it still holds when Indefinite is
            // also set.
            int imageIndex = _manager.ImageProvider.GetImageIndex(ecClass, (dn.Status & DiffNodeStatus.Modified) != 0, dn.IsResourceBacked);
            dn.CollapsedImageIndex = imageIndex;
            dn.ExpandedImageIndex = imageIndex;
        }

        /// <summary>
        /// When the node has a relationship, BackedKeys[1] is its instance key, with the
        /// relationship key at index 0. So for a new node under an unchecked new parent, only the
        /// instance key is returned.
        /// </summary>
        protected override List<ECKey> GetCheckedKeys(DiffNode node)
        {
            if (node.IsNew && node.Parent != null && node.Parent.IsNew && !node.Parent.IsChecked)
            {
                //this is a possible situation when user has not checked parent node but only relationship below
                //due to policy flags.  May produce odd results but what can we do about it?
                return new List<ECKey>(new ECKey[] { node.BackedKeys[1] });
            }
            else
            {
                return node.BackedKeys;
            }
        }

        /// <summary>
        /// True if either side's instance had any relationship instances when its InstanceNode was
        /// built.
        /// </summary>
        private static bool HasChildren(Pair<InstanceNode> pair)
        {
            if (pair.Source != null && pair.Source.HasChildren)
            {
                return true;
            }
            if (pair.Target != null && pair.Target.HasChildren)
            {
                return true;
            }
            return false;
        }
    }
}
