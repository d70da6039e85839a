// Stand-in for the maker's EC framework (Bentley.ECSystem and its namespaces): sessions, plug-in
// identifiers, repository identifiers and connections with their connection info, operations, policy
// assertions, data suppliers of pageable containers, the logger manager and the event hooks through
// which a plug-in extends the framework's dialogs.
using System;
using System.Collections.Generic;
using Bentley.Collections;
using Bentley.ECSystem.Session;

namespace Bentley.ECSystem
{
    /// <summary>Parameters a caller hands through to a plug-in; none are defined here.</summary>
    public interface IExtendedParameters
    {
    }

    public class ECPluginIdentifier
    {
        public ECPluginIdentifier(string ecPluginId, string displayName)
        {
            ECPluginID = ecPluginId;
            DisplayName = displayName;
        }

        public string ECPluginID { get; private set; }
        public string DisplayName { get; private set; }
    }

    /// <summary>Whether a plug-in supports something (a policy assertion's answer).</summary>
    public class PolicyAssertion
    {
        public PolicyAssertion(bool value)
        {
            Value = value;
        }

        public bool Value { get; private set; }
    }

    /// <summary>Hands the items of a pageable container over.</summary>
    public interface IPageableContainerDataSupplier<T> : IDisposable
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

        public void Dispose()
        {
        }
    }
}

namespace Bentley.ECSystem.Session
{
    /// <summary>A user's session with the framework; its connections belong to it.</summary>
    public class ECSession
    {
        private readonly Guid m_id = Guid.NewGuid();
        private bool m_closed;

        public Guid ID { get { return m_id; } }
        public bool IsValid { get { return !m_closed; } }

        public void Close()
        {
            m_closed = true;
        }
    }
}

namespace Bentley.ECSystem.Operations
{
    /// <summary>An operation executed on instances.</summary>
    public abstract class ECOperation
    {
    }

    public class InsertOperation : ECOperation { }
    public class UpdateOperation : ECOperation { }
    public class DeleteOperation : ECOperation { }
    /// <summary>Updates the instance when it exists, inserts it otherwise.</summary>
    public class InsertOrUpdateOperation : ECOperation { }
}

namespace Bentley.ECSystem.Repository
{
    /// <summary>A repository as a plug-in names it: plug-in id and location.</summary>
    public class RepositoryIdentifier
    {
        public RepositoryIdentifier(string ecPluginId, string location, string label, string description, object extendedData)
        {
            ECPluginID = ecPluginId;
            Location = location;
            Label = label;
            Description = description;
        }

        public string ECPluginID { get; private set; }
        public string Location { get; private set; }
        public string Label { get; private set; }
        public string Description { get; private set; }

        public override string ToString()
        {
            return ECPluginID + ":" + Location;
        }
    }

    public class ConnectionFieldInfo
    {
        public ConnectionFieldInfo(string id, string value)
        {
            ID = id;
            Value = value;
        }

        public string ID { get; private set; }
        public string Value { get; set; }
    }

    /// <summary>The values a plug-in needs to open a repository, by field id.</summary>
    public class ConnectionInfo
    {
        public ConnectionInfo(int fieldCount)
        {
            Fields = new ConnectionFieldInfo[fieldCount];
        }

        public ConnectionFieldInfo[] Fields { get; private set; }

        /// <summary>The field of that id, or null.</summary>
        public ConnectionFieldInfo GetField(string id)
        {
            return Array.Find(Fields, f => f != null && f.ID == id);
        }

        /// <summary>The value of that field, or null.</summary>
        public string GetFieldValue(string id)
        {
            ConnectionFieldInfo field = GetField(id);
            return field == null ? null : field.Value;
        }
    }

    public class ConnectionFormatFieldInfo
    {
        public string ID { get; set; }
        public string DisplayName { get; set; }
    }

    /// <summary>The fields a plug-in's connection info has.</summary>
    public class ConnectionFormatInfo
    {
        public ConnectionFormatFieldInfo[] Fields { get; set; }
    }

    [Flags]
    public enum ConnectionState
    {
        None = 0,
        Open = 1,
        AuthenticationAccepted = 2,
        Closed = 4
    }

    /// <summary>An open repository of a session.</summary>
    public class RepositoryConnection : IExtendable
    {
        private OptimizedDictionary<object> m_extendedData;

        public RepositoryConnection(ECSession session, RepositoryIdentifier repositoryIdentifier, ConnectionInfo connectionInfo, string userName)
        {
            Session = session;
            RepositoryIdentifier = repositoryIdentifier;
            ConnectionInfo = connectionInfo;
            UserName = userName;
        }

        public ECSession Session { get; private set; }
        public RepositoryIdentifier RepositoryIdentifier { get; private set; }
        public ConnectionInfo ConnectionInfo { get; private set; }
        public string UserName { get; private set; }

        public IAddAndSetNamedValues<object> ExtendedDataValueSetter
        {
            get { return OptimizedDictionary<object>.GetToAddAndSetNamedValues(ref m_extendedData); }
        }

        public IReadAndRemoveNamedValues<object> ExtendedData
        {
            get { return OptimizedDictionary<object>.GetToReadAndRemoveNamedValues(m_extendedData); }
        }
    }

    public class RepositoryConnectionServicePolicy
    {
        public static class PolicyAssertionNames
        {
            public const string Openable = "Openable";
        }

        public PolicyAssertion Openable { get; set; }
    }

    [Serializable]
    public class FailedToOpenException : Exception
    {
        public FailedToOpenException(string message) : base(message) { }

        public FailedToOpenException(RepositoryIdentifier repository, string message, int errorCode) : base(message)
        {
            Repository = repository;
            ErrorCode = errorCode;
        }

        public RepositoryIdentifier Repository { get; private set; }
        public int ErrorCode { get; private set; }
    }

    [Serializable]
    public class InvalidConnectionInfoException : Exception
    {
        public InvalidConnectionInfoException(string ecPluginId, string message) : base(message)
        {
            ECPluginID = ecPluginId;
        }

        public string ECPluginID { get; private set; }
    }

    [Serializable]
    public class LocationNotFoundException : Exception
    {
        public LocationNotFoundException(string ecPluginId, string location, string message) : base(message)
        {
            ECPluginID = ecPluginId;
            Location = location;
        }

        public string ECPluginID { get; private set; }
        public string Location { get; private set; }
    }

    [Serializable]
    public class ClosedRepositoryException : Exception
    {
        public ClosedRepositoryException(ECSession session, RepositoryIdentifier repository)
            : base("The repository " + repository + " is closed.")
        {
        }
    }
}

namespace Bentley.ECSystem.Logging
{
    /// <summary>Hands out the loggers of the logging framework: here, loggers that write to the trace.</summary>
    public static class LoggerManager
    {
        private sealed class TraceLogger : Bentley.Logging.ILogger
        {
            private readonly string m_name;

            public TraceLogger(string name) { m_name = name; }

            public void error(string message) { System.Diagnostics.Trace.WriteLine(m_name + " ERROR " + message); }

            public void debug(string message) { System.Diagnostics.Trace.WriteLine(m_name + " DEBUG " + message); }
        }

        public static Bentley.Logging.ILogger CreateLogger(string name)
        {
            return new TraceLogger(name);
        }
    }
}

namespace Bentley.ECSystem.Extensibility
{
    /// <summary>A plug-in's handler of the framework's event hooks (e.g. the open-repository dialog's).</summary>
    public interface IEventHookHandler
    {
        /// <summary>The applications (hook owners) the handler listens to.</summary>
        string[] ApplicationTypes { get; }
        /// <summary>True when the handler took the event; returnCode tells the result.</summary>
        bool EventCallback(string application, int hookCode, object args, ref int returnCode);
    }

    /// <summary>The registered handlers; the framework raises its hooks through it.</summary>
    public static class EventHookManager
    {
        private static readonly List<IEventHookHandler> s_handlers = new List<IEventHookHandler>();

        public static void Register(IEventHookHandler handler)
        {
            lock (s_handlers)
                s_handlers.Add(handler);
        }

        /// <summary>Asks each handler of the application in turn until one takes the event.</summary>
        public static bool Raise(string application, int hookCode, object args, out int returnCode)
        {
            returnCode = 0;
            IEventHookHandler[] handlers;
            lock (s_handlers)
                handlers = s_handlers.ToArray();
            foreach (IEventHookHandler handler in handlers)
                if (Array.IndexOf(handler.ApplicationTypes, application) >= 0 && handler.EventCallback(application, hookCode, args, ref returnCode))
                    return true;
            return false;
        }
    }
}
