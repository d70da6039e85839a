using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Bentley.Collections;
using Bentley.ECSystem.Session;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.EC.Plugin;
using Bentley.Exceptions;

namespace Bentley.EC.ReportingServices
{
    /// <summary>
    /// Connection provider for report files; tracks known and open repositories per session
    /// </summary>
    public class ECReportConnectionProvider : RepositoryConnectionProvider
    {
        /// <summary>
        /// Plug-in id stamped on every repository identifier; SupportsConnection compares against
        /// it, so the content and image providers must use the same string.
        /// </summary>
        private const string ECREPORT_PLUGINID = "Bentley.EC.ReportingServices";
        #region ConnectionProvider Implementation

        /// <summary>
        /// Returns connection plug-in identifier
        /// </summary>
        /// <param name="session"></param>
        /// <returns>See base class</returns>
        public override ECPluginIdentifier GetECPluginIdentifier(ECSession session)
        {

            if (session == null)
            {
                // LocalizedStrings.Culture is static, so every call resets it for the whole
                // process before reading the display name.
                LocalizedStrings.Culture = System.Threading.Thread.CurrentThread.CurrentUICulture;
            }
            else
            {
                LocalizedStrings.Culture = session.UICulture;
            }

            return new ECPluginIdentifier(ECREPORT_PLUGINID, LocalizedStrings.PluginDisplayName);

        }

        /// <summary>
        /// Closes a connection to the specified data source
        /// </summary>
        /// <param name="connection">See base class</param>
        /// <param name="extendedParameters">See base class</param>
        public override void Close(RepositoryConnection connection, IExtendedParameters extendedParameters)
        {
            if (null == connection)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("connection"));
            }

            // remove from open list
            SessionRepositories sessionRepos = null;
            // No session state means nothing was opened, so closing is a no-op.
            NamedValueAccessor<SessionRepositories, SessionRepositories>.TryGetFrom(connection.Session, out sessionRepos);
            if (sessionRepos != null)
            {
                // Removal uses the connection's own equality; a different connection object for
                // the same file may stay in the list.
                sessionRepos.OpenRepositories.Remove(connection);
            }
        }

        /// <summary>
        /// Gets connection format
        /// </summary>
        /// <param name="session">See base class</param>
        /// <param name="includeValues">See base class</param>
        /// <param name="extendedParameters">See base class</param>
        /// <returns>See base class</returns>
        public override ConnectionFormatInfo GetConnectionFormat(ECSession session, bool includeValues, IExtendedParameters extendedParameters)
        {
            ConnectionFormatInfo connectionFormatInfo = new ConnectionFormatInfo();

            return connectionFormatInfo;

        }



        /// <summary>
        /// Gets identifier for a location
        /// </summary>
        /// <param name="session">See base class</param>
        /// <param name="location">See base class</param>
        /// <param name="extendedParameters">See base class</param>
        /// <returns>See base class</returns>
        public override RepositoryIdentifier GetIdentifier(ECSession session, string location, IExtendedParameters extendedParameters)
        {
            // Never null here: GetKnownRepositories returns an empty list when the session has no
            // state, but throws on a null session.
            ICollection<RepositoryIdentifier> repositories = GetKnownRepositories(session, extendedParameters);

            if (repositories == null)
            {
                return null;
            }

            foreach (RepositoryIdentifier repository in repositories)
            {
                // Location match is case-insensitive here, unlike addToKnownRepositories and
                // GetState, which compare exactly.
                if (repository.Location.ToUpperInvariant() == location.ToUpperInvariant())
                {
                    return repository;
                }
            }
            // not yet known, so add it
            return addToKnownRepositories(session, location);
        }

        /// <summary>
        /// Gets a list of known repositories
        /// </summary>
        /// <param name="session">See base class</param>
        /// <param name="extendedParameters">See base class</param>
        /// <returns>See base class</returns>
        public override ICollection<RepositoryIdentifier> GetKnownRepositories(ECSession session, IExtendedParameters extendedParameters)
        {
            if (null == session)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("session"));
            }

            // Returns a copy so callers cannot alter the session's known list.
            ICollection<RepositoryIdentifier> returnList = new List<RepositoryIdentifier>();

            SessionRepositories sessionRepos = null;
            NamedValueAccessor<SessionRepositories, SessionRepositories>.TryGetFrom(session, out sessionRepos);
            if (sessionRepos != null)
            {
                foreach (RepositoryIdentifier id in sessionRepos.KnownRepositories)
                {
                    returnList.Add(id);
                }
            }
            return returnList;
        }

        /// <summary>
        /// Gets a list of open connections
        /// </summary>
        /// <param name="session">See base class</param>
        /// <param name="extendedParameters">See base class</param>
        /// <returns>See base class</returns>
        public override ICollection<RepositoryConnection> GetOpenConnections(ECSession session, IExtendedParameters extendedParameters)
        {
            if (null == session)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("session"));
            }

            SessionRepositories sessionRepos = null;
            NamedValueAccessor<SessionRepositories, SessionRepositories>.TryGetFrom(session, out sessionRepos);
            if (sessionRepos == null)
            {
                // Null, not an empty collection, when nothing has been opened in this session.
                return null;
            }

            // Returns the live list; callers that modify it change the session state.
            return sessionRepos.OpenRepositories;
        }

        /// <summary>
        /// Gets a list of open connections for the specified repository
        /// </summary>
        /// <param name="session">See base class</param>
        /// <param name="repository">See base class</param>
        /// <param name="extendedParameters">See base class</param>
        /// <returns>See base class</returns>
        public override ICollection<RepositoryConnection> GetOpenConnections(ECSession session, RepositoryIdentifier repository, IExtendedParameters extendedParameters)
        {

            if (null == session)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("session"));
            }

            SessionRepositories sessionRepos = null;
            NamedValueAccessor<SessionRepositories, SessionRepositories>.TryGetFrom(session, out sessionRepos);
            if (sessionRepos == null)
            {
                return null;
            }

            List<RepositoryConnection> ret = new List<RepositoryConnection>();

            foreach (RepositoryConnection r in sessionRepos.OpenRepositories)
            {
                // Matching uses RepositoryIdentifier.Equals, whereas GetState compares only
                // locations.
                if (r.RepositoryIdentifier.Equals(repository))
                {
                    ret.Add(r);
                }
            }

            // An empty result is reported as null, matching the no-session case.
            if (ret.Count == 0)
            {
                return null;
            }

            return ret;
        }

        /// <summary>
        /// Gets connection's state
        /// </summary>
        /// <param name="connection">See base class</param>
        /// <param name="extendedParameters">See base class</param>
        /// <returns>See base class</returns>
        public override ConnectionState GetState(RepositoryConnection connection, IExtendedParameters extendedParameters)
        {

            if (null == connection)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("connection"));
            }
            // is the repository in the open list?
            SessionRepositories sessionRepos = null;
            NamedValueAccessor<SessionRepositories, SessionRepositories>.TryGetFrom(connection.Session, out sessionRepos);
            if (sessionRepos != null)
            {
                foreach (RepositoryConnection repository in sessionRepos.OpenRepositories)
                {
                    // Open means any open connection shares this exact location string, regardless
                    // of connection identity.
                    if (repository.RepositoryIdentifier.Location == connection.RepositoryIdentifier.Location)
                    {
                        return ConnectionState.Open;
                    }
                }
            }

            return ConnectionState.Closed;
        }



        /// <summary>
        /// Opens a connection using currently available information
        /// </summary>
        /// <param name="session">See base class</param>
        /// <param name="location">See base class</param>
        /// <param name="connectionInfo">See base class</param>
        /// <param name="extendedParameters">See base class</param>
        /// <returns>See base class</returns>
        public override RepositoryConnection Open(ECSession session, string location, ConnectionInfo connectionInfo, IExtendedParameters extendedParameters)
        {
            if (null == session)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("session"));
            }

            if (null == location)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("location"));
            }


            // Only existing files can be opened; a missing file raises LocationNotFoundException
            // with this plug-in's id.
            if (!System.IO.File.Exists(location))
            {
                throw ThrowingPolicy.Apply(new LocationNotFoundException(ECREPORT_PLUGINID, location));
            }

            // create a connection
            RepositoryIdentifier repository = new RepositoryIdentifier(ECREPORT_PLUGINID, location, GetRepositoryLabel(location), null, GetRepositoryImage());
            // The connection is built before the state check because GetState needs a connection
            // to read its location.
            RepositoryConnection connection = new RepositoryConnection(session, repository, connectionInfo, "");

            // is the repository already open?
            if (ConnectionState.Open == GetState(connection, null))
            {
                // Returns a new connection object for an already open file; it is not added to the
                // open list.
                return connection;
            }

           // Must run before the lookup below: it creates the session state when absent, so
           // TryGetFrom then cannot yield null.
           repository = addToKnownRepositories(session, location);

            // add to open list
            SessionRepositories sessionRepos = null;
            NamedValueAccessor<SessionRepositories, SessionRepositories>.TryGetFrom(session, out sessionRepos);
            // The connection keeps its own identifier, not the one returned from the known list.
            sessionRepos.OpenRepositories.Add(connection);

            return connection;

        }
        #endregion

        #region Private Functions
        /// <summary>
        /// Returns the repository label (name)
        /// </summary>
        /// <param name="path"></param>
        /// <returns>repository label (name)</returns>
        internal static string GetRepositoryLabel(string path)
        {

            // Label is the file name with extension, e.g. "C:\r\a.rpt" gives "a.rpt".
            return Path.GetFileName(path);
        }

        internal static string GetRepositoryImage()
        {
            return "";
        }

        /// <summary>
        /// Adds a known repository
        /// </summary>
        /// <param name="session">The session.</param>
        /// <param name="location">The location.</param>
        /// <returns></returns>
        private static RepositoryIdentifier addToKnownRepositories(ECSession session, string location)
        {
            SessionRepositories sessionRepos = null;
            NamedValueAccessor<SessionRepositories, SessionRepositories>.TryGetFrom(session, out sessionRepos);

            if (sessionRepos == null)
            {
                sessionRepos = new SessionRepositories();
                NamedValueAccessor<SessionRepositories, SessionRepositories>.SetIn(session, sessionRepos);
            }

            RepositoryIdentifier identifier = null;

            foreach (RepositoryIdentifier id in sessionRepos.KnownRepositories)
            {
                // Exact, case-sensitive comparison, so paths differing only in case become
                // separate known entries.
                if (id.Location == location)
                {
                    identifier = id;
                    break;
                }
            }

            if (null == identifier)
            {
                identifier = new RepositoryIdentifier(ECREPORT_PLUGINID, location, GetRepositoryLabel(location), null, GetRepositoryImage());
                sessionRepos.KnownRepositories.Add(identifier);
            }

            return identifier;
        }

        /// <summary>
        /// Does this plugin support a particular repository connection?
        /// </summary>
        /// <param name="connection">See base class</param>
        /// <returns>See base class</returns>
        public static bool SupportsConnection(RepositoryConnection connection)
        {
            // Throws if connection is null; callers check for null first where null is allowed.
            return connection.RepositoryIdentifier.ECPluginID == ECREPORT_PLUGINID;
        }
        #endregion
    }

    #region SessionRepositories
    /// <summary>
    /// Local cache of known and open repositories
    /// </summary>
    class SessionRepositories : NamedValueAccessor<SessionRepositories, SessionRepositories>
    {
        #region members
        /// <summary>
        /// Both lists are stored per session through NamedValueAccessor, so sessions never share
        /// state.
        /// </summary>
        private List<RepositoryIdentifier> m_knownRepositories = new List<RepositoryIdentifier>();
        private List<RepositoryConnection> m_openRepositories = new List<RepositoryConnection>();
        #endregion

        #region public properties
        public List<RepositoryIdentifier> KnownRepositories
        {
            get { return m_knownRepositories; }
        }

        public List<RepositoryConnection> OpenRepositories
        {
            get { return m_openRepositories; }
        }
        #endregion
    }
    #endregion
}
