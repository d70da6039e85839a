/*
 * Builds an EC schema and a matching schema map from a collection of database descriptions. Each
 * table becomes a class, each column a property and each foreign key a relationship. Generation is
 * lazy: the first read of Schema or SchemaMap runs GenerateSchemaAndMapping. That method creates
 * both objects before walking the tables, so the name-collision check reads the partly built
 * schema through those same properties. When a generated class name already exists, an optional
 * caller-supplied delegate decides whether the old class and its map are replaced or the new one
 * is dropped. The two Save methods write the schema to a file under the last ECSCHEMA_PATH entry
 * and hand the map to MappingManager.
 */
using System;
using System.Collections.Generic;
using Bentley.EC.DBStructure;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.XML;
using System.Xml;
using Bentley.ECObjects.Instance;
using Bentley.Exceptions;

namespace Bentley.EC.SchemaMapping
    {
    [CLSCompliant(false)]
    public class DBSchemaGenerator
        {
        #region  const preamble

        private const String DEFAULT_NAMESPACE_PREFIX = "db";
        /// <summary>
        /// Application and version stamped on every generated schema map; together with the schema
        /// full name they name the mapping entry in MappingManager.
        /// </summary>
        private static string DEFAULT_APPLICATION = "SampleApplication";
        private static string DEFAULT_VERSION = "1.0";

        #endregion

        #region Member Declarations
        /// <summary>
        /// Both objects stay null until the Schema or SchemaMap getter first generates them, and
        /// once set they are never rebuilt, so assigning Database afterwards does not change them.
        /// </summary>
        ECSchemaMap ecSchemaMap;
        ECSchema ecSchema;
        DatabaseCollection database;
        string schemaName;
        /// <summary>
        /// Consulted by ExistClassValidation only on a name collision; when null, an existing class
        /// is always kept and the new one dropped.
        /// </summary>
        OverwiteExistingClass m_overwriteExistingClass;
        #endregion

        #region Constructors
        /// <summary>
        /// This protected constructor is only needed for serialization purposes.
        /// </summary>
        protected DBSchemaGenerator ()
            {
            }
        /// <summary>
        /// DBSchemaGenerator
        /// </summary>
        public DBSchemaGenerator (DatabaseCollection database, string schemaName)
            {
            // A null collection becomes an empty one, so a later read of Schema still yields an
            // empty schema rather than null.
            if (null == database)
                this.database = new DatabaseCollection ();
            else
                this.database = database;

            // An invalid name fails here at construction, before any generation work is done.
            if (false == ECNameValidation.IsValid (schemaName))
                throw ThrowingPolicy.Apply (new Exception (String.Format (LocalizedStrings.SchemaNameIsNotValid, schemaName)));

            this.schemaName = schemaName;
            }
        #endregion

        public IECSchema Schema
            {
            get
                {
                // The database check matters for the protected constructor, which leaves database
                // null; the getter then returns null and both Save methods return without doing
                // anything.
                if (null == this.ecSchema && null != database)
                    GenerateSchemaAndMapping ();

                return this.ecSchema;
                }
            }
        public ECSchemaMap SchemaMap
            {
            get
                {
                if (null == this.ecSchemaMap && null != database)
                    GenerateSchemaAndMapping ();

                return this.ecSchemaMap;
                }
            }

        public DatabaseCollection Database
            {
            get { return database; }
            set { database = value; }
            }

        /// <summary>
        /// Sets the delegate.
        /// </summary>
        public OverwiteExistingClass OverwiteExistingClassDelegate
            {
            // Must be set before the first read of Schema or SchemaMap to take effect, since
            // collisions are resolved only during generation.
            set { m_overwriteExistingClass = value; }
            }

        #region GenerateSchemaAndMapping area

        /// <summary>
        /// Generates schema class and mapping from database object
        /// </summary>

        private void GenerateSchemaAndMapping ()
            {
            this.schemaName = NameValidation (this.schemaName);

            if (false == ECNameValidation.IsValid (this.schemaName))
                throw ThrowingPolicy.Apply (new Exception (String.Format (LocalizedStrings.InvalidSchemaName, schemaName)));


            // Assigned before the table loops so that ExistClassValidation, which reads the Schema
            // property, sees this in-progress schema instead of starting a second generation.
            ecSchema = new ECSchema(this.schemaName, 1, 0, DBSchemaGenerator.DEFAULT_NAMESPACE_PREFIX);
            ecSchema.DisplayLabel = this.schemaName;

            ecSchemaMap = new ECSchemaMap(ecSchema.FullName);
            ecSchemaMap.Application = DBSchemaGenerator.DEFAULT_APPLICATION;
            ecSchemaMap.Version = DBSchemaGenerator.DEFAULT_VERSION;

            #region making classes
            ECClass ecClass;
            ECClassMap ecClassMap;

            // Classes from every database go into one schema, so tables with the same name in two
            // databases collide and go through ExistClassValidation.
            foreach (Database dbase in database)
                {
                foreach (Table table in dbase.Tables)
                    {
                    //Get Validated
                    String validatedClassName = DBSchemaGenerator.NameValidation (table.Name);

                    ecClass = new ECClass(validatedClassName);
                    // The label keeps the raw table name when the class name had to be encoded.
                    ecClass.DisplayLabel = table.Name;
                    //MappingClass
                    ecClassMap =
                        new ECClassMap(ecClass.Name, ecSchema.Name);
                    ecClassMap.DatabaseName = dbase.Name;
                    ecClassMap.Tables.Add(table.Name);

                    // The instance ID is the single column chosen by FindInstanceIdColumns.
                    ecClassMap.Instance.ID.Columns.Fill(FindInstanceIdColumns(table));

                    ecClassMap.State = States.Active;
                    ecClassMap.SchemaName = ecSchema.FullName;

                    // The class map is built before this check; when an existing class is kept,
                    // both the new class and this map are discarded.
                    if (!ExistClassValidation(validatedClassName, ecClassMap.FullName))
                        {
                        // Create Properties from columns
                        String validatedPropertyName;
                        ECProperty ecProperty;
                        ECPropertyMap propertyMap;
                        TableColumn tableColumn;

                        foreach (Column column in table.Columns)
                            {
                            validatedPropertyName = DBSchemaGenerator.NameValidation(column.Name);

                            //Add Property
                            ecProperty = new ECProperty(validatedPropertyName, TypeConverter(column.Type));
                            ecProperty.DisplayLabel = column.Name;
                            ecProperty.Description = column.Description;

                            //MappingProperty
                            propertyMap = new ECPropertyMap (ecProperty.Name);
                            tableColumn = new TableColumn(table.Name, column.Name);
                            propertyMap.Columns.Add(tableColumn);
                            propertyMap.State = States.Active;
                            // Every generated property map is marked read-only.
                            propertyMap.IsReadOnly = true;

                            ecClass.Add (ecProperty);
                            ecClassMap.PropertyMaps.Add (propertyMap);
                            }

                        // Add to collections
                        ecSchema.AddClass(ecClass);
                        ecSchemaMap.ClassMaps.Add (ecClassMap);
                        }
                    }
                // Runs once per database, and each run walks all databases. Foreign keys whose
                // tables have no class yet are skipped and picked up by a later run. Keys already
                // added meet their earlier class by name in ExistClassValidation.
                AddRelationsToSchemaAndMapping ();
                }
            #endregion
            }
        #region AddRelations
        /// <summary>
        /// Foreign Keys are added as links
        /// </summary>
        private void AddRelationsToSchemaAndMapping ()
            {
            #region making relations
            //Create from Key and Column Object
            IECClass sourceECClass;
            IECClass targetECClass;
            ECRelationshipClass ecRelationship;
            ECRelationshipMap ecRelationshipMap;
            foreach (Database dbase in database)
                {
                foreach (Table table in dbase.Tables)
                    {
                    foreach (ForeignKey fk in table.ForeignKeys)
                        {
                        // Lookup uses the class names generated from the table names.
                        sourceECClass = ecSchema.GetClass(DBSchemaGenerator.NameValidation(fk.ParentTable.Name));
                        // The parent (referenced) table becomes the source and the table holding
                        // the key becomes the target; if either table produced no class, the key
                        // is ignored.
                        targetECClass = ecSchema.GetClass(DBSchemaGenerator.NameValidation(fk.Table.Name));
                        if (null != targetECClass && null != sourceECClass)
                            {
                            // The relationship class takes the foreign key name as is, without
                            // passing it through NameValidation.
                            ecRelationship = new ECRelationshipClass (fk.Name);

                            ecRelationship.Strength = StrengthType.Referencing;
                            ecRelationship.StrengthDirection = RelatedInstanceDirection.Forward;
                            ecRelationship.Source.AddClass (sourceECClass);
                            ecRelationship.Target.AddClass (targetECClass);

                            ecRelationshipMap = new ECRelationshipMap(ecRelationship.Name);
                            // Source key columns come from the parent table and target key columns
                            // from the referencing table, each in the foreign key's column order.
                            foreach (Column column in fk.ParentColumns)
                                {
                                ecRelationshipMap.SourceKey.Add(new TableColumn(fk.ParentTable.Name, column.Name));
                                }
                            foreach (Column column in fk.Columns)
                                {
                                ecRelationshipMap.TargetKey.Add(new TableColumn(fk.Table.Name, column.Name));
                                }
                            ecRelationshipMap.SchemaName = ecSchema.FullName;
                            ecRelationshipMap.StoringType = RelationshipStoringTypes.FOREIGN_KEY;
                            ecRelationshipMap.DatabaseName = dbase.Name;
                            ecRelationshipMap.State = States.Active;
                            ecRelationshipMap.Tables.Add (table.Name);

                            if (!ExistClassValidation(fk.Name, ecRelationshipMap.FullName))
                                {
                                ecSchema.AddClass(ecRelationship);
                                ecSchemaMap.ClassMaps.Add(ecRelationshipMap);
                                }
                            }
                        }
                    }
                }
            #endregion
            }
        #endregion AddRelations
        #endregion
        /// <summary>
        /// Returns exactly one column. It takes the first primary-key column if there is one.
        /// Otherwise it takes the first column whose name ends in ID but not GUID, compared
        /// case-sensitively: CustomerID qualifies, while RowGUID and CustomerId do not. Failing
        /// both, it takes the table's first column, which requires the table to have at least one
        /// column.
        /// </summary>
        private static List<TableColumn> FindInstanceIdColumns(Table table)
            {
            List<TableColumn> idCols = new List<TableColumn>(1);

            if (null != table.PrimaryKey)
                {
                List<string> colNames = table.PrimaryKey.Columns.Names;

                foreach (string colName in colNames)
                    {
                    idCols.Add(new TableColumn(table.Name, colName));
                    // Returning inside the loop keeps only the first key column, so a composite
                    // key (A, B) maps to A alone; a key with no columns falls through to the name
                    // search.
                    return idCols;
                    }
                }
            String[] fieldNames = table.Columns.Names.ToArray();

            foreach (string fieldName in fieldNames)
                {
                if (fieldName.EndsWith("ID", StringComparison.Ordinal)
                    && !fieldName.EndsWith("GUID", StringComparison.Ordinal))
                    {
                    idCols.Add(new TableColumn(table.Name, fieldName));
                    return idCols;
                    }
                }
            idCols.Add(new TableColumn(table.Name, table.Columns[0].Name));
            return idCols;
            }

        /// <summary>
        /// Valid names pass through unchanged; others are encoded in place by ECNameValidation,
        /// which is why a generated name and its display label can differ.
        /// </summary>
        private static string NameValidation(string name)
            {
            if (ECNameValidation.IsValid(name))
                return name;

            ECNameValidation.EncodeToValidName (ref name);

            return (name);
            }

        /// <summary>
        /// Returns true when the caller must skip adding the new class. With no existing class the
        /// result is false. If an existing class is found and the delegate returns true, that class
        /// and its map under mappingClassName are removed, and the result is also false, so the
        /// caller adds the replacement. In every other case the result is true.
        /// </summary>
        private bool ExistClassValidation(string className, string mappingClassName)
            {
            IECClass existecclass = Schema[className];

            if (null == existecclass)
                return false;

            if (null != m_overwriteExistingClass)
                {
                bool overwrite = this.m_overwriteExistingClass(className, Schema);

                if (overwrite)
                    {
                    this.Schema.RemoveClass(existecclass);

                    //remove it from mapping also
                    if(null != SchemaMap.ClassMaps[mappingClassName])
                        SchemaMap.ClassMaps.Remove (mappingClassName);

                    return false;
                    }
                }

            return true;
            }

        /// <summary>
        /// Maps the column's DbTypeStr name to an EC primitive type. Currency, Guid and any
        /// unlisted name, such as Byte or UInt32, become string, and Decimal and Single become
        /// double.
        /// </summary>
        private static IECType TypeConverter(ColumnType type)
            {
            switch (type.DbTypeStr)
                {
                case "String":
                case "StringFixedLength":
                case "AnsiString":
                case "Currency":
                case "Guid":
                    {
                    return Bentley.ECObjects.ECObjects.StringType;
                    }
                case "Double":
                case "Decimal":
                case "Single":
                    {
                    return Bentley.ECObjects.ECObjects.DoubleType;
                    }
                case "SByte":
                case "Int16":
                case "Int32":
                    {
                    return Bentley.ECObjects.ECObjects.IntegerType;
                    }
                case "Int64":
                    {
                    return Bentley.ECObjects.ECObjects.LongType;
                    }
                case "DateTime":
                    {
                    return Bentley.ECObjects.ECObjects.DateTimeType;
                    }
                case "Boolean":
                    {
                    return Bentley.ECObjects.ECObjects.BooleanType;
                    }
                case "Binary":
                    {
                    return Bentley.ECObjects.ECObjects.BinaryType;
                    }
                default:
                    return Bentley.ECObjects.ECObjects.StringType;
                }
            }

        public void SaveSchemaByDefaultPath ()
            {
            // Reading Schema here triggers generation if it has not happened yet.
            if (null == this.Schema)
                return;

            // ECSCHEMA_PATH must be set, and only its last semicolon-separated entry is used.
            String schemaPath = System.Environment.GetEnvironmentVariable("ECSCHEMA_PATH");
            if (null == schemaPath)
                {
                throw ThrowingPolicy.Apply (new Exception(string.Format (LocalizedStrings.VariableIsnTSet, "ECSCHEMA_PATH")));
                }
            // For C:\a;D:\b this yields D:\b; with no semicolon, LastIndexOf returns -1, the start
            // index becomes 0 and the whole value is kept.
            String comparePath = schemaPath.Substring(schemaPath.LastIndexOf(';') + 1);

            ECSchemaXmlStringWriter schemaWriter = new ECSchemaXmlStringWriter ();

            // A null encoding makes XmlTextWriter write UTF-8; the file is named after the schema
            // full name and replaces any existing file of that name.
            XmlTextWriter xmlFile = new XmlTextWriter (comparePath + @"\" + this.Schema.FullName + ".ecschema.xml", null);       //use utf-8

            schemaWriter.Serialize (xmlFile, this.Schema, true);

            xmlFile.Close ();
            }

        public void SaveMappingByDefaultPath ()
            {
            if (null == SchemaMap)
                return;

            // Creates the entry for this schema, application and version only when it is missing,
            // so repeated saves reuse it.
            if (!MappingManager.Instance.MappingExists (SchemaMap.ECSchemaFullName, SchemaMap.Application, SchemaMap.Version))
                MappingManager.Instance.CreateMapping (SchemaMap.ECSchemaFullName, SchemaMap.Application, SchemaMap.Version);

            MappingManager.Instance.SaveMapping (SchemaMap, Database);
            }

        /// <summary>
        /// Return true to replace the existing class named ecClassName in ecSchema, or false to
        /// keep it and drop the newly generated one.
        /// </summary>
        public delegate bool OverwiteExistingClass (string ecClassName, IECSchema ecSchema);

        }

    }
