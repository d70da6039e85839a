using System;
using System.Data.Common;
using System.Reflection;
using System.ComponentModel;
using System.Collections.Generic;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// A wrapper class to use <see cref="System.Data.Common.DbConnectionStringBuilder">DbConnectionStringBuilder</see> object in a <see cref="System.Windows.Forms.PropertyGrid">PropertyGrid</see>.
    /// </summary>
    internal class CustomConnectionStringBuilderWrapper : System.ComponentModel.ICustomTypeDescriptor, IConnectionStringBuilderWrapper
    {
        private DbConnectionStringBuilder m_connectionStringBuilder;
        /// <summary>
        /// Holds the property names to show, in display order. Names are not de-duplicated.
        /// </summary>
        private List<string> m_browseableProperties = new List<string>();
        /// <summary>
        /// Rebuilt from m_browseableProperties every time properties are requested.
        /// </summary>
        private List<PropertyDescriptor> m_propertyDescriptors = new List<PropertyDescriptor>();

        /// <summary>
        /// Inizializes a new istance of this class.
        /// </summary>
        /// <param name="wrappedBuilder">The wrapped builder.</param>
        internal CustomConnectionStringBuilderWrapper(DbConnectionStringBuilder wrappedBuilder)
            : this(wrappedBuilder, (IEnumerable<string>)null)
        { }

        /// <summary>
        /// Inizializes a new istance of this class.
        /// </summary>
        /// <param name="wrappedBuilder">The wrapped builder.</param>
        /// <param name="browseableProperties">A list of property to display or null if all the properties should be displayed.</param>
        internal CustomConnectionStringBuilderWrapper(DbConnectionStringBuilder wrappedBuilder, IEnumerable<string> browseableProperties)
        {
            // A wrapper must always have a builder; every descriptor and owner call depends on it.
            if (wrappedBuilder == null)
                throw new ArgumentNullException("wrappedBuilder", "Only a non null object could be wrapped");

            m_connectionStringBuilder = wrappedBuilder;

            // The names are checked against the properties the builder reports at construction
            // time.
            PropertyDescriptorCollection origPropertyDescriptors = TypeDescriptor.GetProperties(m_connectionStringBuilder);
            if (browseableProperties == null)
            {
                // A null filter takes every property reported now. Properties the builder reports
                // later are not added.
                for (int i = 0; i < origPropertyDescriptors.Count; i++)
                {
                    m_browseableProperties.Add(origPropertyDescriptors[i].Name);
                }
            }
            else
            {
                foreach (string name in browseableProperties)
                {
                    // Names the builder does not report are dropped silently, and a name given
                    // twice is kept twice.
                    if (origPropertyDescriptors[name] != null)
                        m_browseableProperties.Add(name);
                }
            }

            RebuildPropertyDescriptors();
        }

        /// <summary>
        /// Builds the property descriptor collection.
        /// </summary>
        private void RebuildPropertyDescriptors()
        {
            // Descriptors are looked up again on each rebuild. The indexer returns null for a name
            // the builder no longer reports, and that name is skipped.
            PropertyDescriptorCollection origPropertyDescriptors = TypeDescriptor.GetProperties(m_connectionStringBuilder);
            m_propertyDescriptors.Clear();
            foreach (string name in m_browseableProperties)
            {
                PropertyDescriptor descriptor = origPropertyDescriptors[name];
                if (descriptor != null)
                    m_propertyDescriptors.Add(descriptor);
            }
        }

        /// <summary>
        /// Gets an array of properties that will be showed in the <see cref="System.Windows.Forms.PropertyGrid">PropertyGrid</see>.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public List<string> BrowseableProperties
        {
            get
            {
                // A copy is returned, so callers cannot change the filter through this list.
                return new List<string>(m_browseableProperties);
            }
        }

        /// <summary>
        /// Gets a <see cref="System.Data.Common.DbConnectionStringBuilder">DbConnectionStringBuilder</see> that this instance wrapped.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public DbConnectionStringBuilder WrappedBuilder
        {
            get { return m_connectionStringBuilder; }
        }

        #region ICustomTypeDescriptor Members

        /// <summary>
        /// Returns a collection of property descriptors for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <param name="attributes">An array of type <see cref="T:System.Attribute"></see>; it is ignored.</param>
        /// <returns>A <see cref="T:System.ComponentModel.PropertyDescriptorCollection"></see> that represents the property descriptors for this object.</returns>
        public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
        {
            // The attribute filter is ignored; the same filtered set is always returned.
            return GetProperties();
        }

        /// <summary>
        /// Returns a collection of property descriptors for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>A <see cref="T:System.ComponentModel.PropertyDescriptorCollection"></see> that represents the property descriptors for this object.</returns>
        public PropertyDescriptorCollection GetProperties()
        {
            // The rebuild runs on every request, so the grid always gets the builder's current
            // descriptors.
            RebuildPropertyDescriptors();
            // The second argument makes the returned collection read-only.
            return new PropertyDescriptorCollection(m_propertyDescriptors.ToArray(), true);
        }

        /// <summary>
        /// Returns a collection of custom attributes for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>An <see cref="T:System.ComponentModel.AttributeCollection"></see> containing the attributes for this object.</returns>
        public AttributeCollection GetAttributes()
        {
            // Passing true skips the builder's own custom type descriptor and reads its type
            // metadata. This differs from the property lookups, which go through the custom
            // descriptor.
            return TypeDescriptor.GetAttributes(m_connectionStringBuilder, true);
        }

        /// <summary>
        /// Returns the class name for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>The class name of the object, or null if a class name should not be found.</returns>
        public string GetClassName()
        {
            return TypeDescriptor.GetClassName(m_connectionStringBuilder, true);
        }

        /// <summary>
        /// Returns the name for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>The name of the object, or null if a name should not be found.</returns>
        public string GetComponentName()
        {
            return TypeDescriptor.GetComponentName(m_connectionStringBuilder, true);
        }

        /// <summary>
        /// Returns a type converter for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>A <see cref="T:System.ComponentModel.TypeConverter"></see> for this object, or null if a type converter for this object was not found.</returns>
        public TypeConverter GetConverter()
        {
            return TypeDescriptor.GetConverter(m_connectionStringBuilder, true);
        }

        /// <summary>
        /// Returns the default event for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>An <see cref="T:System.ComponentModel.EventDescriptor"></see> representing the default event for the object, or null if the object does not have events.</returns>
        public EventDescriptor GetDefaultEvent()
        {
            return TypeDescriptor.GetDefaultEvent(m_connectionStringBuilder, true);
        }

        /// <summary>
        /// Returns the default property for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>A <see cref="T:System.ComponentModel.PropertyDescriptor"></see> representing the default property for this object, or null if the object does not have properties.</returns>
        public PropertyDescriptor GetDefaultProperty()
        {
            return TypeDescriptor.GetDefaultProperty(m_connectionStringBuilder, true);
        }

        /// <summary>
        /// Returns an editor of the specified type for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <param name="editorBaseType">The type of the editor to retrieve.</param>
        /// <returns>An <see cref="T:System.Object"></see> of the specified type that is the editor for the object, or null if the editor cannot be found.</returns>
        public object GetEditor(System.Type editorBaseType)
        {
            return TypeDescriptor.GetEditor(m_connectionStringBuilder, editorBaseType, true);
        }

        /// <summary>
        /// Returns the events for this instance of a component using the attribute array as a filter.
        /// </summary>
        /// <param name="attributes">An array of type <see cref="T:System.Attribute"></see> that is used as a filter.</param>
        /// <returns>An <see cref="T:System.ComponentModel.EventDescriptorCollection"></see> containing the events for the object referenced by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.</returns>
        public EventDescriptorCollection GetEvents(Attribute[] attributes)
        {
            return TypeDescriptor.GetEvents(m_connectionStringBuilder, attributes, true);
        }

        /// <summary>
        /// Returns the events for this instance of a component.
        /// </summary>
        /// <returns>An <see cref="T:System.ComponentModel.EventDescriptorCollection"></see> containing the events for the object referenced by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.</returns>
        public EventDescriptorCollection GetEvents()
        {
            return TypeDescriptor.GetEvents(m_connectionStringBuilder, true);
        }

        /// <summary>
        /// Returns the object that owns the specified property.
        /// </summary>
        /// <param name="pd">A <see cref="T:System.ComponentModel.PropertyDescriptor"></see> that represents the property whose owner is to be found.</param>
        /// <returns>An <see cref="T:System.Object"></see> that represents the owner of the specified property.</returns>
        public object GetPropertyOwner(PropertyDescriptor pd)
        {
            // Every property is owned by the builder, so values read and written by the grid apply
            // to it and not to this wrapper.
            return m_connectionStringBuilder;
        }

        #endregion
    }

    /// <summary>
    /// Implements a connection string builder that exposes Sql Server Compact connection string properties.
    /// </summary>
    internal class SqlCeConnectionStringBuilder : DbConnectionStringBuilder, ICustomTypeDescriptor
    {
        /// <summary>
        /// DbConnectionStringBuilder compares keys without regard to case, so these lowercase names
        /// also match keys parsed from a mixed-case connection string.
        /// </summary>
        private const string cDataSource = "data source";
        private const string cPassword = "password";
        private const string cEncryptDatabase = "encrypt database";
        private const string cMaxDataBaseSize = "max database size";
        private const string cDefaultLockEscalation = "default lock escalation";

        /// <summary>
        /// Gets/sets the Data Source value for the wrapped connection string.
        /// </summary>
        [Editor(typeof(SqlCeDataSourceEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [DisplayName("Data Source")]
        [Description("Indicates path to database file.")]
        [Category("Source")]
        public string DataSource
        {
            get
            {
                // A missing key reads as an empty string instead of going through the indexer.
                if (!ContainsKey(cDataSource))
                    return string.Empty;

                return this[cDataSource].ToString();
            }
            set
            {
                // Null or empty removes the key, so the string never holds an empty "data source="
                // entry.
                if (string.IsNullOrEmpty(value))
                {
                    Remove(cDataSource);
                    return;
                }
                this[cDataSource] = value;
            }
        }

        /// <summary>
        /// Gets/sets the Password value for the wrapped connection string.
        /// </summary>
        [Description("The database password. It can be up to 40 characters in length.")]
        [DisplayName("Password")]
        [PasswordPropertyText(true)]
        [Category("Security")]
        public string Password
        {
            get
            {
                if (!ContainsKey(cPassword))
                    return string.Empty;

                return this[cPassword].ToString();
            }
            set
            {
                // Null or empty removes the key, so no empty password entry is written.
                if (string.IsNullOrEmpty(value))
                {
                    Remove(cPassword);
                    return;
                }
                this[cPassword] = value;
            }
        }

        /// <summary>
        /// Gets/sets the EncryptDatabase for the wrapped connection string.
        /// </summary>
        [Description("Indicates whether databae is encrypted.")]
        [DisplayName("Encrypt Database")]
        [DefaultValue(false)]
        [Category("Security")]
        public bool EncryptDatabase
        {
            get
            {
                // A missing key reads as false, which matches the DefaultValue attribute.
                if (!ContainsKey(cEncryptDatabase))
                    return false;

                return Convert.ToBoolean(this[cEncryptDatabase]);
            }
            set
            {
                // Only true is stored; false removes the key.
                if (!value)
                {
                    Remove(cEncryptDatabase);
                    return;
                }
                this[cEncryptDatabase] = value;
            }
        }

        /// <summary>
        /// Gets/sets the MaximumDatabaseSize for the wrapped connection string.
        /// </summary>
        [Description("The maximum size of the database, in Megabytes.")]
        [DisplayName("Maximun Database Size")]
        [DefaultValue(128)]
        [Category("Advanced")]
        public int MaxDataBaseSize
        {
            get {
                // A missing key reads as 128, which matches the DefaultValue attribute.
                if (!ContainsKey(cMaxDataBaseSize))
                    return 128;

                // A stored string such as "256" is parsed; a non-numeric value throws
                // FormatException.
                return Convert.ToInt32(this[cMaxDataBaseSize]);
            }
            set
            {
                // Setting the default removes the key rather than writing "max database size=128".
                if (value == 128)
                {
                    Remove(cMaxDataBaseSize);
                    return;
                }
                this[cMaxDataBaseSize] = value;
            }
        }

        /// <summary>
        /// Gets/sets the DefaultLockEscalation for the wrapped connection string.
        /// </summary>
        [DefaultValue(100)]
        [Description("The number of locks a transaction will acquire before attempting escalation from row to page, or from page to table.")]
        [DisplayName("Default Lock Escalation")]
        [Category("Advanced")]
        public int DefaultLockEscalation
        {
            get
            {
                // A missing key reads as 100, which matches the DefaultValue attribute.
                if (!ContainsKey(cDefaultLockEscalation))
                    return 100;

                return Convert.ToInt32(this[cDefaultLockEscalation]);
            }
            set
            {
                // Setting the default removes the key rather than writing "default lock
                // escalation=100".
                if (value == 100)
                {
                    Remove(cDefaultLockEscalation);
                    return;
                }
                this[cDefaultLockEscalation] = value;
            }
        }

        /// <summary>
        /// Returns a collection of property descriptors for this object using the attribute array as a filter.
        /// </summary>
        /// <param name="attributes">An array of type <see cref="T:System.Attribute"></see> that is used as a filter.</param>
        /// <returns>A <see cref="T:System.ComponentModel.PropertyDescriptorCollection"></see> that represents the filtered property descriptors for this object.</returns>
        public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
        {
            // Passing true reads the properties declared on the type, with their attributes,
            // instead of going through the custom descriptor again.
            return TypeDescriptor.GetProperties(this, attributes, true);
        }

        /// <summary>
        /// Returns a collection of property descriptors for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>A <see cref="T:System.ComponentModel.PropertyDescriptorCollection"></see> that represents the property descriptors for this object.</returns>
        public PropertyDescriptorCollection GetProperties()
        {
            return TypeDescriptor.GetProperties(this, true);
        }

        /// <summary>
        /// Returns a collection of custom attributes for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>An <see cref="T:System.ComponentModel.AttributeCollection"></see> containing the attributes for this object.</returns>
        public AttributeCollection GetAttributes()
        {
            return TypeDescriptor.GetAttributes(this, true);
        }

        /// <summary>
        /// Returns the class name for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>The class name of the object, or null if a class name should not be found.</returns>
        public string GetClassName()
        {
            return TypeDescriptor.GetClassName(this, true);
        }

        /// <summary>
        /// Returns the name for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>The name of the object, or null if a name should not be found.</returns>
        public string GetComponentName()
        {
            return TypeDescriptor.GetComponentName(this, true);
        }

        /// <summary>
        /// Returns a type converter for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>A <see cref="T:System.ComponentModel.TypeConverter"></see> for this object, or null if a type converter for this object was not found.</returns>
        public TypeConverter GetConverter()
        {
            return TypeDescriptor.GetConverter(this, true);
        }

        /// <summary>
        /// Returns the default event for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>An <see cref="T:System.ComponentModel.EventDescriptor"></see> representing the default event for the object, or null if the object does not have events.</returns>
        public EventDescriptor GetDefaultEvent()
        {
            return TypeDescriptor.GetDefaultEvent(this, true);
        }

        /// <summary>
        /// Returns the default property for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <returns>A <see cref="T:System.ComponentModel.PropertyDescriptor"></see> representing the default property for this object, or null if the object does not have properties.</returns>
        public PropertyDescriptor GetDefaultProperty()
        {
            return TypeDescriptor.GetDefaultProperty(this, true);
        }

        /// <summary>
        /// Returns an editor of the specified type for the object represented by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.
        /// </summary>
        /// <param name="editorBaseType">The type of the editor to retrieve.</param>
        /// <returns>An <see cref="T:System.Object"></see> of the specified type that is the editor for the object, or null if the editor cannot be found.</returns>
        public object GetEditor(System.Type editorBaseType)
        {
            return TypeDescriptor.GetEditor(this, editorBaseType, true);
        }

        /// <summary>
        /// Returns the events for this instance of a component using the attribute array as a filter.
        /// </summary>
        /// <param name="attributes">An array of type <see cref="T:System.Attribute"></see> that is used as a filter.</param>
        /// <returns>An <see cref="T:System.ComponentModel.EventDescriptorCollection"></see> containing the events for the object referenced by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.</returns>
        public EventDescriptorCollection GetEvents(Attribute[] attributes)
        {
            return TypeDescriptor.GetEvents(this, attributes, true);
        }

        /// <summary>
        /// Returns the events for this instance of a component.
        /// </summary>
        /// <returns>An <see cref="T:System.ComponentModel.EventDescriptorCollection"></see> containing the events for the object referenced by this <see cref="T:System.ComponentModel.ICustomTypeDescriptor"></see>.</returns>
        public EventDescriptorCollection GetEvents()
        {
            return TypeDescriptor.GetEvents(this, true);
        }

        /// <summary>
        /// Returns the object that owns the specified property.
        /// </summary>
        /// <param name="pd">A <see cref="T:System.ComponentModel.PropertyDescriptor"></see> that represents the property whose owner is to be found.</param>
        /// <returns>An <see cref="T:System.Object"></see> that represents the owner of the specified property.</returns>
        public object GetPropertyOwner(PropertyDescriptor pd)
        {
            // Every property belongs to this builder itself.
            return this;
        }
    }

    /// <summary>
    /// Implements a wrapper class to display Sql Server Compact connection string properties.
    /// </summary>
    internal class SqlCeConnectionStringBuilderWrapper : IConnectionStringBuilderWrapper
    {
        private SqlCeConnectionStringBuilder m_connectionStringBuilder;

        /// <summary>
        /// Inizializes a new istance of this class.
        /// </summary>
        /// <param name="builder">The wrapped builder.</param>
        public SqlCeConnectionStringBuilderWrapper(System.Data.Common.DbConnectionStringBuilder builder)
            : base()
        {
            // The cast throws InvalidCastException unless the builder is a
            // SqlCeConnectionStringBuilder. A null builder passes the cast and fails only on first
            // property access.
            m_connectionStringBuilder = (SqlCeConnectionStringBuilder)builder;
        }

        /// <summary>
        /// Gets/sets the Data Source value for the wrapped connection string.
        /// </summary>
        [Editor(typeof(SqlCeDataSourceEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [Description("Path to database file.")]
        [Category("Source")]
        [DisplayName("Data Source")]
        public string DataSource
        {
            // Goes through the typed property, so a missing key reads as empty and an empty value
            // removes the key.
            get { return m_connectionStringBuilder.DataSource; }
            set { m_connectionStringBuilder.DataSource = value; }
        }

        /// <summary>
        /// Gets/sets the Password value for the wrapped connection string.
        /// </summary>
        [Description("The database password. It can be up to 40 characters in length.")]
        [Category("Security")]
        [DisplayName("Password")]
        [PasswordPropertyText(true)]
        public string Password
        {
            // Goes through the typed property, so a missing key reads as empty and an empty value
            // removes the key.
            get { return m_connectionStringBuilder.Password; }
            set { m_connectionStringBuilder.Password = value; }
        }

        /// <summary>
        /// Gets the DbConnectionStringBuilder which this instance wrapped.
        /// </summary>
        [Browsable(false)]
        public System.Data.Common.DbConnectionStringBuilder WrappedBuilder
        {
            get { return m_connectionStringBuilder; }
        }
    }
}
