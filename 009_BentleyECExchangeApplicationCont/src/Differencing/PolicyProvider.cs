/*
 * Decides whether a compared instance may be committed to the target by looking up the persistence
 * service's policy for its class. Policies are cached by schema and class name for the current
 * connection. The cache is emptied when the connection changes or when DiffManager changes its
 * data source.
 */
using Bentley.Exceptions;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;

using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECExchange;
using Bentley.ECExchange.Differencing;
using Bentley.ECObjects;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using System.Collections.Generic;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class PolicyProvider
        {
        private Dictionary<string, PersistenceServicePolicy> _map = new Dictionary<string, PersistenceServicePolicy>(100);
        private RepositoryConnection _connection;
        private DiffManager _manager;

        public PolicyProvider (DiffManager manager)
            {
            _manager = manager;
            }

        public RepositoryConnection Connection
            {
            get { return _connection; }
            set
                {
                if (_connection != value)
                    {
                    _connection = value;
                    ClearCache ();
                    }
                }
            }

        public bool IsCommitable (ECKey key)
            {
            ComparedPair pair = _manager.Comparer.GetPair (key);
            // Takes the target instance's class when the pair has one, and otherwise the source
            // instance's class.
            IECClass ecClass = (pair.Target != null) ? pair.Target.Instance.ClassDefinition : pair.Source.Instance.ClassDefinition;
            PersistenceServicePolicy policy = GetPolicy (ecClass);
            // Deleted needs delete support, New needs insert support and ModifiedInTarget needs
            // update support; any other status is not commitable.
            switch (pair.Status)
                {
                case DiffStatus.Deleted:
                    return policy.Deleteable.Supported;
                case DiffStatus.New:
                    return policy.Insertable.Supported;
                case DiffStatus.ModifiedInTarget:
                    return policy.Updateable.Supported;
                default:
                    return false;
                }
            }

        public PersistenceServicePolicy GetPolicy (IECClass ecClass)
            {
            PersistenceServicePolicy policy;

            // Without a connection every operation is allowed; this policy is built fresh on each
            // call and is not cached.
            if (_connection == null)
                {
                policy = new PersistenceServicePolicy ();
                policy.Updateable = new PolicyAssertion (true);
                policy.Insertable = new PolicyAssertion (true);
                policy.Deleteable = new PolicyAssertion (true);
                }
            else
                {
                // Schema and class names are joined without a separator, e.g. schema "Plant" and
                // class "Pump" give the key "PlantPump"; a class without a schema uses its name
                // alone.
                string key = ((ecClass.Schema != null) ? ecClass.Schema.Name : "") + ecClass.Name;
                if (!_map.TryGetValue (key, out policy))
                    {
                    // On a cache miss the persistence service is asked once for this key, and the
                    // answer stays cached until ClearCache.
                    policy = PersistenceServiceFactory.GetService ().GetClassPolicy (_connection, ecClass, null);
                    _map.Add (key, policy);
                    }
                }

            return policy;
            }

        public void ClearCache ()
            {
            _map.Clear ();
            }
        }
    }
