// Stand-in for the maker's EC framework (Bentley.EC.Plugin): the persistence provider a plug-in implements,
// and the registry that creates a plug-in's providers from their type names and finds them by plug-in id.
using System;
using System.Collections.Generic;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.EC.Plugin
{
    /// <summary>Reads and writes the instances of a plug-in's open repositories.</summary>
    public abstract class PersistenceProvider
    {
        public abstract string[] GetLocalSchemaNames(RepositoryConnection connection);
        public abstract IECSchema GetSchema(RepositoryConnection connection, string schemaFullName);
        public abstract QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters);
        public abstract void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, string comments, WriteModifiers writeModifiers,
            IList<ECOperation> preCommitSequence, IList<ECOperation> postCommitSequence, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters);
        public abstract void ExecuteOperations(RepositoryConnection connection, PageableContainer<IECInstance> container, string comments, IList<ECOperation> operationSequence,
            LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters);
        public abstract void ExecuteOperations(RepositoryConnection connection, ECQuery query, string comments, IList<ECOperation> operationSequence,
            LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters);
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        /// <summary>What the provider supports; by default nothing.</summary>
        public virtual void GetProviderPolicy(PersistenceServicePolicy policy, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }
        /// <summary>What the provider supports; by default nothing.</summary>
        public virtual void GetRepositoryPolicy(PersistenceServicePolicy policy, RepositoryIdentifier repositoryIdentifier, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }
        /// <summary>What the provider supports; by default nothing.</summary>
        public virtual void GetRepositoryConnectionPolicy(PersistenceServicePolicy policy, RepositoryConnection repositoryConnection, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }
        /// <summary>What the provider supports; by default nothing.</summary>
        public virtual void GetClassPolicy(PersistenceServicePolicy policy, RepositoryConnection repositoryConnection, IECClass ecClass, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }
        /// <summary>What the provider supports; by default nothing.</summary>
        public virtual void GetInstancePolicy(PersistenceServicePolicy policy, RepositoryConnection repositoryConnection, ECTypedKey typedKey, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }
        /// <summary>What the provider supports; by default nothing.</summary>
        public virtual void GetInstancePolicy(PersistenceServicePolicy policy, RepositoryConnection repositoryConnection, IECInstance instance, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }
    }

    /// <summary>The plug-ins the framework knows: their providers, created from the types a plug-in names, by plug-in id.</summary>
    public static class ECPluginRegistry
    {
        private static readonly Dictionary<string, RepositoryConnectionProvider> s_connectionProviders = new Dictionary<string, RepositoryConnectionProvider>();
        private static readonly Dictionary<string, PersistenceProvider> s_persistenceProviders = new Dictionary<string, PersistenceProvider>();

        /// <summary>Creates the plug-in's providers (assembly-qualified type names) and returns its id.</summary>
        public static string Register(string connectionProviderType, string persistenceProviderType)
        {
            RepositoryConnectionProvider connectionProvider = (RepositoryConnectionProvider)Activator.CreateInstance(Type.GetType(connectionProviderType, true));
            PersistenceProvider persistenceProvider = (PersistenceProvider)Activator.CreateInstance(Type.GetType(persistenceProviderType, true));
            string id = connectionProvider.GetECPluginIdentifier(null).ECPluginID;
            if (persistenceProvider.GetECPluginIdentifier(null).ECPluginID != id)
                throw new ArgumentException("The providers belong to different plug-ins.");
            lock (s_connectionProviders)
            {
                s_connectionProviders[id] = connectionProvider;
                s_persistenceProviders[id] = persistenceProvider;
            }
            if (!PersistenceServiceFactory.GetService().IsProviderRegistered(id))
                PersistenceServiceFactory.GetService().AddProvider(persistenceProvider);
            return id;
        }

        /// <summary>The ids of the registered plug-ins.</summary>
        public static ICollection<string> RegisteredIDs
        {
            get { lock (s_connectionProviders) return new List<string>(s_connectionProviders.Keys); }
        }

        public static RepositoryConnectionProvider GetConnectionProvider(string ecPluginId)
        {
            lock (s_connectionProviders)
            {
                RepositoryConnectionProvider provider;
                if (ecPluginId == null || !s_connectionProviders.TryGetValue(ecPluginId, out provider))
                    throw new ArgumentException("No plug-in " + ecPluginId + " is registered.");
                return provider;
            }
        }

        public static PersistenceProvider GetPersistenceProvider(string ecPluginId)
        {
            lock (s_connectionProviders)
            {
                PersistenceProvider provider;
                return ecPluginId != null && s_persistenceProviders.TryGetValue(ecPluginId, out provider) ? provider : null;
            }
        }
    }
}
