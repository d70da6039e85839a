// Stand-in for the maker's EC framework (Bentley.ECSystem and its namespaces): policy assertions, the
// insert, update and delete operations, connection info and its format, the connection policy and the
// errors of opening a repository. Sessions, identifiers and connections are in ECSystem/Sessions.cs.
using System;
using System.Collections.Generic;
using Bentley.Collections;
using Bentley.ECSystem.Session;

namespace Bentley.ECSystem
{
    /// <summary>Whether a plug-in supports something (a policy assertion's answer).</summary>
    public partial class PolicyAssertion
    {
        public PolicyAssertion(bool value)
        {
            Value = value;
        }

        public bool Value { get; private set; }
    }

}

namespace Bentley.ECSystem.Operations
{
    public partial class InsertOperation : ECOperation { }
    public partial class UpdateOperation : ECOperation { }
    public partial class DeleteOperation : ECOperation { }
    /// <summary>Updates the instance when it exists, inserts it otherwise.</summary>
    public partial class InsertOrUpdateOperation : ECOperation { }
}

namespace Bentley.ECSystem.Repository
{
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
    public partial class ConnectionInfo
    {
        public ConnectionInfo(int fieldCount)
        {
            Fields = new ConnectionFieldInfo[fieldCount];
        }

        public ConnectionFieldInfo[] Fields { get; set; }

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

    public partial class ConnectionFormatFieldInfo
    {
        public string ID { get; set; }
        public string DisplayName { get; set; }
    }

    /// <summary>The fields a plug-in's connection info has.</summary>
    public partial class ConnectionFormatInfo
    {
        public ConnectionFormatFieldInfo[] Fields { get; set; }
    }

    public partial class RepositoryConnectionServicePolicy
    {
        public static class PolicyAssertionNames
        {
            public const string Openable = "Openable";
            public const string Creatable = "Creatable";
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
}
