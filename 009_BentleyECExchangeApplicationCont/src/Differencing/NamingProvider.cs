using System.Collections.Generic;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECExchange.Differencing;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    class NamingProvider
        {
        private DiffManager _manager;
        /// <summary>
        /// Constructor
        /// </summary>
        public NamingProvider (DiffManager manager)
            {
            _manager = manager;
            }

        /// <summary>
        /// Gets the name of the Instance specified by passing in a key
        /// </summary>
        public string GetName (ECKey key)
            {
            ComparedPair pair = _manager.Comparer.GetPair (key);
            IECInstance instance;
            // A deleted original or a new item exists only in the source version, so its name
            // comes from there; every other status reads the target.
            if (DiffStatus.DeleteOriginal == pair.InstanceStatus || null == pair.Target)
                instance = pair.Source.Instance;
            else
                instance = pair.Target.Instance;

            var rel = instance as IECRelationshipInstance;
            if (null != rel)
                {
                // If the instance is a relationship, recursively get the names of its source and target
                var parentKey = _manager.Comparer.GetSyncKey (rel.Source);
                var targetKey = _manager.Comparer.GetSyncKey (rel.Target);
                // A link is named after both ends joined by a hyphen, so ends named "Pump" and
                // "Valve" give "Pump-Valve".
                return GetName (parentKey) + "-" + GetName (targetKey);
                }

            string instancename = _manager.Extensions.Naming.GetName(instance);
            // When the naming extension gives null or empty, the item's identifier is shown
            // instead.
            return string.IsNullOrEmpty(instancename) ? key.InstanceId : instancename;
            }

        public string GetName (IECInstance instance)
            {
            return GetName(_manager.Comparer.GetSyncKey (instance));
            }

        public string GetName(IECClass ecClass)
            {
            // An empty display label still falls back to the class name.
            if (_manager.Options.UseClassDisplayLabels)
                {
                if (! string.IsNullOrEmpty(ecClass.DisplayLabel))
                    {
                    return ecClass.DisplayLabel;
                    }
                return ecClass.Name;
                }
            return ecClass.Name;
            }
        }
    }
