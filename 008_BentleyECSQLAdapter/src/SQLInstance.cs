using System;
using System.Collections;
using System.Diagnostics;
using Bentley.Collections;
using Bentley.EC.SchemaMapping;
using System.Collections.Generic;
using System.Globalization;

namespace Bentley.EC.SQLAdapter
    {
    /// <summary>
    /// An instance with a mutable ID.
    /// </summary>

    public class SQLInstanceIdentifier
        {
        public const string InstanceID = "Instance ID";
        private object _id;
        private string _className;
        private string _schemaName;
        private string _globalIdSpecProperty;

        /// <summary>
        /// Gets the instance's ID.
        /// </summary>

        public object ID
            {
            get
                {
                return _id;
                }
            set
                {
                _id = value;
                }
            }

        /// <summary>
        /// Global Id specification property name
        /// </summary>
        public string GlobalIdSpecificationProperty
            {
            set
                {
                _globalIdSpecProperty = value;
                }
            get
                {
                return _globalIdSpecProperty;
                }
            }

        /// <summary>
        /// Gets the instance's comparable ID. Strings like '7af5e028-0dd2-4c43-8ed6-b9ca90478cf9',
        /// which don't have the required brackets, are formatted to look like
        /// '{7AF5E028-0DD2-4C43-8ED6-B9CA90478CF9}' to make it possible to compare IDs.
        /// Everything else is returned as-is.
        /// </summary>

        public string ComparableID
            {
            get
                {
                if (_id is Guid)
                    {
                    Guid g = (Guid)_id;
                    // The braced upper-case form with the invariant culture gives one spelling for
                    // every Guid, so two IDs that differ only in case or format compare equal.
                    return g.ToString ("B").ToUpper (CultureInfo.InvariantCulture);
                    }

                // A null ID throws NullReferenceException here; this getter expects ID to have
                // been set.
                string idStr = _id.ToString ();

                try
                    {
                    // Only lengths 32 to 40 are tried as a Guid, which covers the 32-digit "N"
                    // form, the 36-character hyphenated form and the braced or parenthesized
                    // forms, so short numeric IDs are never parsed. For example,
                    // "7af5e028-0dd2-4c43-8ed6-b9ca90478cf9" has 36 characters and becomes
                    // "{7AF5E028-0DD2-4C43-8ED6-B9CA90478CF9}".
                    if (idStr.Length >= 32 && idStr.Length <= 40)
                        {
                        // A string of the right length that is not a Guid makes the constructor
                        // throw FormatException, which the catch below turns into returning the
                        // string unchanged.
                        Guid g = new Guid (idStr);
                            return g.ToString ("B").ToUpper (CultureInfo.InvariantCulture);
                        }
                    else
                        return idStr;
                    }
                catch (Exception)
                    {
                    // ignore - not a guid - use the string as-is

                    return idStr;
                    }
                }
            }

        /// <summary>
        /// Gets or sets the class name of the instance.
        /// </summary>

        public string ClassName
            {
            get
                {
                return _className;
                }
            set
                {
                _className = value;
                }
            }

        /// <summary>
        /// Gets or sets the schema name of the instance.
        /// </summary>
        /// <value>
        /// The name of the schema.
        /// </value>
        public string SchemaName
            {
            get
                {
                return _schemaName;
                }
            set
                {
                _schemaName = value;
                }
            }

        /// <summary>
        /// Gets or sets the class's full name.
        /// </summary>

        public string FullName
            {
            get
                {
                // This is rebuilt from the current schema and class names on every read, so
                // setting either name on its own changes FullName.
                return ECClassMap.BuildFullName (_schemaName, _className);
                }
            set
                {
                // A null name is refused because both the schema name and the class name are
                // derived from it.
                if (value == null)
                    throw new ArgumentNullException ("value", LocalizedStrings.CannotSetSQLInstanceFullNameToNULL);

                // The schema and class names are both taken from the one full name, so they always
                // change together and FullName returns a value built from the same pair.
                _schemaName = ECClassMap.GetSchemaName (value);
                _className = ECClassMap.GetClassName (value);
                }
            }
        }

    /// <summary>
    /// A SQLInstance represents an ECClass instance.
    /// </summary>

    public class SQLInstance : SQLInstanceIdentifier, IExtendable
        {
        /// <summary>
        /// Key for ExtendedData Dictionary. DataMembers  with this key are maintained in SQLInstance object and are not added into Crud Sql Commands.
        /// Such DataMembers/Properites are not mapped to DB (not in SQLInstance's list of Properties).
        /// SqlProperties in Sql Command Parameters are created from DataMember
        /// names as it is.
        /// </summary>
        private const string _notMappedColumnsKey = "SQLInstance_Not_Mapped_Columns_Key";

        /// <summary>
        /// The instance's name -- used for simple-id instances.
        /// </summary>

        public const string InstanceName = "Instance Name";

        /// <summary>
        /// The instance's label -- used for simple-id instances.
        /// </summary>

        public const string InstanceLabel = "Instance Label";

        OptimizedDictionary<object> _extendedData;
        private object m_name;
        private object m_label;
        /// <summary>
        /// This is readonly and never replaced; callers change the returned Hashtable directly.
        /// </summary>
        private readonly Hashtable _properties = new Hashtable ();

        /// <summary>
        /// Gets or sets the instance's name.
        /// </summary>

        public object Name
            {
            get
                {
                return m_name;
                }
            set
                {
                m_name = value;
                }
            }

        /// <summary>
        /// Gets or sets the instance's label.
        /// </summary>

        public object Label
            {
            get
                {
                return m_label;
                }
            set
                {
                m_label = value;
                }
            }

        /// <summary>
        /// Gets a Hashtable of the instance's properties.
        /// </summary>

        public Hashtable Properties
            {
            get
                {
                return _properties;
                }
            }

        /// <summary>
        /// Gets an object that can be used to set extended data.
        /// </summary>

        public IAddAndSetNamedValues<object> ExtendedDataValueSetter
            {
            [DebuggerStepThrough]
            get
                {
                // The field is passed by reference so the dictionary can be created when values
                // are first set; until then _extendedData can stay null.
                return OptimizedDictionary<object>.GetToAddAndSetNamedValues (ref _extendedData);
                }
            }

        /// <summary>
        /// Gets an object that can be used to read and remove
        /// extended data.
        /// </summary>

        public IReadAndRemoveNamedValues<object> ExtendedData
            {
            [DebuggerStepThrough]
            get
                {
                // The field is passed by value, so reading never creates the dictionary.
                return OptimizedDictionary<object>.GetToReadAndRemoveNamedValues (_extendedData);
                }
}
        /// <summary>
        /// Raw Columns/Properties read from DB but are not mapped to any ECProperty.
        /// Properties added into this Dictionary are not used in updating and inserting of SQLInstance into DB.
        /// Properties in this dictionary would be used on read operation of SQLInstance. e.g., when reading
        /// Relation's constraint, Rel_ID column values could be added into this Dictionary and then DBRelationships.ECConstraint's constructor
        /// must read Rel_ID value out of this dictionary.
        /// Note: When using the SQLInstance outside CRUD classses, yourself, you need to handle this dictionary yourself.
        /// </summary>
        public Dictionary<string, object> ExtraColumns
            {
            get
                {
                // The dictionary is created on first read, so reading ExtraColumns always adds the
                // key to ExtendedData, even if no column is ever stored.
                if (!this.ExtendedData.ContainsKey(_notMappedColumnsKey))
                    {
                    // The setter must be used to add the entry, because it may have to create
                    // _extendedData, which ExtendedData only reads.
                    this.ExtendedDataValueSetter[_notMappedColumnsKey] =  new Dictionary<string, object>();
                    }

                // Other code can put any value under this key through ExtendedDataValueSetter, so
                // the type is checked before the value is returned.
                if (this.ExtendedData[_notMappedColumnsKey] is Dictionary<string, object>)
                    {
                    return this.ExtendedData[_notMappedColumnsKey] as Dictionary<string, object>;
                    }
                else
                    {
                    // A value of the wrong type under this key is reported with its type name
                    // instead of being replaced, so data that was stored there is not lost
                    // silently.
                    throw new Exception (string.Format (provider: CultureInfo.InvariantCulture,
                        format: LocalizedStrings.SQLInstanceExtendedDataHasBeenCorruptedNotMappedColumnsItemHasIncorrectType0,
                        arg0: this.ExtendedData[_notMappedColumnsKey].GetType ().Name));
                    }
                }
            }
        }
    }
