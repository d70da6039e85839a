using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Lists the ADO.NET providers registered on the machine under their names, creates their
    /// connections and connection string builders, and keeps the chosen provider's name in the
    /// connection string as a hint ("Provider Name=...").
    /// </summary>
    public class DbProviderManager
    {
        private const string HintKey = "Provider Name";

        private static DbProviderManager s_instance;
        private Dictionary<string, DbProviderFactory> m_factories;

        public static DbProviderManager Instance
        {
            get
            {
                if (s_instance == null)
                    s_instance = new DbProviderManager();
                return s_instance;
            }
        }

        /// <summary>
        /// The registered providers whose factory loads, by the name they are registered under.
        /// </summary>
        public Dictionary<string, DbProviderFactory> AvailableProviderFactories
        {
            get
            {
                if (m_factories == null)
                {
                    m_factories = new Dictionary<string, DbProviderFactory>();
                    foreach (DataRow row in DbProviderFactories.GetFactoryClasses().Rows)
                    {
                        string name = row["Name"] as string;
                        if (string.IsNullOrEmpty(name) || m_factories.ContainsKey(name))
                            continue;
                        try
                        {
                            m_factories.Add(name, DbProviderFactories.GetFactory(row));
                        }
                        catch
                        {
                            // registered, but its assembly is not on this machine
                        }
                    }
                }
                return m_factories;
            }
        }

        public DbProviderFactory GetProviderFactory(string providerName)
        {
            DbProviderFactory factory;
            if (providerName == null || !AvailableProviderFactories.TryGetValue(providerName, out factory))
                throw new ArgumentException(string.Format(LocalizedStrings.ProviderFactoryForProvider0IsNotAvailable, providerName), "providerName");
            return factory;
        }

        public DbConnection CreateConnection(string providerName)
        {
            return GetProviderFactory(providerName).CreateConnection();
        }

        public DbConnectionStringBuilder CreateConnectionStringBuilder(string providerName)
        {
            DbConnectionStringBuilder builder = GetProviderFactory(providerName).CreateConnectionStringBuilder();
            if (builder == null || providerName.Contains("SqlServerCe") || providerName.Contains("Compact"))
                builder = new SqlCeConnectionStringBuilder();
            return builder;
        }

        internal IConnectionStringBuilderWrapper WrapConnectionStringBuilder(DbConnectionStringBuilder builder, string providerName)
        {
            if (providerName.Contains("Access"))
                return new AccessWrapper(builder);
            if (providerName.Contains("Oracle"))
                return new OracleWrapper(builder);
            return new CustomConnectionStringBuilderWrapper(builder);
        }

        /// <summary>
        /// The provider named by the hint; without a hint, the one whose keys the string uses
        /// (Provider: OLE DB, Driver or Dsn: ODBC, else SqlClient), else the first one listed.
        /// </summary>
        public string DetermineProviderName(string connectionString)
        {
            DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
            builder.ConnectionString = connectionString;
            object value;
            if (builder.TryGetValue(HintKey, out value))
            {
                if (!AvailableProviderFactories.ContainsKey(value.ToString()))
                    throw new ArgumentException(string.Format(LocalizedStrings.Provider0IsNotAvailable, value));
                return value.ToString();
            }
            string invariant = "System.Data.SqlClient";
            if (builder.ContainsKey("Provider"))
                invariant = "System.Data.OleDb";
            else if (builder.ContainsKey("Driver") || builder.ContainsKey("Dsn"))
                invariant = "System.Data.Odbc";
            foreach (KeyValuePair<string, DbProviderFactory> pair in AvailableProviderFactories)
            {
                if (pair.Value.GetType().Namespace == invariant)
                    return pair.Key;
            }
            foreach (string name in AvailableProviderFactories.Keys)
                return name;
            throw new ArgumentException(string.Format(LocalizedStrings.Provider0IsNotAvailable, invariant));
        }

        public string AppendHint(string connectionString, string providerName)
        {
            DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
            builder.ConnectionString = RemoveHint(connectionString);
            builder[HintKey] = providerName;
            return builder.ConnectionString;
        }

        public string RemoveHint(string connectionString)
        {
            if (string.IsNullOrEmpty(connectionString))
                return connectionString;
            DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
            builder.ConnectionString = connectionString;
            if (!builder.Remove(HintKey))
                return connectionString;
            return builder.ConnectionString;
        }
    }
}
