// Stand-in for the maker's EC system framework (Bentley.ECSystem.*): sessions, repository identifiers
// and connections, connection providers and the service that lists them, typed keys, pageable
// containers, provider filters, the extension directory and the application settings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.ECSystem.Session
{
    /// <summary>A user's session: the cultures its plug-ins answer in.</summary>
    public class ECSession
    {
        private readonly Guid m_id = Guid.NewGuid();
        private bool m_closed;

        public ECSession()
        {
            Culture = CultureInfo.CurrentCulture;
            UICulture = CultureInfo.CurrentUICulture;
        }

        public CultureInfo Culture { get; set; }
        public CultureInfo UICulture { get; set; }
        public Guid ID { get { return m_id; } }
        /// <summary>True until the session is closed.</summary>
        public bool IsValid { get { return !m_closed; } }

        public void Close()
        {
            m_closed = true;
        }
    }
}

namespace Bentley.ECSystem
{
    public partial class ECPluginIdentifier
    {
        public ECPluginIdentifier(string ecPluginId, string displayLabel)
        {
            ECPluginID = ecPluginId;
            DisplayLabel = displayLabel;
        }

        public string ECPluginID { get; private set; }
        public string DisplayLabel { get; private set; }
    }

    /// <summary>Names an object of a type system: the type system, its class and its instance id.</summary>
    public class ECTypedKey : Bentley.ECObjects.Instance.ECKey
    {
        public ECTypedKey(string typeSystem, string className, string instanceId)
            : base(typeSystem, className, instanceId)
        {
            TypeSystem = typeSystem;
        }

        public string TypeSystem { get; private set; }
    }

    /// <summary>Hands the items of a container out in order.</summary>
    public interface IPageableContainerDataSupplier<T>
    {
        IEnumerable<T> Items { get; }
    }

    public class ForwardCursorDataSupplier<T> : IPageableContainerDataSupplier<T>
    {
        private readonly IEnumerable<T> m_items;

        public ForwardCursorDataSupplier(IEnumerable<T> items)
        {
            m_items = items;
        }

        public IEnumerable<T> Items { get { return m_items; } }
    }

    /// <summary>The results of a call, read page by page or all at once.</summary>
    public partial class PageableContainer<T> : IEnumerable<T>, IDisposable
    {
        private readonly List<T> m_items;

        public PageableContainer(object owner, int count, int pageSize, IPageableContainerDataSupplier<T> supplier)
        {
            m_items = supplier == null ? new List<T>() : new List<T>(supplier.Items);
        }

        public int Count { get { return m_items.Count; } }
        public IEnumerable<T> ElementsInAllPages { get { return m_items; } }
        public T this[int index] { get { return m_items[index]; } }

        public IEnumerator<T> GetEnumerator() { return m_items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
        public void Dispose() { }
    }

    /// <summary>Limits a call to the providers of the plug-ins named (or to all others when not inclusive).</summary>
    public class ProviderFilter
    {
        public ProviderFilter(bool inclusive, string[] ecPluginIds)
        {
            Inclusive = inclusive;
            ECPluginIDs = ecPluginIds ?? new string[0];
        }

        public bool Inclusive { get; private set; }
        public string[] ECPluginIDs { get; private set; }

        public bool Accepts(string ecPluginId)
        {
            return Array.IndexOf(ECPluginIDs, ecPluginId) >= 0 == Inclusive;
        }

        /// <summary>The filter set in the parameters under its own key or under its type name, or null.</summary>
        public static ProviderFilter From(IExtendedParameters parameters)
        {
            ProviderFilter filter;
            if (parameters == null)
                return null;
            if (NamedValueAccessor<ProviderFilter, ProviderFilter>.TryGetFrom(parameters, out filter))
                return filter;
            object value;
            parameters.TryGetValue("Bentley.ECSystem.ProviderFilter", out value);
            return value as ProviderFilter;
        }
    }
}

namespace Bentley.ECSystem.Repository
{
    [Flags]
    public enum ConnectionState
    {
        None = 0,
        Open = 1,
        AuthenticationAccepted = 2,
        Closed = 4
    }

    public class RepositoryIdentifier
    {
        public RepositoryIdentifier(string ecPluginId, string location, string label, string description, string imageId)
        {
            ECPluginID = ecPluginId;
            Location = location;
            Label = label;
            Description = description;
            ImageID = imageId;
        }

        public string ECPluginID { get; private set; }
        public string Location { get; private set; }
        public string Label { get; private set; }
        public string Description { get; private set; }
        public string ImageID { get; private set; }

        public override bool Equals(object obj)
        {
            RepositoryIdentifier other = obj as RepositoryIdentifier;
            return other != null && other.ECPluginID == ECPluginID
                && string.Equals(other.Location, Location, StringComparison.OrdinalIgnoreCase);
        }

        public override int GetHashCode()
        {
            return (ECPluginID ?? "").GetHashCode() ^ (Location ?? "").ToUpperInvariant().GetHashCode();
        }
    }

    public class RepositoryConnection : IExtendable
    {
        public RepositoryConnection(ECSession session, RepositoryIdentifier repositoryIdentifier, ConnectionInfo connectionInfo, string connectionId)
        {
            Session = session;
            RepositoryIdentifier = repositoryIdentifier;
            ConnectionInfo = connectionInfo;
        }

        private readonly OptimizedDictionary<object> m_extendedData = new OptimizedDictionary<object>();

        public ECSession Session { get; private set; }
        public RepositoryIdentifier RepositoryIdentifier { get; private set; }
        public ConnectionInfo ConnectionInfo { get; private set; }
        public OptimizedDictionary<object> ExtendedData { get { return m_extendedData; } }
        IReadAndRemoveNamedValues<object> IExtendable.ExtendedData { get { return m_extendedData; } }
        public IAddAndSetNamedValues<object> ExtendedDataValueSetter { get { return m_extendedData; } }
    }

    public class RepositoryConnectionAccessor : NamedValueAccessor<RepositoryConnectionAccessor, RepositoryConnection>
    {
    }

    /// <summary>Opens and closes a plug-in's repositories.</summary>
    public abstract class RepositoryConnectionProvider
    {
        public abstract ConnectionFormatInfo GetConnectionFormat(ECSession session, bool includeValues, IExtendedParameters extendedParameters);
        public abstract RepositoryConnection Open(ECSession session, string location, ConnectionInfo connectionInfo, IExtendedParameters extendedParameters);
        public abstract void Close(RepositoryConnection connection, IExtendedParameters extendedParameters);
        public abstract RepositoryIdentifier GetIdentifier(ECSession session, string location, IExtendedParameters extendedParameters);
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);
        public abstract ConnectionState GetState(RepositoryConnection connection, IExtendedParameters extendedParameters);
        public abstract ICollection<RepositoryIdentifier> GetKnownRepositories(ECSession session, IExtendedParameters extendedParameters);
        public abstract ICollection<RepositoryConnection> GetOpenConnections(ECSession session, RepositoryIdentifier repository, IExtendedParameters extendedParameters);
        public abstract ICollection<RepositoryConnection> GetOpenConnections(ECSession session, IExtendedParameters extendedParameters);

        /// <summary>What the provider supports whatever the repository; by default nothing.</summary>
        public virtual void GetProviderPolicy(RepositoryConnectionServicePolicy policy, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        /// <summary>By default what the provider supports.</summary>
        public virtual void GetRepositoryPolicy(RepositoryConnectionServicePolicy policy, RepositoryIdentifier repositoryIdentifier, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
            GetProviderPolicy(policy, policyAssertions, extendedParameters);
        }

        /// <summary>By default what the repository supports.</summary>
        public virtual void GetRepositoryConnectionPolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
            GetRepositoryPolicy(policy, repositoryConnection.RepositoryIdentifier, policyAssertions, extendedParameters);
        }
        /// <summary>By default what the repository supports.</summary>
        public virtual void GetClassPolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection, IECClass ecClass, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
            GetRepositoryPolicy(policy, repositoryConnection.RepositoryIdentifier, policyAssertions, extendedParameters);
        }
        /// <summary>By default what the repository supports.</summary>
        public virtual void GetInstancePolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection, ECTypedKey typedKey, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
            GetRepositoryPolicy(policy, repositoryConnection.RepositoryIdentifier, policyAssertions, extendedParameters);
        }
        /// <summary>By default what the repository supports.</summary>
        public virtual void GetInstancePolicy(RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection, IECInstance instance, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
            GetRepositoryPolicy(policy, repositoryConnection.RepositoryIdentifier, policyAssertions, extendedParameters);
        }
    }

    /// <summary>The connection providers a caller works with.</summary>
    public partial class RepositoryConnectionService
    {
        private readonly List<RepositoryConnectionProvider> m_providers;

        internal RepositoryConnectionService(IEnumerable<RepositoryConnectionProvider> providers)
        {
            m_providers = new List<RepositoryConnectionProvider>(providers);
        }

        public IList<RepositoryConnectionProvider> Providers { get { return m_providers; } }

        /// <summary>The connections open in the session through these providers.</summary>
        public IList<RepositoryConnection> GetOpenConnections(ECSession session, IExtendedParameters extendedParameters)
        {
            List<RepositoryConnection> connections = new List<RepositoryConnection>();
            foreach (RepositoryConnectionProvider provider in m_providers)
            {
                ICollection<RepositoryConnection> open = provider.GetOpenConnections(session, extendedParameters);
                if (open != null)
                    connections.AddRange(open);
            }
            return connections;
        }
    }

    public static partial class RepositoryConnectionServiceFactory
    {
        public static RepositoryConnectionService GetPrivateService(IEnumerable<RepositoryConnectionProvider> providers)
        {
            return new RepositoryConnectionService(providers);
        }
    }

    public class LocationNotFoundException : Exception
    {
        public LocationNotFoundException(string ecPluginId, string location)
            : base(string.Format(CultureInfo.CurrentCulture, "{0}: location not found: {1}", ecPluginId, location))
        {
        }

        public LocationNotFoundException(string ecPluginId, string location, string message) : base(message)
        {
        }
    }

    public class ClosedRepositoryException : Exception
    {
        public ClosedRepositoryException(ECSession session, RepositoryIdentifier repository)
            : base("The repository is closed: " + (repository == null ? "" : repository.Location))
        {
        }
    }
}

namespace Bentley.ECSystem.Configuration
{
    public static class ConfigurationRoot
    {
        /// <summary>The application setting of that name (appSettings), or null.</summary>
        public static string GetAppSetting(string name)
        {
            return ConfigurationManager.AppSettings[name];
        }
    }
}

namespace Bentley.ECSystem.Extensibility
{
    /// <summary>The implementations registered for an interface, one shared instance each.</summary>
    public static class ExtensionDirectory
    {
        private static readonly Dictionary<Type, List<Type>> s_implementations = new Dictionary<Type, List<Type>>();
        private static readonly Dictionary<Type, object> s_shared = new Dictionary<Type, object>();

        public static void AddInterfaceImplementation(Type interfaceType, Type implementation)
        {
            List<Type> list;
            if (!s_implementations.TryGetValue(interfaceType, out list))
                s_implementations.Add(interfaceType, list = new List<Type>());
            if (!list.Contains(implementation))
                list.Add(implementation);
        }

        /// <summary>An array of the interface's type holding the shared instance of each implementation.</summary>
        public static Array GetSharedImplementationsOf(Type interfaceType)
        {
            List<Type> list;
            if (!s_implementations.TryGetValue(interfaceType, out list))
                list = new List<Type>();
            Array result = Array.CreateInstance(interfaceType, list.Count);
            for (int i = 0; i < list.Count; i++)
            {
                object shared;
                if (!s_shared.TryGetValue(list[i], out shared))
                    s_shared.Add(list[i], shared = Activator.CreateInstance(list[i]));
                result.SetValue(shared, i);
            }
            return result;
        }
    }
}

namespace Bentley.ECSystem.Operations
{
    /// <summary>An operation run before or after a commit.</summary>
    public abstract class ECOperation
    {
    }
}

namespace Bentley.ECSystem.Logging
{
    /// <summary>Hands out loggers that write to the trace listeners.</summary>
    public static class LoggerManager
    {
        private sealed class TraceLogger : Bentley.Logging.ILogger
        {
            private readonly string m_name;
            public TraceLogger(string name) { m_name = name; }
            public void error(string message) { System.Diagnostics.Trace.TraceError(m_name + ": " + message); }
            public void debug(string message) { System.Diagnostics.Trace.WriteLine(m_name + ": " + message); }
        }

        public static Bentley.Logging.ILogger CreateLogger(string name)
        {
            return new TraceLogger(name);
        }
    }
}

namespace Bentley.Logging
{
    public static class LoggerFormatExtensions
    {
        public static void error(this ILogger logger, string format, params object[] args)
        {
            logger.error(string.Format(CultureInfo.CurrentCulture, format, args));
        }
    }
}
