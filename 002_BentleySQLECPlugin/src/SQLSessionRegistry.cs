using System;
using System.Collections.Generic;

using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence.Interop;
using Bentley.EC.Persistence;
using Bentley.ECSystem.Diagnostics;
using Bentley.ECSystem.Server;
using Bentley.EC.SQLAdapter;

namespace Bentley.SQLECPlugin
{
    /// <summary>
    /// Represents a collection of <see cref="Bentley.SQLECPlugin.SQLSession">SQL Sessions</see>.
    /// </summary>
    [CLSCompliant(false)]
    public abstract class SQLSessionRegistry : IEnumerable<SQLSession>
    {
        #region Constants

        /// <summary>
        /// Key under which a connection's extended data holds the GUID of its session.
        /// </summary>
        private const string sessionGuidContextKey = "Bentley.SQLECPlugin.SessionGuid"; 

        #endregion

        #region Methods
        /// <summary>
        /// Registers the specified SQL session.
        /// </summary>
        /// <param name="session">The registered session.</param>
        /// <param name="connection">The server-side connection which should be associated with the session.</param>
        /// <exception cref="System.Exception">Throws an <see cref="System.Exception"/> if either this session is already registered or the connection is already associated with another registered session. </exception>
        public void Register(SQLSession session, RepositoryConnection connection)
        {
            if (session == null)
            {
                throw new ArgumentNullException("session");
            }

            // A connection can carry at most one live session. A connection whose session was
            // unregistered may register again.
            if (IsRegistered(connection))
            {
                throw new Exception(LocalizedStrings.ConnectionIsAlreadyOpened);
            }

            // The GUID is written onto the connection before the session is stored in the list; a
            // session that is already listed throws on the Add.
            session.Connection = connection;

            connection.ExtendedDataValueSetter[sessionGuidContextKey] = session.ID;

            _list.Add(session.ID, session);
        }


        /// <summary>
        /// Unregisters the specified session.
        /// </summary>
        /// <param name="session">The unregistered session.</param>
        public void Unregister(SQLSession session)
        {
            // Unregistering leaves the GUID on the connection, and IsClosed relies on that.
            if (session.Connection == null || (!IsRegistered(session.Connection)))
            {
                throw new Exception(LocalizedStrings.SQLSessionIsNotRegistered);
            }

            _list.Remove(session.ID);
        }

        /// <summary>
        /// Gets the session by server-side connection.
        /// </summary>
        /// <param name="connection">The connection that will associated with returned session.</param>
        /// <returns>Registered session or null if no session for provided connection is found.</returns>
        public SQLSession GetSession(RepositoryConnection connection)
        {
            // GetSessionGuid returns Guid.Empty when the connection has never been registered.
            var sessionGuid = GetSessionGuid(connection);

            if (sessionGuid != Guid.Empty && _list.ContainsKey(sessionGuid))
                return _list[sessionGuid];

            return null;
        }

        /// <summary>
        /// Determines whether the specified session is registered.
        /// </summary>
        /// <param name="connection">The registered connection.</param>
        /// <returns>
        /// 	<c>true</c> if the connection is registered; otherwise, <c>false</c>.
        /// </returns>
        public bool IsRegistered(RepositoryConnection connection)
        {
            return !(GetSession(connection) == null);
        }

        /// <summary>
        /// True only for a connection that was registered once and has since been unregistered; a
        /// connection never registered is not closed.
        /// </summary>
        public bool IsClosed(RepositoryConnection connection)
        {
            return  !IsRegistered(connection) && connection.ExtendedData.ContainsKey(sessionGuidContextKey);
        }

        /// <summary>
        /// Returns count of registered sessions.
        /// </summary>
        /// <value>The session count.</value>
        public int SessionCount
        {
            get { return _list.Count; }
        }

        /// <summary>
        /// Returns an enumerator that iterates through the collection.
        /// </summary>
        /// <returns>
        /// A <see cref="T:System.Collections.Generic.IEnumerator`1"/> that can be used to iterate through the collection.
        /// </returns>
        public IEnumerator<SQLSession> GetEnumerator()
        {
            return _list.Values.GetEnumerator();
        }

        /// <summary>
        /// Returns an enumerator that iterates through a collection.
        /// </summary>
        /// <returns>
        /// An <see cref="T:System.Collections.IEnumerator"/> object that can be used to iterate through the collection.
        /// </returns>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }

        /// <summary>
        /// The stored value is cast to Guid, so anything else under this key throws.
        /// </summary>
        private static Guid GetSessionGuid(RepositoryConnection connection)
        {
            if (connection.ExtendedData.ContainsKey(sessionGuidContextKey))
                return (Guid)connection.ExtendedData[sessionGuidContextKey];

            return Guid.Empty;
        }

        #endregion

        #region Indexers

        /// <summary>
        /// Gets the session with the specified connection.
        /// </summary>
        /// <param name="connection">The connection.</param>
        /// <returns></returns>
        public SQLSession this[RepositoryConnection connection]
        {
            get { return GetSession(connection); }
        }

        #endregion

        #region Data

        /// <summary>
        /// Plain Dictionary with no locking; concurrent registration needs outside synchronisation.
        /// </summary>
        private readonly Dictionary<Guid, SQLSession> _list = new Dictionary<Guid,SQLSession>();

        #endregion
    }
}
