/*
 * Mutable holder for one entry on one side of the diff hierarchy. It carries the instance, the
 * relationship that led to it (null at the root level), a display label, whether the instance has
 * any relationships, and the matching key. The navigator fills it, and the tree builder pairs
 * source and target entries by Key.
 */
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    internal class InstanceNode
    {
        private IECInstance _instance;
        private IECRelationshipInstance _relationship;
        private string _label;
        private bool _hasChildren;
        /// <summary>
        /// Used as the dictionary key when pairing source and target nodes, so an equal key on both
        /// sides means the same entry.
        /// </summary>
        private string _key;

        public InstanceNode(IECInstance instance, IECRelationshipInstance relationship, string label, string key, bool hasChildren)
        {
            _instance = instance;
            _relationship = relationship;
            _label = label;
            _hasChildren = hasChildren;
            _key = key;
        }

        public IECInstance Instance
        {
            get
            {
                return _instance;
            }
            set
            {
                _instance = value;
            }
        }

        public IECRelationshipInstance Relationship
        {
            get
            {
                return _relationship;
            }
            set
            {
                _relationship = value;
            }
        }

        public bool HasChildren
        {
            get
            {
                return _hasChildren;
            }
            set
            {
                _hasChildren = value;
            }
        }

        public string Label
        {
            get
            {
                return _label;
            }
            set
            {
                _label = value;
            }
        }

        public string Key
        {
            get
            {
                return _key;
            }
            set
            {
                _key = value;
            }
        }

    }
}
