using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Globalization;
using Bentley.ECObjects.DataAccess;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects;
using Bentley.ECObjects.UI;
using Bentley.Collections.Generic;

using CrystalDecisions.Shared;
using CrystalDecisions.CrystalReports.Engine;
namespace Bentley.EC.Reporting.CrystalReports
    {
    /// <summary>
    /// This class provides services to make it easier to create datasets from a set of ECInstances against an auto-generated dataset.
    /// It provides access to the details of the
    /// Crystal Report, on which the dynamic data set is based.
    /// </summary>
	public class CrystalReportDataServices
	    {
	    #region private fields, constants
	    internal const string TABLE_ID = "ID";
	    internal const string RELATED_ID = "instanceID";
	    private static CrystalReportDataServices m_instance;
	    #endregion

	    #region constructor
	    private CrystalReportDataServices()
		{
		}

	    #endregion

	    #region public facing methods
	    /// <summary>
	    /// To access all methods for EC Data Services
	    /// </summary>
	    public static CrystalReportDataServices Instance
		{
		get
		    {
		    // Created on first use without locking, so the first call from two threads at once may
		    // build two instances.
		    if (m_instance == null)
			{
			m_instance = new CrystalReportDataServices();
			}
		    return m_instance;
		    }
		}

	    /// <summary>
	    /// Maps the given list of classes to the names of the table in the report, for those classes that a mapping
	    /// can be found with no ambiguity (i.e the class name matches the table name in the report, or matches a base type)
	    /// This is one of two steps to refining the dataset to only selected data/columns, since the incoming data-sets contains all data
	    /// </summary>
	    /// <param name="classes">Available classes coming into the dataset</param>
	    /// <param name="tableNames">Available tables from the report</param>
	    /// <returns>Map of class name to table name for those tables in the dataset that can be mapped to a table in the report</returns>
	    public Dictionary<string, string> MapTypesToTables(IECClass[] classes, IList<string> tableNames)
		{
		Dictionary<string, string> returnMap = new Dictionary<string, string>();

		for (int i = 0; i < classes.Length; i++)
		    {
		    for (int j = 0; j < tableNames.Count; j++)
			{
			// The first table matching the class or any of its base classes wins, so the order of
			// tableNames decides ties.
			if (this.checkForBaseClass(classes[i], tableNames[j]))
			    {
			    // Add throws if the same class name occurs twice in classes; GetUniqueTypes gives
			    // each class once.
			    returnMap.Add(classes[i].Name, tableNames[j]);
			    break;
			    }
			}
		    }
		return returnMap;
		}

	    /// <summary>
	    /// Gets an array of the distinct classes in the list of ecInstances provided.
	    /// </summary>
	    /// <param name="instances">The read result set from the server</param>
	    /// <returns>The distinct list of ECClasses in the instances</returns>
	    public static IECClass[] GetUniqueTypes(IList<IECInstance> instances)
		{
		IList<IECClass> IECClasses = new List<IECClass>();
		IECRelationshipInstance relInst;
		foreach (IECInstance ecInstance in instances)
		    {
		    relInst = ecInstance as IECRelationshipInstance;
		    if (relInst != null)
			{
			// A relationship contributes the classes of its two ends instead of its own class,
			// because only end instances become rows.
			if (!IECClasses.Contains(relInst.Source.ClassDefinition))
			    {
			    IECClasses.Add(relInst.Source.ClassDefinition);
			    }
			if (!IECClasses.Contains(relInst.Target.ClassDefinition))
			    {
			    IECClasses.Add(relInst.Target.ClassDefinition);
			    }
			}
		    else if (!IECClasses.Contains(ecInstance.ClassDefinition))
			{
			IECClasses.Add(ecInstance.ClassDefinition);
			}
		    }
		IECClass[] types = new IECClass[IECClasses.Count];
		IECClasses.CopyTo(types, 0);
		return types;
		}
	    /// <summary>
	    /// Provides a data set by inserting the ecInstance properties as
	    /// columns into a table belonging to the given data set. Table Name is
	    /// the same as class name using which the instance is returned. This method
	    /// should be called for every read call that returns ecInstances
	    /// </summary>
	    /// <param name="results">Instances to insert</param>
	    /// <param name="tableNames">Names of the tables to create</param>
	    /// <param name="columns">Columns to create, or all properties if none are given</param>
	    /// <returns></returns>
	    public DataSet GetSelectedAsDataSet(IList<IECInstance> results, IList<string> tableNames, StringCollection columns)
		{
		// Returns null, not an empty data set, when there is nothing to insert or nowhere to put
		// it.
		if ((results == null) || (results.Count == 0) ||
		    (tableNames == null) || (tableNames.Count == 0))
		    {
		    return (null);
		    }

		DataSet returnSet = new DataSet();
		returnSet.Locale = CultureInfo.CurrentCulture;

		DataTableCollection tables = returnSet.Tables;
		tables.AddRange(getTables(tableNames));
		Dictionary<string, string> map = this.MapTypesToTables(GetUniqueTypes(results), tableNames);
		if ((columns == null) || (columns.Count == 0))
		    {
		    populateDataTables(ref tables, results, map, null);
		    }
		else
		    {
		    populateDataTables(ref tables, results, map, columns);
		    }
		return (returnSet);
		}

	    /// <summary>
	    /// Provides a data set by inserting the ecInstance properties as
	    /// columns into a table belonging to the given data set. Table Name is
	    /// the same as class name using which the instance is returned. This method
	    /// should be called for every read call that returns ecInstances
	    /// </summary>
	    /// <param name="results">Instances to insert</param>
	    /// <param name="rpt">Report whose tables and fields define the data set</param>
	    /// <returns></returns>
	    public DataSet GetAllAsDataSet(IList<IECInstance> results, ReportDocument rpt)
		{
		DataSet returnSet = new DataSet();
		returnSet.Locale = CultureInfo.CurrentCulture;
		PrepareDataSet(rpt, ref returnSet);
		// With no results the data set still holds every report table with its columns, so the
		// report can open empty.
		if ((results == null) || (results.Count == 0))
		    {
		    return (returnSet);
		    }
		IList<string> tableNames = GetTableNames(rpt);
		Dictionary<string, string> map = this.MapTypesToTables(GetUniqueTypes(results), tableNames);
		DataTableCollection tables = returnSet.Tables;
		populateDataTables(ref tables, results, map, null);
		return (returnSet);
		}


	    private static string[] GetTableNames(ReportDocument rptDocument)
		{
		string[] returnArray = new string[rptDocument.Database.Tables.Count];
		for (int i = 0 ; i < returnArray.Length ; ++i)
		    {
		    returnArray[i] = rptDocument.Database.Tables[i].Name;
		    }
		return (returnArray);
		}

	    private static string[] GetTableFields(ReportDocument rptDocument, string tableName)
		{
		string[] returnArray = new string[rptDocument.Database.Tables[tableName].Fields.Count];
		for (int i = 0 ; i < returnArray.Length ; ++i)
		    {
		    returnArray[i] = rptDocument.Database.Tables[tableName].Fields[i].Name;
		    }
		return (returnArray);
		}

	    private static void PrepareDataSet(ReportDocument rpt, ref DataSet dataSet)
		{
		IList<string> tableNames = GetTableNames(rpt);

		DataTableCollection tables = dataSet.Tables;
		tables.AddRange(getTables(tableNames));
		StringCollection fields = null;
		for (int tableIndex = 0 ; tableIndex < dataSet.Tables.Count ; ++tableIndex)
		    {
		    DataTable currentTable = dataSet.Tables[tableIndex];
		    // Tables are new here and always empty, so every report table gets the report's field
		    // names plus the two ID columns.
		    if (currentTable.Columns.Count == 0)
			{
			fields = new StringCollection();
			fields.AddRange(GetTableFields(rpt, currentTable.TableName));
			AddColumnsInTable(ref currentTable, null, fields);
			}
		    }
		}

	    private static DataTable[] getTables(IList<String> tableNames)
		{
		DataTable[] dt = new DataTable[tableNames.Count];
		for (int i = 0; i < tableNames.Count; i++)
		    {
		    dt[i] = new DataTable(tableNames[i]);
		    dt[i].Locale = CultureInfo.CurrentCulture;
		    }
		return dt;
		}

	    /// <summary>
	    /// Goes through the base classes if any to find the name incase a class is not found
	    /// </summary>
	    /// <param name="ecclass">Class to search on</param>
	    /// <param name="name">name to check for</param>
	    /// <returns></returns>
	    private bool checkForBaseClass(IECClass ecclass, string name)
		{
		if (String.Compare(ecclass.Name, name, StringComparison.OrdinalIgnoreCase) == 0)
		    {
		    return (true);
		    }
		if (ecclass.BaseClasses != null)
		    {
		    foreach (IECClass upperClass in ecclass.BaseClasses)
			{
			if (checkForBaseClass(upperClass, name))
			    {
			    return (true);
			    }
			}
		    }
		return (false);
		}

	    private static void getRow(IECInstance instance, DataColumnCollection columns, ref DataRow r)
		{
		foreach (DataColumn dc in columns)
		    {
		    // Properties the class lacks, null values and arrays are left out, so those cells stay
		    // DBNull.
		    if (instance.ClassDefinition[dc.ColumnName] != null)
			{
			if (!instance[dc.ColumnName].IsNull)
			    {
			    if (instance[dc.ColumnName].IsArray == false)
				{
				r[dc.ColumnName] = ECMultiInstancePropertyAdapter.GetDefaultDisplayString(instance[dc.ColumnName]);
				}
			    }
			}
		    }
		}

	    private static void populateDataTables(ref DataTableCollection tables,
	IList<IECInstance> results, Dictionary<string, string> map, StringCollection columns)
		{
		DataTable theTable = null;
		IECRelationshipInstance theRel;
		foreach (IECInstance inst in results)
		    {
		    theRel = inst as IECRelationshipInstance;
		    if (theRel != null)
			{
			if (map.ContainsKey(theRel.Source.ClassDefinition.Name) &&
				map.ContainsKey(theRel.Target.ClassDefinition.Name))
			    {
			    theTable = tables[map[theRel.Source.ClassDefinition.Name]];
			    // Columns are built only from the first instance that reaches an empty table;
			    // later instances fill only the columns that exist.
			    if (theTable.Columns.Count == 0)
				{
				AddColumnsInTable(ref theTable, theRel.Source, columns);
				}

			    // Each relationship adds one row for its source and one for its target, both
			    // carrying the relationship's ID as the related ID so the report can link them.
			    AddRowInTable(ref theTable, theRel.Source, theRel.Source.InstanceId, theRel.InstanceId);

			    theTable = tables[map[theRel.Target.ClassDefinition.Name]];
			    if (theTable.Columns.Count == 0)
				{
				AddColumnsInTable(ref theTable, theRel.Target, columns);
				}

			    AddRowInTable(ref theTable, theRel.Target, theRel.Target.InstanceId, theRel.InstanceId);
			    }
			else
			    {
			    // A relationship is dropped unless both of its ends map to report tables.
			    continue;
			    }
			}
		    else
			{
			if (map.ContainsKey(inst.ClassDefinition.Name) == false)
			    {
			    continue;
			    }
			theTable = tables[map[inst.ClassDefinition.Name]];
			if (theTable.Columns.Count == 0)
			    {
			    AddColumnsInTable(ref theTable, inst, columns);
			    }
			// The class name is appended to the instance ID so that instances of different classes
			// sharing an ID stay distinct in a table mapped from several classes.
			AddRowInTable(ref theTable, inst, inst.InstanceId + inst.ClassDefinition.Name, string.Empty);
			}
		    }
		}

	    /// <summary>
	    /// Adds a row to the specified data table based on the provided instance
	    /// </summary>
	    /// <param name="table">Table to add a row to</param>
	    /// <param name="ecInstance">ECInstance whose column values provide the values of the new row</param>
	    /// <param name="tableID">The value corresponding to the ID field of the tabe</param>
	    /// <param name="relatedID">The value corresponding to the ID field of the related instance</param>
	    /// <returns>bool indicating whether the operation was successful</returns>
	    private static bool AddRowInTable(ref DataTable table, IECInstance ecInstance, string tableID, string relatedID)
		{
		// A row without an ID cannot be keyed, so it is skipped and false is returned.
		if ((tableID == null) || (tableID.Length <= 0))
		    {
		    return (false);
		    }
		DataRow r = table.NewRow();
		getRow(ecInstance, table.Columns, ref r);

		// The ID columns must already exist; AddColumnsInTable always adds them before any row is
		// added.
		r[RELATED_ID] = relatedID;
		r[TABLE_ID] = tableID;
		if (relatedID.Length == 0)
		    {
		    // A plain instance has an empty related ID, so duplicates are found by ID alone and
		    // the same instance read twice adds one row.
		    if (table.Select(TABLE_ID + "='" + tableID.Replace("'", "''") + "'").GetLength(0) == 0)
			{
			table.Rows.Add(r);
			}
		    }
		else
		    {
		    // Relationship ends are keyed on the pair (ID, related ID), so one instance can appear
		    // once for each relationship it takes part in.
		    if (!table.Rows.Contains(new object[] { tableID, relatedID }))
			table.Rows.Add(r);
		    }
		return (true);
		}

	    /// <summary>
	    /// Adds the provided columns to the specifed Table
	    /// </summary>
	    /// <param name="table">Table to add columns to</param>
	    /// <param name="ecInstance">Instance whose properties are added when no columns are given</param>
	    /// <param name="columns">List of columns to add</param>
	    /// <returns>bool indicating whether the columns were added</returns>
	    private static bool AddColumnsInTable(ref DataTable table, IECInstance ecInstance, StringCollection columns)
		{
		if (columns == null)
		    {
		    table.Columns.AddRange(getAllPropertiesAsColumns(ecInstance));
		    }
		else
		    {
		    table.Columns.AddRange(getAsColumns(columns));
		    }
		AddIDColumns(ref table);
		return (true);
		}

	    private static bool AddIDColumns(ref DataTable table)
		{
		if (!table.Columns.Contains(TABLE_ID))
		    {
		    table.Columns.Add(new DataColumn(TABLE_ID));
		    }

		if (!table.Columns.Contains(RELATED_ID))
		    {
		    table.Columns.Add(new DataColumn(RELATED_ID));
		    }
		// The primary key of ID and related ID is what Rows.Contains in AddRowInTable looks up.
		DataColumn[] primaryKeys = new DataColumn[] { table.Columns[TABLE_ID], table.Columns[RELATED_ID] };
		table.PrimaryKey = primaryKeys;
		return (true);
		}

	    /// <summary>
	    /// Gets an array of DataColumns from the given column names.
	    /// Each name is added to the array as a DataColumn of that name.
	    /// </summary>
	    /// <param name="columns">Column names</param>
	    /// <returns>DataColumn array</returns>
	    private static DataColumn[] getAsColumns(StringCollection columns)
		{
		DataColumn[] resultCols = new DataColumn[columns.Count];
		for (int i = 0; i < columns.Count; i++)
		    {
		    resultCols[i] = new DataColumn(columns[i]);
		    }
		return (resultCols);
		}

	    /// <summary>
	    /// Gets an array of DataColumns from the property values of the instance.
	    /// </summary>
	    /// <param name="inst">Instance whose properties become columns</param>
	    /// <returns>DataColumn array</returns>
	    private static DataColumn[] getAllPropertiesAsColumns(IECInstance inst)
		{
		IList<DataColumn> arr = new List<DataColumn>();
		foreach (IECPropertyValue pv in inst)
		    {
		    // Column names use each property's access string, which is also the name getRow looks
		    // up on the class.
		    arr.Add(new DataColumn(pv.AccessString));
		    }
		DataColumn[] resultCols = new DataColumn[arr.Count];
		arr.CopyTo(resultCols, 0);
		return resultCols;
		}
	    #endregion
	    }
	}
