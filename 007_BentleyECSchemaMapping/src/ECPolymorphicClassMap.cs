using System;
using System.Collections.Specialized;
using System.Collections.Generic;

using Bentley.EC.Persistence.Mapping;
using Bentley.EC.Persistence.Query;
using Bentley.EC.DBStructure;

namespace Bentley.EC.SchemaMapping
    {
    /// <summary>
    /// Several class maps that share one database, the same tables and the same ID columns, merged
    /// into one map whose property maps cover every column of those tables.
    /// </summary>
    [CLSCompliant(false)]
    public class ECPolymorphicClassMap : ECClassMap
        {
        private readonly List<ECClassMap> m_classMaps;
        public List<ECClassMap> ClassMaps
            {
            get { return m_classMaps; }
            }

        // dictionaty with class specification columns for all sub classes (Value contains class specification expresion)
        private readonly Dictionary<string, ClassSpecificationColumn> m_classSpecificationColumns = new Dictionary<string, ClassSpecificationColumn>();

        public Dictionary<string, ClassSpecificationColumn> ClassSpecificationColumns
            {
            get { return m_classSpecificationColumns; }
            }

        /// <summary>
        /// Default constructor
        /// </summary>
        public ECPolymorphicClassMap()
            {
            }

        /// <summary>
        /// Requires at least two class maps and a database collection. The maps are assumed to
        /// share database, ID and tables as CanCreatePolymorphicMapping checks; this constructor
        /// does not check that itself.
        /// </summary>
        public ECPolymorphicClassMap(string className, List<ECClassMap> classMaps, DatabaseCollection databases)
            : base(className, classMaps != null && classMaps.Count > 0 ? classMaps[0].SchemaName : null)
            {
            // The base call runs before this check, so its own null and empty guard is what lets
            // this ArgumentException be raised instead of a NullReferenceException.
            if (classMaps == null || classMaps.Count < 2)
                    throw new ArgumentException(LocalizedStrings.ThereIsNoNeedToCreatePolymorphicMappingForLessThanTwoClassMappings);
            if (databases == null)
                    throw new ArgumentNullException("databases", LocalizedStrings.DatabasesShouldBeSpecified);

            // Copies the list, so later adds or removes on the caller's list do not change the
            // member maps.
            m_classMaps         = new List<ECClassMap>(classMaps);

            // initalize class data
            ECClassMap firstClassMap = classMaps[0];
            // Database, ID, tables and joins all come from the first map, since the maps are
            // required to share them.
            this.DatabaseName   = firstClassMap.DatabaseName;
            this.Instance.ID.AddRange(firstClassMap.Instance.ID);
            foreach (string table in firstClassMap.Tables)
                    this.Tables.Add(table);

            this.SelectStatement.InnerJoins.AddRange(firstClassMap.SelectStatement.InnerJoins);

            // add all property maps

            Database database = databases[firstClassMap.DatabaseName];
            Table table2;

            // One active property map per column of every shared table, named by the column's full
            // table and column name, whatever sub class the column belongs to.
            foreach (string tableName in firstClassMap.Tables)
                {
                table2 = database.Tables[tableName];
                foreach (Column column in table2.Columns)
                    {
                    TableColumn tableColumn = new TableColumn(table2.Name, column.Name);
                    ECPropertyMap propertyMap = new ECPropertyMap(tableColumn.FullName);
                    propertyMap.State = States.Active;
                    propertyMap.Columns.Add(tableColumn);
                    this.PropertyMaps.Add(propertyMap);
                    }
                }

            // set polymorphic specific data
            this.XData.FetchMode = XDataSupportTypes.NOT_MAPPED_ONLY;
            // Must run after m_classMaps is assigned, since it reads the member maps.
            CollectClassSpecificationColumns();
            }

        // creates a list of all class specification columns
        private void CollectClassSpecificationColumns()
            {
            foreach (ECClassMap classMap in m_classMaps)
                {
                // When two maps define the same key, the one earlier in the list wins and later
                // ones are ignored, so list order matters.
                foreach (KeyValuePair<string, ClassSpecificationColumn> kvp in classMap.ConstantColumns)
                    if (!m_classSpecificationColumns.ContainsKey(kvp.Key))
                        m_classSpecificationColumns.Add(kvp.Key, kvp.Value);
                }
            }

        /// <summary>
        /// Tells if the whole tree of the sub class maps can be combined in a polymorphic class map. The polymorphic mapping is a class map that have an ECSQL projection
        /// and interprets resulting ECInstance object in terms of ECClass object (the class from which the polymorphic ECSQL goes). <br/>
        /// The polymorphic mapping(Polymorphic ECSQL) is capable of doing casting of one ECInstance into another ECInstance.
        /// </summary>
        public static bool CanCreatePolymorphicMapping(List<ECClassMap> classMaps)
            {
            if (classMaps.Count < 2)
                return false;

            ECClassMap firstMap = classMaps[0];
            StringCollection firstMapTables = firstMap.Tables;

            // let's see if we can build polymorphic class
            //  - all tables should be the same
            //  - all instance IDs should ne the same
            foreach (ECClassMap classMap in classMaps)
                {
                // all db names shoud be the same
                if (firstMap.DatabaseName != classMap.DatabaseName)
                    return false;
                // all ID schemas should be the same
                if (firstMap.Instance.ID.Columns.Count != classMap.Instance.ID.Columns.Count)
                    return false;

                // ID columns are compared as sets, by equal count plus containment; column order
                // does not matter.
                foreach (TableColumn idColumn in firstMap.Instance.ID.Columns)
                    if (!classMap.Instance.ID.Columns.Contains(idColumn))
                        return false;

                // table names should be the same

                if (firstMapTables.Count != classMap.Tables.Count)
                    return false;

                // Tables are compared the same way, by count and containment, ignoring order. The
                // loop also visits the first map, which always passes.
                foreach (string tableName in classMap.Tables)
                    if (!firstMapTables.Contains(tableName))
                        return false;
                }
            return true;
            }
        }
    }
