using System;
using System.Collections.Generic;
using System.Data.Common;
using Bentley.EC.DBStructure;
using Bentley.EC.SchemaMapping.SQLBuilder;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>
    /// Runs the statements of the SQL builder ("?" parameters) against one database, through the provider
    /// the connection string names (DbProviderManager, as the connection dialog wrote it). A reader holds
    /// its connection until it is closed (FreeConnection); a statement run meanwhile takes another connection.
    /// </summary>
    [CLSCompliant(false)]
    public class SQLAdapter : IDisposable
    {
        private readonly DbProviderFactory m_factory;
        private readonly string m_connectionString;
        private readonly Stack<DbConnection> m_freeConnections = new Stack<DbConnection>();
        private readonly Dictionary<DataReader, DbConnection> m_busyConnections = new Dictionary<DataReader, DbConnection>();
        private readonly DBOptions m_options = new DBOptions();
        private bool m_disposed;

        public SQLAdapter(string connectionString)
        {
            DbProviderManager providers = DbProviderManager.Instance;
            m_factory = providers.GetProviderFactory(providers.DetermineProviderName(connectionString));
            m_connectionString = providers.RemoveHint(connectionString);
            // Opened here, so a wrong connection string fails when the adapter is made.
            m_freeConnections.Push(OpenConnection());
        }

        /// <summary>The options the SQL builder builds this database's statements with.</summary>
        public DBOptions DatabaseOptions
        {
            get { return m_options; }
        }

        private DbConnection OpenConnection()
        {
            DbConnection connection = m_factory.CreateConnection();
            connection.ConnectionString = m_connectionString;
            connection.Open();
            return connection;
        }

        private DbConnection TakeConnection()
        {
            lock (m_freeConnections)
            {
                if (m_disposed)
                    throw new SQLPersistenceProviderException(LocalizedStrings.SQLAdapterHasBeenDisposed);
                if (m_freeConnections.Count > 0)
                    return m_freeConnections.Pop();
            }
            return OpenConnection();
        }

        private void ReleaseConnection(DbConnection connection)
        {
            lock (m_freeConnections)
                m_freeConnections.Push(connection);
        }

        private DbCommand CreateCommand(DbConnection connection, string statement, object[] parameters)
        {
            DbCommand command = connection.CreateCommand();
            command.CommandText = new CommandParametersReplacer().ReplaceParameters(statement, "@p");
            for (int i = 0; parameters != null && i < parameters.Length; i++)
            {
                DbParameter parameter = command.CreateParameter();
                parameter.ParameterName = "@p" + (i + 1);
                parameter.Value = parameters[i] ?? DBNull.Value;
                command.Parameters.Add(parameter);
            }
            return command;
        }

        /// <summary>Runs a query; the reader keeps its connection until it is closed.</summary>
        public DataReader ExecuteStatement(string statement, params object[] parameters)
        {
            DbConnection connection = TakeConnection();
            try
            {
                DataReader reader = new DataReader(this, CreateCommand(connection, statement, parameters).ExecuteReader());
                lock (m_freeConnections)
                    m_busyConnections.Add(reader, connection);
                return reader;
            }
            catch
            {
                ReleaseConnection(connection);
                throw;
            }
        }

        /// <summary>Runs an INSERT, UPDATE or DELETE; returns the number of rows it changed.</summary>
        public int ExecuteCommand(string statement, params object[] parameters)
        {
            DbConnection connection = TakeConnection();
            try
            {
                return CreateCommand(connection, statement, parameters).ExecuteNonQuery();
            }
            finally
            {
                ReleaseConnection(connection);
            }
        }

        /// <summary>Gives the connection of a closed reader back.</summary>
        public void FreeConnection(DataReader reader)
        {
            DbConnection connection;
            lock (m_freeConnections)
            {
                if (!m_busyConnections.TryGetValue(reader, out connection))
                    throw new SQLPersistenceProviderException(LocalizedStrings.InternalErrorReaderAssignedToUnregisteredConnection);
                m_busyConnections.Remove(reader);
            }
            ReleaseConnection(connection);
        }

        public void Dispose()
        {
            lock (m_freeConnections)
            {
                m_disposed = true;
                foreach (DbConnection connection in m_freeConnections)
                    connection.Dispose();
                foreach (DbConnection connection in m_busyConnections.Values)
                    connection.Dispose();
                m_freeConnections.Clear();
                m_busyConnections.Clear();
            }
        }
    }
}
