using System;
using System.Globalization;
using System.Collections;
using System.Collections.Specialized;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;
using System.Collections.Generic;
using System.IO;
using Bentley.ECObjects.Schema;
using Bentley.EC.DBStructure;

namespace Bentley.EC.SchemaMapping
    {
    /// <summary>
    /// Represents a map between an ECClass and a set of database objects.
    /// </summary>
    [CLSCompliant(false)]
    public class ECClassMap : IXmlSerializable, ICloneable
        {
        private readonly StringCollection _tables = new StringCollection();
        private readonly InstanceInfo _instance = new InstanceInfo();
        private readonly SQLSelectStatement _select = new SQLSelectStatement();
        private readonly SQLInsertStatement _insert = new SQLInsertStatement();
        private readonly XData _xData = new XData();
        private readonly Dictionary<string, ClassSpecificationColumn> _constantColumns = new Dictionary<string, ClassSpecificationColumn>();

        private const string _csClassName = "name";
        private const string _csNativeType = "nativeType";
        private const string _csState = "state";
        private const string _csDatabase = "Database";
        private const string _csDatabaseName = "name";

        private const string _csInstance = "Instance";
        private const string _csTables = "Tables";
        private const string _csTable = "Table";
        private const string _csTableName = "name";
        private const string _csSelect = "Select";
        private const string _csInsert = "Insert";
        private const string _csPropertyMaps = "Properties";
        private const string _csPropertyMap = "Property";
        private const string _csXDataMode = "XDataMode";
        private const string _constColumnsTag = "ConstantColumns";
        private const string _columnTag = "Column";
        private const string _columnNameAttr = "name";
        private const string _columnValueAttr = "value";
        private const string _valueCompopAttr = "operation";
        private const string _xmlXDataTag = "XData";
        private const string _xmlFetchMode = "fetchMode";
        private const string _xmlSchemaNameAttr = "schema";
        private const string m_fullNameSeparator = ":";

        private States _state;
        private string _className;
        private string _nativeTypeName;
        private string _databaseName;
        private string _schemaName;
        private ECPropertyMapCollection _propertyMaps;
        private ListOfColumns _instanceIDColumns; // Composite list of all ID columns across all joins
        private Dictionary<TableColumn, TableColumn> _joinedWithIDColumnsMap;

        public string ECClassName
            {
            get { return _className; }
            }

        /// <summary>
        /// Return the custom map schema name. This is set at construction, deserialization or by userds. It may differ from what is returned by Class.Schema
        /// </summary>
        public string SchemaName
            {
            get { return _schemaName; }
            set { _schemaName = value; }
            }

        public string FullName
            {
            get
                {
                // Checked here so a missing name raises this message rather than the
                // ArgumentException from BuildFullName.
                if (string.IsNullOrEmpty (SchemaName) || string.IsNullOrEmpty (ECClassName))
                    throw new Exception (LocalizedStrings.CannotConstructClassMappingFullnameSchemaOrClassNameIsEmpty);

                return BuildFullName (SchemaName, ECClassName);
                }
            }

        /// <summary>
        /// Used internally for operations like renaming schemas
        /// </summary>
        /// <param name="schemaName">New schema name.</param>
        internal void SetSchemaName (string schemaName)
            {
            _schemaName = schemaName;
            }

        /// <summary>
        /// Constructs a full name from a specified schema name and a class name.
        /// </summary>
        /// <param name="schemaName">Schema name.</param>
        /// <param name="className">Class name.</param>
        public static string BuildFullName (string schemaName, string className)
            {
            if (string.IsNullOrEmpty (schemaName))
                throw new ArgumentException (LocalizedStrings.CannotBuildClassFullNameWithAnEmptyNullSchemaName);
            if (string.IsNullOrEmpty (className))
                throw new ArgumentException (LocalizedStrings.CannotBuildClassFullNameWithAnEmptyNullClassName);

            // For example, schema "S" and class "C" give "S:C".
            return schemaName + m_fullNameSeparator + className;
            }

        /// <summary>
        /// Extracts a schema name from a full name constructed with <see cref="BuildFullName(string, string)"/>.
        /// </summary>
        /// <param name="fullName">A full name constructed with <see cref="BuildFullName(string, string)"/>.</param>
        /// <returns>Schema name extracted from the full name.</returns>
        public static string GetSchemaName (string fullName)
            {
            if (string.IsNullOrEmpty (fullName))
                throw new ArgumentException (LocalizedStrings.CannotGetASchemaNameFromAnEmptyNullValue);

            // Splits at the first separator, so "A:B:C" gives schema "A".
            return fullName.Substring(0, FullNameSeparatorIndex(fullName));
            }

        /// <summary>
        /// Extracts a class name from a full name constructed with <see cref="BuildFullName(string, string)"/>.
        /// </summary>
        /// <param name="fullName">A full name constructed with <see cref="BuildFullName(string, string)"/>.</param>
        /// <returns>The class name extracted from the full name.</returns>
        public static string GetClassName (string fullName)
            {
            if (string.IsNullOrEmpty (fullName))
                throw new ArgumentException (LocalizedStrings.CannotGetAClassNameFromAnEmptyNullValue);

            // Takes everything after the first separator, so "A:B:C" gives class "B:C".
            return fullName.Substring(FullNameSeparatorIndex(fullName)+m_fullNameSeparator.Length);
            }

        /// <summary>
        /// The state of the mapping.
        /// </summary>
        public States State
            {
            get { return _state; }
            set { _state = value; }
            }

        public string NativeTypeName
            {
            get { return _nativeTypeName; }
            set { _nativeTypeName = value; }
            }

        /// <summary>
        /// Name of the database referenced by this <see cref="ECClassMap"/>.
        /// </summary>
        public string DatabaseName
            {
            get { return _databaseName; }
            set { _databaseName = value; }
            }

        /// <summary>
        /// Tables (by name) referenced by this <see cref="ECClassMap"/>.
        /// </summary>
        public StringCollection Tables
            {
            get { return _tables; }
            }

        /// <summary>
        /// Instance information.
        /// </summary>
        public InstanceInfo Instance
            {
            get { return _instance; }
            }

        /// <summary>
        /// The select statement for the class.
        /// </summary>
        public SQLSelectStatement SelectStatement
            {
            get { return _select; }
            }

        /// <summary>
        /// The insert statement for the class.
        /// </summary>
        public SQLInsertStatement InsertStatement
            {
            get { return _insert; }
            }

        /// <summary>
        /// An <see cref="ECPropertyMapCollection"/> that defines the various properties of the <see cref="ECClassMap"/>.
        /// </summary>
        public ECPropertyMapCollection PropertyMaps
            {
            get { return _propertyMaps; }
            }

        /// <summary>
        /// Determines what kind of XData is supported for the mapped class.
        /// </summary>
        public XDataSupportTypes XDataSupport
            {
            get { return _xData.FetchMode; }
            set { _xData.FetchMode = value; }
            }

        /// <summary>
        /// An <see cref="XData"/> instance, which is the place where it is specified to which
        /// columns XData mapping has been extended.
        /// </summary>
        public XData XData
            {
            get { return _xData; }
            }

        public Dictionary<string, ClassSpecificationColumn> ConstantColumns
            {
            get { return _constantColumns; }
            }

        /// <summary>
        /// Joined ID columns for all joined tables composite list
        /// </summary>
        public ListOfColumns InstanceIDColumns
            {
            get
                {
                // Built on first access only. Clear sets the field back to null so the next read
                // rebuilds it.
                if (_instanceIDColumns == null)
                    BuildInstanceIDColumns();

                return _instanceIDColumns;
                }
            }

        public Dictionary<TableColumn, TableColumn> JoinedWithIDColumnsMap
            {
            get
                {
                // Shares the build with InstanceIDColumns, since one call fills both collections.
                if (_joinedWithIDColumnsMap == null)
                    BuildInstanceIDColumns();

                return _joinedWithIDColumnsMap;
                }
            }

        /// <summary>
        /// Builds the full ID column set for a class spread over joined tables. It starts from
        /// Instance.ID and keeps adding columns reached through SelectStatement.InnerJoins. For
        /// example, with ID A.ID and joins B.AID=C.BID then A.ID=B.AID, the first pass adds B.AID
        /// and the second adds C.BID, both mapped to A.ID.
        /// </summary>
        public void BuildInstanceIDColumns ()
            {
            _instanceIDColumns = new ListOfColumns ();
            _joinedWithIDColumnsMap = new Dictionary<TableColumn, TableColumn> ();
            
            // When Instance.ID is empty this stays false, the loop never runs, and both
            // collections are left empty.
            bool anyChange = false;

            // Every ID column maps to itself, so each value in the map is always one of the
            // Instance.ID columns. Dictionary.Add throws if two ID columns are equal as keys.
            if (Instance.ID.Count > 0)
                {
                _instanceIDColumns.AddRange (Instance.ID);
                foreach (TableColumn column in Instance.ID)
                    _joinedWithIDColumnsMap.Add (column, column);

                anyChange = true;
                }

            // Passes repeat until one adds nothing, because a join listed before the join that
            // reaches it can only be resolved on a later pass. Every repeated pass adds at least
            // one column, so the number of passes is bounded by the number of joins.
            while (anyChange)
                {
                anyChange = false;
                foreach (InnerJoinElement ije in SelectStatement.InnerJoins)
                    {
                    bool firstContained = _instanceIDColumns.Contains (ije.First);
                    bool secondContained = _instanceIDColumns.Contains (ije.Second);

                    // Only a join with exactly one known side adds anything. Joins with both sides
                    // known, or neither side known, are skipped in this pass.
                    if (firstContained != secondContained)
                        {
                        // The list and the map always receive the same columns, so the known side
                        // always has an entry to copy its root ID column from.
                        if (!firstContained)
                            {
                            _instanceIDColumns.Add (ije.First);
                            _joinedWithIDColumnsMap.Add (ije.First, _joinedWithIDColumnsMap[ije.Second]);
                            }
                        if (!secondContained)
                            {
                            _instanceIDColumns.Add (ije.Second);
                            _joinedWithIDColumnsMap.Add (ije.Second, _joinedWithIDColumnsMap[ije.First]);
                            }

                        anyChange = true;
                        }
                    }
                }
            }

        /// <summary>
        /// Constructor.
        /// </summary>
        public ECClassMap() : this(null, null)
            {
            }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="className">ECClass name for this map.</param>
        /// <param name="schemaName">Optional custom schema name stored with this map.</param>
        public ECClassMap (string className, string schemaName)
            {
            _className = className;
            _schemaName = schemaName;

            _propertyMaps = new ECPropertyMapCollection ();
            }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="className">ECClass name for this map.</param>
        public ECClassMap (string className) : this (className, null)
            {
            }

        #region Serialization

        /// <summary>
        /// Per-class implementation to write additional map info in derived class map classes. Only the attributes should be set if
        /// you override this.
        /// </summary>
        /// <param name="writer">The XML writer.</param>
        protected virtual void WriteBaseTagAttributes (XmlWriter writer)
            {
            }

        /// <summary>
        /// Serializes <see cref="ECClassMap"/> to an XML writer.
        /// </summary>
        /// <param name="writer">The XML writer.</param>
        public virtual void WriteXml (XmlWriter writer)
            {
            // Elements below are written in the same order that ReadXml reads them. Moving one
            // breaks reading the output back.
            writer.WriteAttributeString("name", _className);
            writer.WriteAttributeString(_csState, _state.ToString ());
            if (!string.IsNullOrEmpty (_schemaName))
                writer.WriteAttributeString(_xmlSchemaNameAttr, _schemaName);
            if (!string.IsNullOrEmpty(_nativeTypeName))
                writer.WriteAttributeString(_csNativeType, _nativeTypeName);
            WriteBaseTagAttributes (writer);

            writer.WriteStartElement(_csDatabase);
            writer.WriteAttributeString("name", _databaseName);
            writer.WriteEndElement();

            //Write tables
            writer.WriteStartElement(_csTables);
            foreach (string tableName in _tables)
                {
                writer.WriteStartElement(_csTable);
                writer.WriteAttributeString(_columnNameAttr, tableName);
                writer.WriteEndElement();
                }
            writer.WriteEndElement();

            if (_constantColumns.Count > 0)
                {
                writer.WriteStartElement (_constColumnsTag);
                foreach (ClassSpecificationColumn constColumn in _constantColumns.Values)
                    {
                    writer.WriteStartElement (_columnTag);
                    writer.WriteAttributeString (_columnNameAttr, constColumn.FullName);
                    // The operation is written as the enum name. ReadOneConstantColumn turns it
                    // back with ComparisonOperationFromString.
                    writer.WriteAttributeString (_valueCompopAttr, constColumn.ComparisonOperation.ToString());
                    writer.WriteAttributeString (_columnValueAttr, constColumn.Value);
                    writer.WriteEndElement();
                    }
                writer.WriteEndElement();
                }

            // Only relationship maps may have no ID columns. By the time this throws, the
            // Database, Tables and ConstantColumns elements are already in the writer.
            if (!(this is ECRelationshipMap) && _instance.ID.Columns.Count == 0)
                throw new System.Runtime.Serialization.SerializationException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.FailedToSerializeMappingForClass0IDColumnIsOptionalOnlyForRelationshipMappings, ECClassName));

            //Write instance properties
            writer.WriteStartElement(_csInstance);
            _instance.WriteXml(writer);
            writer.WriteEndElement();

            //Write the select clause
            if (!_select.Empty)
                {
                writer.WriteStartElement(_csSelect);
                _select.WriteXml(writer);
                writer.WriteEndElement();
                }
            //Write the insert clause
            if (!_insert.Empty)
                {
                writer.WriteStartElement(_csInsert);
                _insert.WriteXml(writer);
                writer.WriteEndElement();
                }

            //Write the custom class properties
            if ((null != _propertyMaps) && (_propertyMaps.Count > 0))
                {
                //Sort the properties to serialize in a consistent order
                ArrayList propertiesList = new ArrayList();
                writer.WriteStartElement(_csPropertyMaps);
                foreach (ECPropertyMap pm in _propertyMaps)
                    {
                    propertiesList.Add(pm.ECPropertyName);
                    }
                propertiesList.Sort();
                foreach(string propName in propertiesList)
                    {
                    ECPropertyMap pm = _propertyMaps[propName];
                    writer.WriteStartElement(_csPropertyMap);
                    pm.WriteXml(writer);
                    writer.WriteEndElement();
                    }
                writer.WriteEndElement();
                }
            //Write XData support type
            if (XDataSupport != XDataSupportTypes.NOTHING)
                {
                writer.WriteStartElement (_xmlXDataTag);
                writer.WriteAttributeString (_xmlFetchMode, XDataSupport.ToString());
                if (XDataSupport == XDataSupportTypes.SELECTED_ONLY)
                    {
                    //Serialize any selected columns
                    foreach (TableColumn column in _xData.SelectedColumns)
                        {
                        writer.WriteStartElement (_columnTag);
                        writer.WriteAttributeString (_columnNameAttr, column.FullName);
                        writer.WriteEndElement();
                        }
                    }

                writer.WriteEndElement();
                }
            }

        /// <summary>
        /// Not used.
        /// </summary>
        /// <returns>Not used.</returns>
        public virtual XmlSchema GetSchema()
            {
            return null;
            }

        /// <summary>
        /// Deserializes <see cref="ECClassMap"/> from an xml reader.
        /// </summary>
        /// <param name="reader">The XML reader.</param>
        public virtual void ReadXml(XmlReader reader)
            {
            // Only the table list is cleared here. Constant columns, property maps and ID columns
            // already held are kept, and the ones read are added to them.
            _tables.Clear();

            _className = XmlHelper.GetAttribute (reader, "name", true);
            _nativeTypeName = XmlHelper.GetAttribute (reader, _csNativeType, false);
            // Enum.Parse is case-sensitive and throws on an unknown name. WriteXml writes the enum
            // name, so its output reads back.
            _state = (States)Enum.Parse(typeof (States), XmlHelper.GetAttribute (reader, _csState, true));
            _schemaName = XmlHelper.GetAttribute (reader, _xmlSchemaNameAttr, false);

            XmlHelper.GoToNextTag(reader);

            // Each tag is read in a fixed sequence, matching the order WriteXml writes them.
            XmlHelper.ReadMandatoryTag(reader, _csDatabase, new XmlHelper.ReadXmlDelegate(ReadDatabase), true);
            XmlHelper.ReadConsecutiveOneNameTagsEmbedded(reader, _csTables, _csTable, new XmlHelper.ReadXmlDelegate(ReadOneTable));
            XmlHelper.ReadConsecutiveOneNameTagsEmbedded (reader, _constColumnsTag, _columnTag, new XmlHelper.ReadXmlDelegate (ReadOneConstantColumn));
            XmlHelper.ReadOptionalTag(reader, _csInstance, new XmlHelper.ReadXmlDelegate(ReadInstanceProperties), true);
            XmlHelper.ReadOptionalTag(reader, _csSelect, new XmlHelper.ReadXmlDelegate(_select.ReadXml), false);
            XmlHelper.ReadOptionalTag(reader, _csInsert, new XmlHelper.ReadXmlDelegate(_insert.ReadXml), false);
            XmlHelper.ReadOptionalTag(reader, _csPropertyMaps, new XmlHelper.ReadXmlDelegate(ReadPropertyMaps), false);
            // Read after Properties, so an XData element overrides any fetch mode set by the
            // XDataMode attribute in ReadPropertyMaps.
            XmlHelper.ReadOptionalTag(reader, _xmlXDataTag, new XmlHelper.ReadXmlDelegate(ReadXData), false);
            }

        private void ReadDatabase(XmlReader reader)
            {
            // Stored upper-case, so "Plant" reads back as "PLANT" and a later WriteXml writes the
            // upper-case form.
            _databaseName = XmlHelper.GetAttribute(reader, _csDatabaseName, true).ToUpper(CultureInfo.InvariantCulture);
            }

        private void ReadOneTable(XmlReader reader)
            {
            _tables.Add(XmlHelper.GetAttribute(reader, "name", true).ToUpper(CultureInfo.InvariantCulture));
            }

        private void ReadOneConstantColumn (XmlReader reader)
            {
            ClassSpecificationColumn constColumn = new ClassSpecificationColumn();
            // Names are upper-cased before use as keys. Two columns whose names differ only in
            // case collide.
            constColumn.FullName = XmlHelper.GetAttribute (reader, _columnNameAttr, true).ToUpper (CultureInfo.InvariantCulture);
            constColumn.Value = XmlHelper.GetAttribute (reader, _columnValueAttr, true);

            string strCompOp = XmlHelper.GetAttribute (reader, _valueCompopAttr, false);
            // The operation attribute is optional. Without it, the operation set by the
            // ClassSpecificationColumn constructor stays.
            if (strCompOp != null)
                constColumn.ComparisonOperation = ClassSpecificationColumn.ComparisonOperationFromString (strCompOp);

            // Dictionary.Add throws on a name already present, whether it comes twice from the XML
            // or from an earlier read.
            _constantColumns.Add (constColumn.FullName, constColumn);
            }

        private void ReadInstanceProperties(XmlReader reader)
            {
            _instance.ReadXml (reader);

            // Same rule as in WriteXml: only relationship maps may come without ID columns.
            if (!(this is ECRelationshipMap) && _instance.ID.Count == 0)
                throw new System.Runtime.Serialization.SerializationException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.FailedToDeserializeMappingForClass0IDColumnIsOptionalOnlyForRelationshipMappings, ECClassName));
            }

        private void ReadPropertyMaps(XmlReader reader)
            {
            string xDataModeStr = XmlHelper.GetAttribute (reader, _csXDataMode, false);
            bool xDataMode;
            // XDataMode is a bool attribute: true gives EVERYTHING, false gives NOTHING. A missing
            // or non-bool value leaves XDataSupport as it was.
            if (!string.IsNullOrEmpty (xDataModeStr) && bool.TryParse (xDataModeStr, out xDataMode))
                {
                XDataSupport = xDataMode ? XDataSupportTypes.EVERYTHING : XDataSupportTypes.NOTHING;
                }
            //else, legacy mode
            XmlHelper.GoToNextTag(reader);

            XmlHelper.ReadConsecutiveOneNameTags(reader, _csPropertyMap, new XmlHelper.ReadXmlDelegate(ReadOnePropertyMap));
            }

        private void ReadOnePropertyMap(XmlReader reader)
            {
            ECPropertyMap p = new ECPropertyMap();
            p.ReadXml(reader);
            _propertyMaps.Add(p);
            }

        private void ReadXData (XmlReader reader)
            {
            string fetchModeStr = XmlHelper.GetAttribute (reader, _xmlFetchMode, true);
            _xData.FetchMode = (XDataSupportTypes)Enum.Parse (typeof (XDataSupportTypes), fetchModeStr);

            // Column children are read only from a non-empty element. A self-closing XData element
            // just sets the fetch mode.
            if (!reader.IsEmptyElement)
                {
                XmlHelper.GoToNextTag(reader);
                XmlHelper.ReadConsecutiveOneNameTags (reader, _columnTag, new XmlHelper.ReadXmlDelegate (ReadXDataColumn));
                }
            }

        private void ReadXDataColumn (XmlReader reader)
            {
            // Unlike table and constant column names, XData column names are kept in the case they
            // were written.
            _xData.AddColumn (new TableColumn (XmlHelper.GetAttribute (reader, _columnNameAttr, true)));
            }

        #endregion

        private static int FullNameSeparatorIndex(string fullName)
            {
            // A name without ':' cannot be split, so it throws instead of returning -1 to
            // Substring.
            int idx = fullName.IndexOf(m_fullNameSeparator);
            if (idx < 0)
                throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ClassFullNameIsMalformed0, fullName));

            return idx;
            }

        #region ICloneable Members

        /// <summary>
        /// Clones the <see cref="ECClassMap"/> into a new object. Especially useful for apps interested in renaming the <see cref="ClassSpecificationColumn.Value"/> of
        /// a constant column without affecting global settings. The property maps of the cloned <see cref="ECClassMap"/>
        /// are shared with this instance.
        /// </summary>
        /// <returns>The cloned <see cref="ECClassMap"/>.</returns>
        public object Clone()
            {
            ECClassMap cloned = (ECClassMap)Cloner.Clone (this);
            // The clone gets this instance's property map collection itself, so edits to property
            // maps show in both.
            cloned._propertyMaps = _propertyMaps;
            return cloned;
            }

        #endregion

        /// <summary>
        /// Copies every setting from source by writing it to XML and reading that into this map.
        /// Throws as WriteXml does when source is not a relationship map and has no ID columns.
        /// </summary>
        public void CreateFullCopy (ECClassMap source)
            {
            StringWriter tw = new StringWriter(CultureInfo.InvariantCulture);
            XmlWriter xmlWriter = new XmlTextWriter(tw);
            // The wrapper element carries the attributes written by WriteXml, so the reader has a
            // start element to read them from.
            xmlWriter.WriteStartElement("Clone");
            source.WriteXml(xmlWriter);
            xmlWriter.WriteEndElement();

            string savedClassName = _className;

            StringReader sr = new StringReader(tw.ToString());
            XmlReader xmlReader = new XmlTextReader(sr);
            // Moves onto the wrapper element, where ReadXml expects the class attributes.
            xmlReader.Read();
            ReadXml (xmlReader);
            xmlReader.ReadEndElement();

            // Keeps this map's own class name. The schema name, database, tables and everything
            // else come from source.
            _className = savedClassName;
            }

        /// <summary>
        /// Class name, schema name, native type, database name, state and XData settings are kept.
        /// </summary>
        public virtual void Clear ()
            {
            _tables.Clear ();
            _instance.Clear();
            _constantColumns.Clear();
            // Nulled rather than emptied, so the next InstanceIDColumns or JoinedWithIDColumnsMap
            // read rebuilds them.
            _instanceIDColumns = null;
            _joinedWithIDColumnsMap = null;
            _select.Clear ();
            _insert.Clear ();
            _propertyMaps.Clear();
            }

        /// <summary>
        /// Given an ECSchema, a schema full name and a class name, return an IECClass object for that class.
        /// </summary>
        /// <param name="ecSchema">Must be an <see cref="IECSchema"/> into which to search.
        /// If the schema name differs from its full name, its referenced schemas are searched.</param>
        /// <param name="schemaName">Full name of the schema that holds the class.</param>
        /// <param name="className">Name of the class to look up.</param>
        /// <returns>The class found in the schema.</returns>
        public static IECClass GetClassByFullName (IECSchema ecSchema, string schemaName, string className)
            {
            // Empty strings are rejected with ArgumentNullException too, not only nulls.
            if (null == ecSchema)
                throw new ArgumentNullException ("ecSchema", LocalizedStrings.NoInstanceOfIECSchemaProvided);
            if (string.IsNullOrEmpty (schemaName))
                throw new ArgumentNullException ("schemaName", LocalizedStrings.NoSchemaNameProvidedToSearchForAClass);
            if (string.IsNullOrEmpty(className))
                throw new ArgumentNullException("className", LocalizedStrings.NoNameSpecifiedToSearchForAClass);

            IECSchema classSchema = null;
            // A schema other than ecSchema is looked up among its referenced schemas by full name.
            // If none matches, the exception below is thrown.
            if (ecSchema.FullName != schemaName)
                {
                foreach (IECSchema refSchema in ecSchema.GetReferencedSchemas())
                    {
                    if (refSchema.FullName == schemaName)
                        {
                        classSchema = refSchema;
                        break;
                        }
                    }
                }
            else
                {
                classSchema = ecSchema;
                }

            if (null == classSchema)
                throw new Exception (string.Format (CultureInfo.InvariantCulture, LocalizedStrings.CannotFindSchemaForTheClass0, BuildFullName (schemaName, className)));

            return classSchema.GetClass (className);
            }

        public static string ClassFullName (IECClass ecClass)
            {
            // Returns null instead of throwing when there is no class or schema. BuildFullName
            // still throws on empty names.
            if (null == ecClass || null == ecClass.Schema)
                return null;

            return BuildFullName (ecClass.Schema.FullName, ecClass.Name);
            }

        /// <summary>
        /// Return the class name (but not the full name with schema)
        /// </summary>
        /// <returns>The class name.</returns>
        public override string ToString ()
            {
            return ECClassName;
            }

        #region InstanceInfo class
        /// <summary>
        /// Identifies the instance properties of an <see cref="ECClassMap"/>.
        /// </summary>
        [CLSCompliant(false)]
        public class InstanceInfo : IXmlSerializable
            {
            private readonly MultiFieldMap _id = new MultiFieldMap(false);

            private const string _csID = "ID";
            private const string _csName = "Name";
            private const string _csLabel = "Label";

            /// <summary>
            /// The columns that hold the ID property of the instance.
            /// </summary>
            public MultiFieldMap ID
                {
                get { return _id; }
                }

            /// <summary>
            /// Serializes the <see cref="InstanceInfo"/> to an XML writer.
            /// </summary>
            /// <param name="writer">The XML writer.</param>
            public void WriteXml(XmlWriter writer)
                {
                // An ID whose first column is empty is left out of the output entirely.
                if (_id.Columns.Count > 0 && !_id.Columns[0].Empty)
                    {
                    writer.WriteStartElement(_csID);
                    _id.WriteXml(writer);
                    writer.WriteEndElement();
                    }
                }

            /// <summary>
            /// Not used.
            /// </summary>
            /// <returns>Not used.</returns>
            public XmlSchema GetSchema()
                {
                return null;
                }

            /// <summary>
            /// Deserializes the <see cref="InstanceInfo"/> from an XML reader.
            /// </summary>
            /// <param name="reader">The XML reader.</param>
            public void ReadXml(XmlReader reader)
                {
                // A column attribute holds a single ID column. Otherwise the ID element is read as
                // a full MultiFieldMap.
                if (null != reader.GetAttribute ("column"))
                    {
                    //Only one ID column can be specified using a column attribute.
                    XmlHelper.ReadOptionalTag(reader, _csID, new XmlHelper.ReadXmlDelegate(ReadID), false);
                    }
                else
                    {
                    XmlHelper.ReadOptionalTag(reader, _csID, new XmlHelper.ReadXmlDelegate(_id.ReadXml), false);
                    // Name and Label are read into throwaway maps so the reader moves past them.
                    // Their contents are not kept.
                    XmlHelper.ReadOptionalTag(reader, _csName, new XmlHelper.ReadXmlDelegate(new MultiFieldMap().ReadXml), false);
                    XmlHelper.ReadOptionalTag(reader, _csLabel, new XmlHelper.ReadXmlDelegate(new MultiFieldMap().ReadXml), false);
                    }
                }

            private void ReadID(XmlReader reader)
                {
                // Upper-cased like table names, but with the current culture instead of the
                // invariant one.
                string name = XmlHelper.GetAttribute(reader, "column", true).ToUpper();
                _id.Columns.Add (new TableColumn (name));
                }

            public void Clear ()
                {
                // Resets only the ID map, which is the only state InstanceInfo holds.
                ID.Reset();
                }
            }
        #endregion
        }
    }
