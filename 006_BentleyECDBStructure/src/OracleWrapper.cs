using System;
using System.Data.Common;
using System.ComponentModel;
using System.Collections.Generic;
using System.Data;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Implements a wrapper class to display connection string properties that are similar to the <see cref="System.Data.OracleClient.OracleConnection">OracleConnection</see> object.
    /// </summary>
    [DefaultProperty("DataSource")]
    internal class OracleWrapper : IConnectionStringBuilderWrapper
    {
        private DbConnectionStringBuilder m_connectionStringBuilder;

        /// <summary>
        /// Inizializes a new istance of this class.
        /// </summary>
        /// <param name="connectionStringBuilder">The wrapped builder.</param>
        public OracleWrapper(DbConnectionStringBuilder connectionStringBuilder)
        {
            m_connectionStringBuilder = connectionStringBuilder;
        }

        /// <summary>
        /// Gets/sets the Data Source value for the wrapped connection string.
        /// </summary>
        [Category("Source")]
        [Description("Indicates the name of the Oracle database to connect to.")]
        [DisplayName("Data Source")]
        [TypeConverter(typeof(OracleDataSourceConverter))]
        public string DataSource
        {
            get { return m_connectionStringBuilder["Data Source"].ToString(); }
            set { m_connectionStringBuilder["Data Source"] = value; }
        }

        /// <summary>
        /// Gets/sets the User ID value for the wrapped connection string.
        /// </summary>
        [Category("Security")]
        [DisplayName("User ID")]
        [Description("Indicates the name of the Oracle user.")]
        public string UserID
        {
            get { return m_connectionStringBuilder["User ID"].ToString(); }
            set { m_connectionStringBuilder["User ID"] = value; }
        }

        /// <summary>
        /// Gets/sets the Password value for the wrapped connection string.
        /// </summary>
        [DisplayName("Password")]
        [PasswordPropertyText(true)]
        [Category("Security")]
        [Description("Indicates the password.")]
        public string Password
        {
            get { return m_connectionStringBuilder["Password"].ToString(); }
            set { m_connectionStringBuilder["Password"] = value; }
        }

        /// <summary>
        /// Gets/sets the Persist Security Info value for the wrapped connection string.
        /// </summary>
        [DefaultValue(false)]
        [DisplayName("Persist Security Info")]
        [Category("Security")]
        [Description("When false, security-sensitive information, such as the password, is not returned as part of the connection if connection is open or has ever been in an open state.")]
        public bool PersistSecurityInfo
        {
            // Convert.ToBoolean gives false for null, parses strings such as "True", and throws
            // FormatException for other strings.
            get { return Convert.ToBoolean(m_connectionStringBuilder["Persist Security Info"]); }
            set { m_connectionStringBuilder["Persist Security Info"] = value; }
        }

        /// <summary>
        /// Gets the DbConnectionStringBuilder which this instance wrapped.
        /// </summary>
        [Browsable(false)]
        public DbConnectionStringBuilder WrappedBuilder
        {
            get { return m_connectionStringBuilder; }
        }

        /// <summary>
        /// Implements a string based type converter to display a list of available Oracle databases installed on the local computer.
        /// </summary>
        private class OracleDataSourceConverter : StringConverter
        {
            private DbProviderFactory m_oracleFactory;

            public OracleDataSourceConverter()
            {
                try
                {
                    // Any failure to find the provider is swallowed and leaves the factory null,
                    // which GetStandardValuesSupported reports as no list.
                    m_oracleFactory = DbProviderManager.Instance.GetProviderFactory("Oracle .Net Provider");
                }
                catch { }
            }

            public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
            {
                try
                {
                    // The try block also covers a null factory and a failing enumerator; in every
                    // failure case the method returns null and no list is shown.
                    DbDataSourceEnumerator dataSourceEnumerator = m_oracleFactory.CreateDataSourceEnumerator();
                    DataTable dataSourceTable = dataSourceEnumerator.GetDataSources();
                    List<string> dataSources = new List<string>(dataSourceTable.Rows.Count);
                    foreach (DataRow row in dataSourceTable.Rows)
                        dataSources.Add(row["InstanceName"].ToString());

                    // The names are sorted case-insensitively in the current culture, for display
                    // only.
                    dataSources.Sort(StringComparer.CurrentCultureIgnoreCase);

                    return new StandardValuesCollection(dataSources);
                }
                catch
                {
                    return null;
                }
            }

            public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
            {
                // Not exclusive, so the user can type a data source that is not in the list.
                return false;
            }

            public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
            {
                // The list is offered only when the provider was found and can enumerate its data
                // sources.
                return (m_oracleFactory != null && m_oracleFactory.CanCreateDataSourceEnumerator);
            }
        }
    }
}
