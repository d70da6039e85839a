/*
 * Lists InstanceNodes for one side of the diff. The root level is every instance in the result
 * container, and a node's children are the instances at the other end of its relationship
 * instances. A ProcessedInstanceTracker kept for the navigator's lifetime makes each relationship
 * instance appear only under the first expanded parent that holds it, so cycles do not repeat
 * nodes.
 */
using System.Collections.Generic;
using Bentley.EC.Persistence;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem;
using Bentley.EC.Controls;
using Bentley.ECExchange.Differencing;
using Bentley.EC.Controls.Diff;
using Bentley.ECExchange;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    internal class PageableContainerNavigator : IInstanceNavigator
    {
        private PageableContainer<IECInstance> _results;
        private DiffManager _manager;
        private ProcessedInstanceTracker _processed = new ProcessedInstanceTracker();

        public PageableContainerNavigator(PageableContainer<IECInstance> results,DiffManager manager)
        {
            _results = results;
            _manager = manager;
        }

        public List<InstanceNode> GetNodes(InstanceNode parent)
        {
            List<InstanceNode> nodes = new List<InstanceNode>();
            if (parent == null)
            {
                foreach (IECInstance instance in _results.ElementsInAllPages)
                {
                    nodes.Add(CreateNode(null, instance));
                }
            }
            else
            {
                if (parent.HasChildren)
                {
                    foreach (IECRelationshipInstance relInstance in parent.Instance.GetRelationshipInstances())
                    {
                        if (!_processed.IsProcessed(relInstance))
                        {
                            _processed.MarkProcessed(relInstance);
                            // Whichever end of the relationship is not the parent becomes the
                            // child.
                            var instance = parent.Instance == relInstance.Source ? relInstance.Target : relInstance.Source;
                            nodes.Add(CreateNode(relInstance, instance));
                        }
                    }
                }
            }
            return nodes;
        }

        public InstanceNode CreateNode(IECRelationshipInstance relationship, IECInstance instance)
        {
            // The key joins the instance sync key with the relationship's, so one instance reached
            // through two relationships yields two distinct keys.
            string key = _manager.Comparer.GetSyncKey(instance).ToString();
            if (relationship != null)
            {
                key += _manager.Comparer.GetSyncKey(relationship).ToString();
            }

            // HasChildren only checks that some relationship exists. An expanded node can
            // therefore still return no children once all of its relationships were processed
            // under other parents.
            return new InstanceNode(instance, relationship, _manager.NamingProvider.GetName(instance), key,
                instance.GetRelationshipInstances().Count > 0);
        }


    }
}
