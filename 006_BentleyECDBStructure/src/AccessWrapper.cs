using System;
using System.Data.Common;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Implements a wrapper class to display connection string properties that are similar to the <see cref="System.Data.OleDb.OleDbConnection">OleDbConnection</see> object.
    /// </summary>
    [DefaultProperty("DataSource")]
    internal class AccessWrapper : IConnectionStringBuilderWrapper
    {
        /// <summary>
        /// Every property reads and writes this builder directly, so the wrapper keeps no copy and
        /// edits show up at once through WrappedBuilder.
        /// </summary>
        private DbConnectionStringBuilder m_connectionStringBuilder;

        /// <summary>
        /// Inizializes a new istance of this class.
        /// </summary>
        /// <param name="connectionStringBuilder">The wrapped builder.</param>
        public AccessWrapper(DbConnectionStringBuilder connectionStringBuilder)
        {
            m_connectionStringBuilder = connectionStringBuilder;
        }

        /// <summary>
        /// Gets/sets the Data Source value for the wrapped connection string.
        /// </summary>
        [Description("Indicates the name of the database to connect to.")]
        [Editor(typeof(DataSourceEditor), typeof(UITypeEditor))]
        [Category("Source")]
        [DisplayName("Data Source")]
        public string DataSource
        {
            // The value is whatever the wrapped builder returns for the "Data Source" key, turned
            // into a string.
            get { return m_connectionStringBuilder["Data Source"].ToString(); }
            set { m_connectionStringBuilder["Data Source"] = value; }
        }

        /// <summary>
        /// Gets/sets the User ID value for the wrapped connection string.
        /// </summary>
        [DisplayName("User ID")]
        [Description("Indicates the name of the user.")]
        [Category("Security")]
        public string UserID
        {
            get { return m_connectionStringBuilder["User ID"].ToString(); }
            set { m_connectionStringBuilder["User ID"] = value; }
        }

        /// <summary>
        /// Gets/sets the Password value for the wrapped connection string.
        /// </summary>
        [Description("Indicates the password.")]
        [PasswordPropertyText(true)]
        [DisplayName("Password")]
        [Category("Security")]
        public string Password
        {
            // The password is stored under the Jet-specific key, not a plain "Password" key, so
            // that is the entry that changes when the property is edited.
            get { return m_connectionStringBuilder["Jet OLEDB:Database Password"].ToString(); }
            set { m_connectionStringBuilder["Jet OLEDB:Database Password"] = value; }
        }

        /// <summary>
        /// Gets/sets the Encrypt Password value for the wrapped connection string.
        /// </summary>
        [Description("Indicates whether to encrypt the password.")]
        [DisplayName("Encrypt Password")]
        [DefaultValue(false)]
        [Category("Security")]
        public bool EncryptPassword
        {
            // Convert.ToBoolean gives false for null, parses string values such as "True", and
            // throws FormatException for other strings.
            get { return Convert.ToBoolean(m_connectionStringBuilder["Encrypt Password"]); }
            set { m_connectionStringBuilder["Encrypt Password"] = value; }
        }

        /// <summary>
        /// Gets the DbConnectionStringBuilder which this instance wrapped.
        /// </summary>
        [Browsable(false)]
        public DbConnectionStringBuilder WrappedBuilder
        {
            get { return m_connectionStringBuilder; }
        }
    }
}
