using System;
using System.Collections.Generic;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Relationship;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence.Operators;
using Bentley.EC.DBStructure;


namespace Bentley.EC.SchemaMapping
{
    /// <summary>
    /// Deactivates invalid mappings
    /// </summary>
    [System.CLSCompliant(false)]
    public class MappingActualizer
    {
        private readonly ECSchemaMap m_schemaMap;
        private readonly MappingValidator m_mappingValidator;
        private readonly DatabaseCollection m_databases;


        /// <summary>
        /// This will be called when property mapping is deactivated when no DB connectivity is available.
        /// </summary>
        public event DeactivatePropertyMapping OnDeactivatePropertyMapping;
        /// <summary>
        /// This will be called when class mapping is deactivated when no DB connectivity is available.
        /// </summary>
        public event DeactivateClassMapping OnDeactivateClassMapping;
        /// <summary>
        /// This event will be called at start of <c>DeactivateInvalidMappings()</c> method
        /// </summary>
        public event EventHandler OnValidationStarted;
        /// <summary>
        /// This event will be called at end of <c>DeactivateInvalidMappings()</c> method
        /// </summary>
        public event EventHandler OnValidationFinished;
        /// <summary>
        /// This event will be called before invalid mapping will be deactivated
        /// </summary>
        public event EventHandler OnDeactivationStarted;
        /// <summary>
        /// This event will be called after all invalid mapping was deactivated
        /// </summary>
        public event EventHandler OnDeactivationFinished;

        /// <summary>
        /// This delegate will be used when reporting that class mapping is deactivated
        /// </summary>
        /// <param name="classMap">Deactivated class map</param>
        public delegate void DeactivateClassMapping(ECClassMap classMap);

        /// <summary>
        /// This delegate will be used when reporting that class map is deactivated
        /// </summary>
        /// <param name="classMap">Parent class map</param>
        /// <param name="propertyMap">Deactivated property map</param>
        public delegate void DeactivatePropertyMapping(ECClassMap classMap, ECPropertyMap propertyMap);



        public MappingActualizer(DatabaseCollection databases, ECSchemaMap schemaMap)
        {
            m_databases = databases;
            m_schemaMap = schemaMap;
            m_mappingValidator = new MappingValidator(databases, schemaMap);
        }
        
        /// <summary>
        /// Refresh database structure (remove tables and columns that are not exist in database)
        /// </summary>
        /// <remarks>
        /// It's better to block tables and column mappings in UI this moment, in other case undo/redo may have strange behaviour
        /// </remarks>
        public void RefreshDatabaseStructure(GetActualTableNames getActualTableNamesDelegate)
        {
            foreach (Database db in m_databases)
            {
                // Databases without a connection string cannot be queried and keep their stored
                // structure unchanged.
                if (!string.IsNullOrEmpty(db.ConnectionString))
                {
                    DBSchemaProvider provider =  new DBSchemaProvider(db.ConnectionString);

                    //Remove non-existence tables from model
                    List<string> tablesToRemove = new List<string>();
                    foreach (Table table in db.Tables)
                    {
                        // The delegate receives the stored name and name pattern and returns the
                        // live table names to check; every returned name is loaded and compared
                        // against this one stored table.
                        string[] actualTablesNames = getActualTableNamesDelegate(null, table.Name, table.NamePattern);
                        foreach (string actualTableName in actualTablesNames)
                        {
                            // A null result means the table no longer exists, so the stored table
                            // is queued for removal and its remaining actual names are not
                            // checked.
                            Table currentTable = provider.LoadTable(actualTableName, true);
                            if (currentTable == null)
                            {
                                tablesToRemove.Add(table.Name);
                                break;
                            }

                            //Remove not existent columns
                            List<string> columnsToRemove = new List<string>();
                            // Names to remove are collected first because removing from
                            // table.Columns while enumerating it would invalidate the enumerator.
                            foreach (Column column in table.Columns)
                            {
                                if (!currentTable.Columns.Contains(column.Name))
                                {
                                    columnsToRemove.Add(column.Name);
                                }
                            }
                            foreach (string storedColumn in columnsToRemove)
                            {
                                table.Columns.Remove(storedColumn);
                            }

                            //Append new columns to model
                            foreach (Column column in currentTable.Columns)
                            {
                                // New columns are added by name only; no type or other details are
                                // copied from the live column.
                                if (!table.Columns.Contains(column.Name))
                                {
                                    // Columns are reconciled against every actual name returned,
                                    // so with a pattern the stored list ends up as the union of
                                    // the live tables' columns, minus those missing from an
                                    // earlier table.
                                    Column columnToAppend = new Column(column.Name);
                                    table.Columns.Add(columnToAppend);
                                }
                            }
                        }
                    }

                    // Tables are removed after the loop because db.Tables is being enumerated
                    // above.
                    foreach (string tableToRemove in tablesToRemove)
                    {
                        db.Tables.Remove(tableToRemove);
                    }
                }
            }
        }

        /// <summary>
        /// Deactive broken mapping if database connectivity is not available.
        /// </summary>
        public void DeactivateInvalidMappings()
        {
            // Events are raised in order: validation started, validation finished, deactivation
            // started, then per-mapping events, then deactivation finished.
            if (OnValidationStarted != null)
            {
                OnValidationStarted(this, null);
            }

            // Keys are fully qualified class names; each value lists the broken class map or
            // property maps found for that class.
            Dictionary<string, List<ValidationResult>> brokenMappings = m_mappingValidator.ValidateMapping();

            if (OnValidationFinished !=null )
            {
                OnValidationFinished(this, null);
            }

            if (OnDeactivationStarted != null)
            {
                OnDeactivationStarted(this, null);
            }

            foreach (KeyValuePair<string, List<ValidationResult>> resultPair in brokenMappings)
            {
                string fullyQualifiedClassName = resultPair.Key;

                // The key is assumed to exist in ClassMaps, since the validator was built from the
                // same schema map.
                ECClassMap classMap = m_schemaMap.ClassMaps[fullyQualifiedClassName];
                List<ValidationResult> propertyMappings = resultPair.Value;

                foreach (ValidationResult propertyMapping in propertyMappings)
                {
                    // Any broken object that is not a property map is treated as a failure of the
                    // whole class map.
                    if (!(propertyMapping.BrokenObject is ECPropertyMap))
                    {
                        // The state check makes deactivation idempotent, so the class event fires
                        // at most once per class even with several class-level results.
                        if (classMap.State != States.Inactive)
                        {
                            classMap.State = States.Inactive;

                            if (OnDeactivateClassMapping != null)
                            {
                                OnDeactivateClassMapping(classMap);
                            }
                        }
                    }
                    else
                    {
                        ECPropertyMap deactivatedPropertyMap = (ECPropertyMap) propertyMapping.BrokenObject;

                        // Properties of a class that is already inactive are left untouched and
                        // raise no event, so when a class result precedes property results only
                        // the class is reported.
                        if ((deactivatedPropertyMap.State != States.Inactive) && (classMap.State != States.Inactive))
                        {
                            deactivatedPropertyMap.State = States.Inactive;

                            if (OnDeactivatePropertyMapping != null)
                            {
                                OnDeactivatePropertyMapping(classMap, deactivatedPropertyMap);
                            }
                        }
                    }
                }
            }

            if (OnDeactivationFinished != null)
            {
                OnDeactivationFinished(this, null);
            }
        }
    }

    
}
