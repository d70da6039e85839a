using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Xml.Serialization;
using System.Data;
using System.Data.Common;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Data.SqlClient;

namespace Bentley.EC.DBStructure
{
	/// <summary>
	/// Provides database schema in the <see cref="Bentley.EC.DBStructure.Database"/> structures
	/// by reading this schema from a database using ADO.NET data providers.
	/// </summary>
	[CLSCompliant(false)]
	public class DBSchemaProvider
	{
		/// <summary>
		/// Schema result columns whose types are forced when a specialized query is read back.
		/// Lookups ignore case, so the declared type applies however the server spells the column
		/// alias.
		/// </summary>
		static readonly Dictionary<string, Type> mapSchemaColumnTypes = new Dictionary<string, Type>(16, StringComparer.OrdinalIgnoreCase);

		private DbConnection _con;
		private string _sDbType;
		private Version _dbVer;

		/// <summary>
		/// Static initialization of unified schema column types.
		/// </summary>
		static DBSchemaProvider()
		{
			// GUID columns are selected as NULL in the statements and would otherwise take
			// whatever type the reader infers for a bare NULL.
			mapSchemaColumnTypes.Add("TABLE_GUID", typeof(Guid));
			mapSchemaColumnTypes.Add("COLUMN_GUID", typeof(Guid));
			mapSchemaColumnTypes.Add("TYPE_GUID", typeof(Guid));
			// These flags are produced as 'TRUE' or 'FALSE' strings, or as bits, depending on the
			// server. Declaring them Boolean makes them read back alike.
			mapSchemaColumnTypes.Add("COLUMN_HASDEFAULT", typeof(Boolean));
			mapSchemaColumnTypes.Add("IS_NULLABLE", typeof(Boolean));
			mapSchemaColumnTypes.Add("PRIMARY_KEY", typeof(Boolean));
			mapSchemaColumnTypes.Add("UNIQUE", typeof(Boolean));
			mapSchemaColumnTypes.Add("CLUSTERED", typeof(Boolean));
			mapSchemaColumnTypes.Add("SORT_BOOKMARKS", typeof(Boolean));
			mapSchemaColumnTypes.Add("AUTO_UPDATE", typeof(Boolean));
			mapSchemaColumnTypes.Add("IS_DEFERRABLE", typeof(Boolean));
			mapSchemaColumnTypes.Add("INITIALLY_DEFERRED", typeof(Boolean));
			mapSchemaColumnTypes.Add("CHECK_OPTION", typeof(Boolean));
			mapSchemaColumnTypes.Add("IS_UPDATABLE", typeof(Boolean));
		}

		/// <summary>
		/// Constructs a new instance of <c>DbSchemaProvider</c> component with
        /// the specified database connection string.
		/// </summary>
		/// <param name="connectionString">Database connection string, that will be used for obtaining database schema.</param>
		/// <exception cref="ArgumentException"><paramref name="connectionString"/> is not valid.</exception>
		/// <exception cref="FailedToOpenConnectionException"><paramref name="connectionString"/> is valid, yet failed to connect.</exception>
		public DBSchemaProvider(string connectionString)
		{
			// Everything in the constructor, including the empty-string check, is wrapped in
			// FailedToOpenConnectionException. Callers therefore see only that exception type,
			// with the original as the inner exception.
			try
			{
				if (String.IsNullOrEmpty(connectionString))
					throw new ArgumentException(LocalizedStrings.ProvidedConnectionStringIsEmpty, "connectionString");

				// The provider is chosen from the connection string itself. The hint is removed
				// before the string is given to the connection, because the connection would not
				// accept it.
				String sProviderName = DbProviderManager.Instance.DetermineProviderName(connectionString);

				// Construct a connection object
				_con = DbProviderManager.Instance.CreateConnection(sProviderName);

				// Hint to the connection object for better overall performance
				_con.ConnectionString = DbProviderManager.Instance.RemoveHint(connectionString);
			}
			catch(Exception ex)
			{
				throw new FailedToOpenConnectionException(ex);
			}
		}

		/// <summary>
		/// Gets the type of the database the provider encapsulates.
		/// </summary>
		public string ServerType
		{
			get { return _sDbType; }
		}

		/// <summary>
		/// Gets the version of the database the provider encapsulates.
		/// </summary>
		public Version ServerVersion
		{
			get { return _dbVer; }
		}

        /// <summary>
        /// Gets the <see cref="System.Data.Common.DbConnection"/> encapsulated by the provider instance.
        /// </summary>
        public DbConnection Connection
        {
            get { return _con; }
        }

		/// <summary>
		/// Closes the underlying connection with database if the one is open.
		/// </summary>
		public void Close()
		{
			// Close never throws, so it can sit in a finally block and be called repeatedly.
			try
			{
				if (_con != null && _con.State == ConnectionState.Open)
					_con.Close();
			}
			catch
			{ // We love it when someone calls Close while it's not open...
			}
		}

		/// <summary>
		/// Occurs when the provider starts connecting to database.
		/// </summary>
		public event EventHandler OnStartedConnecting;
		/// <summary>
		/// Occurs when the provider starts reading table information.
		/// </summary>
		public event EventHandler OnFetchingTablesInformation;
		/// <summary>
		/// Occurs when the provider starts reading foreign key information.
		/// </summary>
		public event EventHandler OnFetchingForeignKeysInformation;
		/// <summary>
		/// Occurs when an item information is fetched by the provider.
		/// </summary>
		public event EventHandler OnItemFetched;
		/// <summary>
		/// Occurs when loading of the database schema is completed.
		/// </summary>
		public event EventHandler OnLoadingEnd;

		/// <summary>
		/// Represents a method that handles the OnFailure event of the <see cref="DBSchemaProvider"/> class.
		/// </summary>
		/// <param name="sender">The object that raises the event.</param>
		/// <param name="ex">An <see cref="Exception"/> object containing information about the occured error.</param>
		public delegate void LoadingFailedEvent(object sender, Exception ex);
		/// <summary>
		/// Occurs when an error happens during database schema loading.
		/// </summary>
		public event LoadingFailedEvent OnLoadingFailed;

		/// <summary>
		/// Represents a method that handles OnGot*Count events.
		/// </summary>
		/// <param name="sender">The object that raises the event.</param>
		/// <param name="count">Number of retrieved items.</param>
		public delegate void ItemCountEvent(object sender, int count);
		/// <summary>
		/// Occurs when the provider obtains the number of tables in the database.
		/// </summary>
		public event ItemCountEvent OnGotTablesCount;
		/// <summary>
		/// Occurs when the provider obtains the number of foreing keys in the database.
		/// </summary>
		public event ItemCountEvent OnGotForeignKeysCount;

		/// <summary>
		/// Represents a method that handles OnGot* events.
		/// </summary>
		/// <param name="sender">The object that raises the event.</param>
		/// <param name="name">Name of the retrieved item.</param>
		public delegate void ItemNameEvent(object sender, string name);
		/// <summary>
		/// Occurs when a table is obtained.
		/// </summary>
		[SuppressMessage("Microsoft.Design", "CA1713:EventsShouldNotHaveBeforeOrAfterPrefix")]
		public event ItemNameEvent OnGotTable;
		/// <summary>
		/// Occurs when a foreing key is obtained.
		/// </summary>
		[SuppressMessage("Microsoft.Design", "CA1713:EventsShouldNotHaveBeforeOrAfterPrefix")]
		public event ItemNameEvent OnGotForeignKey;

		/// <summary>
		/// Opens the connection to the database.
		/// </summary>
		private void OpenConnection()
		{
			// Listeners learn that a connection attempt is starting before Open can block or fail.
			if (OnStartedConnecting != null) OnStartedConnecting(this, new EventArgs());

			// A failed Open is reported through OnLoadingFailed and not rethrown, so the steps
			// below still run on an unopened connection, and any exception they throw reaches the
			// caller.
			try
			{
				// Open working connection
				_con.Open();
			}
			catch (Exception ex)
			{
				// Some DBMS (Jet, for instance) do not report error via exception; the never-fail-approach to it is to repeat event as a failure
				if (OnLoadingFailed != null) OnLoadingFailed(this, new FailedToOpenConnectionException(ex));
			}

			// Determine connection version
			_sDbType = GetDatabaseType(_con);
			// ServerVersion comes from the provider as a dotted string, and System.Version accepts
			// two to four parts. Only the first four are joined. For example, "10.50.1600.1.7"
			// becomes 10.50.1600.1.
			String[] sServerVersion = _con.ServerVersion.Split('.');
			_dbVer = new Version(String.Join(".", sServerVersion, 0, sServerVersion.Length < 4 ? sServerVersion.Length : 4));
		}

		private bool m_fillTableConstraints;
		/// <summary>
		/// Gets or sets whether this DBSchemaProvider should process PK and FK schemas or not.
		/// </summary>
		public bool FillTableConstraints	{
			get { return m_fillTableConstraints; }
			set { m_fillTableConstraints = value; }
		}

		private IList<string> m_tablesFilter;
		/// <summary>
		/// Gets or sets the list of tables to be loaded by the provider. If <c>null</c> the provider loads all tables.
		/// </summary>
		public IList<string> TablesFilter {
			get { return m_tablesFilter; }
			set { m_tablesFilter = value; }
		}

		/// <summary>
		/// Loads the database schema from the database identified by the
		/// connection string given at the initialization of the instance of
		/// <c>DbSchemaProvider</c> class.
		/// </summary>
		/// <param name="db">A <see cref="Bentley.EC.DBStructure.Database"/> object reference to be loaded.</param>
		/// <remarks>Calling this method for every loading and finally calling <see cref="Close"/> method when finished dealing with instance of <c>DbSchemaProvider</c> class is an optimized scenario.</remarks>
		public void LoadDatabase(object db)
		{
			// Untyped entry point. Any argument that is not a Database is ignored without an
			// event.
			if (!(db is Database))
				return;
			try
			{
				// A null TablesFilter loads every table the catalog lists. Otherwise only the
				// named tables are loaded, in the order given.
				if (TablesFilter == null)
					LoadDatabase(db as Database, m_fillTableConstraints);
				else
					LoadTables(db as Database, TablesFilter, m_fillTableConstraints);
			}
			catch (Exception ex)
			{
				// Every load failure is reported as FailedToOpenConnectionException through the
				// event, not thrown, and the connection is closed either way.
				if (OnLoadingFailed != null) OnLoadingFailed(this, new FailedToOpenConnectionException(ex));
			}
			finally
			{
				Close();
			}
		}

		/// <summary>
		/// Loads the database schema from the database identified by the
        /// connection string given at the initialization of the instance of
        /// <c>DbSchemaProvider</c> class.
		/// </summary>
		/// <param name="database">A <see cref="Bentley.EC.DBStructure.Database"/> object reference to be loaded.</param>
		/// <param name="fillTableConstraints">If true, provider's <see cref="OnFetchingForeignKeysInformation"/> event is fired and table column section is enriched with key descriptions.</param>
		/// <remarks>Calling this method for every loading and finally calling <see cref="Close"/> method when finished dealing with instance of <c>DbSchemaProvider</c> class is an optimized scenario.</remarks>
		public void LoadDatabase(Database database, bool fillTableConstraints)
		{
			// The target model is emptied before the connection opens, so a failed load leaves it
			// with no tables instead of stale ones.
			database.Tables.Clear();

			// Open connection
			OpenConnection();

			if (OnFetchingTablesInformation != null) OnFetchingTablesInformation(this, new EventArgs());

			// Retrieve schema object for tables
			DataTable dt = GetDatabaseSchema("Tables", new string[2]  { null, "TABLE" });
			// The count is the number of catalog rows. It can exceed the number of tables added,
			// because tables whose column query comes back empty are skipped.
			if (OnGotTablesCount != null) OnGotTablesCount(this, dt.Rows.Count);

			// Create all table objects
			dt.DefaultView.Sort = "TABLE_NAME";
			foreach (DataRowView tableDef in dt.DefaultView)
			{
				String sTableName = tableDef["TABLE_NAME"] as String;
				if (OnGotTable != null) OnGotTable(this, sTableName);

				// A null result means no column rows were found, and no OnItemFetched is raised
				// for it.
				Table table = LoadTable(sTableName, fillTableConstraints);
				if (table != null)
				{
					database.Tables.Add(table);
					// The description is set only when non-empty, so an existing default on Table
					// is not overwritten with an empty string.
					String sComment = tableDef["DESCRIPTION"] as String;
					if (sComment != null && sComment.Length > 0)
						table.Description = sComment;
					if (OnItemFetched != null) OnItemFetched(this, new EventArgs());
				}
			}

			// Foreign keys are read only after all tables exist, because LoadFKs attaches each key
			// to a table already in database.Tables.
			if (fillTableConstraints)
			{
				if (OnFetchingForeignKeysInformation != null) OnFetchingForeignKeysInformation(this, new EventArgs());

				LoadFKs(database);
			}
			if (OnLoadingEnd != null) OnLoadingEnd(this, new EventArgs());
		}

		/// <summary>
		/// Loads the selected tables from the database identified by the
		/// connection string given at the initialization of the instance of
		/// <c>DbSchemaProvider</c> class.
		/// </summary>
		/// <param name="database">A <see cref="Bentley.EC.DBStructure.Database"/> object reference with the tables to be loaded.</param>
		/// <param name="tables">The list of tables to be loaded.</param>
		/// <param name="fillTableConstraints">If true, provider's <see cref="OnFetchingForeignKeysInformation"/> event is fired and table column section is enriched with key descriptions.</param>
		/// <remarks>Calling this method for every loading and finally calling <see cref="Close"/> method when finished dealing with instance of <c>DbSchemaProvider</c> class is an optimized scenario.</remarks>
		public void LoadTables(Database database, IList<string> tables, bool fillTableConstraints)
		{
			database.Tables.Clear();

			// Open connection
			OpenConnection();

			if (OnFetchingTablesInformation != null) OnFetchingTablesInformation(this, new EventArgs());
			// Here the reported count is the number of requested names, not catalog rows. Names
			// that match no columns still count but are not added.
			if (OnGotTablesCount != null) OnGotTablesCount(this, tables.Count);

			Table table;
			foreach (string tableName in tables)
			{
				if (OnGotTable != null) OnGotTable(this, tableName);

				table = LoadTable(tableName, fillTableConstraints);
				if (table != null)
				{
					database.Tables.Add(table);
					if (OnItemFetched != null) OnItemFetched(this, new EventArgs());
				}
			}

			if (fillTableConstraints)
			{
				if (OnFetchingForeignKeysInformation != null) OnFetchingForeignKeysInformation(this, new EventArgs());

				LoadFKs(database);
			}
			if (OnLoadingEnd != null) OnLoadingEnd(this, new EventArgs());
		}

        /// <summary>
        /// Loads database's foreign key constraints.
        /// </summary>
        /// <param name="db">The <see cref="Database"/> object to fill with foreign key constraints.</param>
		private void LoadFKs(Database db)
		{
			DataTable constraints;
			try
			{
				// A failed foreign-key query skips the foreign-key step without any event. The
				// tables already loaded stay in place.
				constraints = GetDatabaseSchema("ForeignKeys", null);
			}
			catch (Exception)
			{
				return;
			}

			// fill the structure
			if (constraints == null)
				return;
			if (OnGotForeignKeysCount != null) OnGotForeignKeysCount(this, constraints.Rows.Count);

			// The sort keeps the rows of one constraint together and in column order. Columns[i]
			// and ParentColumns[i] then form the i-th column pair of the key.
			constraints.DefaultView.Sort = "FK_NAME, ORDINAL";
			foreach (DataRowView row in constraints.DefaultView)
			{
				String sForeingTableName = row["FK_TABLE_NAME"] as String;
				String sConstrName = row["FK_NAME"] as String;
				// ...Parent... here is from .NET DataSet perspective, not foreign key perspective
				String sParentTableName = row["PK_TABLE_NAME"] as String; 

				if (OnGotForeignKey != null) OnGotForeignKey(this, sConstrName);

				// Keys on tables that were not loaded, such as tables excluded by TablesFilter,
				// are skipped. Keys pointing into an unloaded parent table are still recorded by
				// name.
				if (db.Tables.Contains(sForeingTableName))
				{
					Table fkTable = db.Tables[sForeingTableName];
					// The first row of a constraint creates the key, and later rows only append
					// columns to it.
					if (!fkTable.ForeignKeys.Contains(sConstrName))
						fkTable.ForeignKeys.Add(sConstrName, sParentTableName);
					ForeignKey foreignKey = fkTable.ForeignKeys[sConstrName];
					
					String sColName = row["FK_COLUMN_NAME"] as String;
					String sParentColNname = row["PK_COLUMN_NAME"] as String;

					// Parent... again from .NET DataSet perspective, not foreign key perspective
					foreignKey.Columns.Add(sColName);
					foreignKey.ParentColumns.Add(sParentColNname);

					String sUpdRule = row["UPDATE_RULE"] as String;
					String sDelRule = row["DELETE_RULE"] as String;

					// The rules are assigned again for each row of a multi-column key. All rows of
					// one constraint come from the same constraint row, so the last assignment
					// matches the first.
					foreignKey.UpdateRule = ForeignKey.String2Rule(sUpdRule);
					foreignKey.DeleteRule = ForeignKey.String2Rule(sDelRule);

					if (OnItemFetched != null) OnItemFetched(this, new EventArgs());
				}
			}
		}

		/// <summary>
		/// Loads database's table.
		/// </summary>
		/// <param name="tableName">The name of the table to load.</param>
		/// <param name="fillTableConstraints">Whether to load keys constraints or not.</param>
		public Table LoadTable(String tableName, Boolean fillTableConstraints)
		{
			// If no connection, open it
			if (_con.State != ConnectionState.Open)
				OpenConnection();

			// load the columns of table
			DataTable columns = GetDatabaseSchema("Columns", tableName);
			// A null result comes from the OLE DB fall-back after a provider error. An empty table
			// means no visible columns, for example a wrong name or missing permissions.
			if (columns == null || columns.Rows.Count == 0)
				return null;

			// sort them by ordinal position if such column exists
			if (columns.Columns.IndexOf("ORDINAL_POSITION") >= 0)
				columns.DefaultView.Sort = "ORDINAL_POSITION";

			// and fill the structure
			Table table = new Table(tableName);
			foreach (DataRowView row in columns.DefaultView)
				table.Columns.Add(LoadColumn(row));

			// Index and primary-key information is tied to the same flag as foreign keys.
			if (fillTableConstraints)
				LoadTableIndexes(table);

			return table;
		}

		/// <summary>
		/// Fills the primary key and the unique indexes from the index catalog. Non-unique indexes
		/// are read but never stored.
		/// </summary>
		private void LoadTableIndexes(Table table)
		{
			// load indexes of table
			DataTable dt = GetDatabaseSchema("Indexes", new String[3] { null, null, table.Name });
			if (dt == null)
				return;

			// and fill the structure
			dt.DefaultView.Sort = "INDEX_NAME, ORDINAL_POSITION";
			foreach (DataRowView idxColRow in dt.DefaultView)
			{
				// Rows for columns that are not part of the loaded column list are skipped, so
				// keys never refer to columns that are absent from the model.
				String sColName = idxColRow["COLUMN_NAME"] as String;
				// if cannot find column in the loaded table (but is in the database) - just skip it
				if (!table.Columns.Contains(sColName))
					continue;

				// The primary-key check comes first. A primary-key index, which is also unique,
				// goes only into PrimaryKey and never into Indexes.
				if (Convert.ToBoolean(idxColRow["PRIMARY_KEY"]))
				{
					// ID of primary key is not given, so we use table name instead
					if (table.PrimaryKey == null)
						table.CreatePrimaryKey(table.Name + "_PK");
					// Rows arrive sorted by INDEX_NAME and then ORDINAL_POSITION, so key columns
					// are added in key order.
					table.PrimaryKey.Columns.Add(sColName);
				}
				else if (Convert.ToBoolean(idxColRow["UNIQUE"]))
				{
					// The index is created on its first column row, and later rows append columns
					// in ordinal order.
					String sIndexName = idxColRow["INDEX_NAME"] as String;
					if (!table.Indexes.Contains(sIndexName))
						table.Indexes.Add(sIndexName);
					Index index = table.Indexes[sIndexName];
					index.Unique = true;
					index.Columns.Add(sColName);
				}
			}
		}

		/// <summary>
		/// Builds one Column from a row of the Columns schema. The row must have the column names
		/// used below, or the indexer throws and the table load fails.
		/// </summary>
		private Column LoadColumn(DataRowView row)
		{
			String sColName = row["COLUMN_NAME"] as String;
			String sComment = row["DESCRIPTION"] as String;

			Column column = new Column(sColName);
			column.Description = sComment;

			// Fill the type of the column
			column.Type.DbType = GetColumnType(row.Row);

			// Fill Length
			Type type = column.Type.Type;
			// Length is considered only for string and binary columns.
			if (type == typeof(String) || type == typeof(Byte[]))
			{
				if (row["CHARACTER_MAXIMUM_LENGTH"] != DBNull.Value)
				{
					// Values of zero or below, and values at or above Int32.MaxValue, are treated
					// as unbounded and stored as 0. For example, -1 or 2147483647 gives 0, and 50
					// gives 50 for a string. A binary column with an ordinary length is left
					// unset.
					long lMaxLength = Convert.ToInt64(row["CHARACTER_MAXIMUM_LENGTH"]);
					if (lMaxLength <= 0 || lMaxLength >= Int32.MaxValue) // <= 0 means in Firebird unspecified, or "BLOB"
						column.Type.MaxLength = 0;
					else if (type == typeof(String))
						column.Type.MaxLength = (int) lMaxLength;
				}
			}

			// Fill IsNullable
			column.Nullable = Convert.ToBoolean(row["IS_NULLABLE"]);

			// Fill HasDefault
			column.HasDefault = Convert.ToBoolean(row["COLUMN_HASDEFAULT"]);

			// Fill numeric precision and scale
			if (row["NUMERIC_PRECISION"] != DBNull.Value)
				column.Type.Precision = Convert.ToInt32(row["NUMERIC_PRECISION"]);
			// Precision and scale are copied only when present. NULL leaves the Type defaults in
			// place.
			if (row["NUMERIC_SCALE"] != DBNull.Value)
				column.Type.Scale = Convert.ToInt32(row["NUMERIC_SCALE"]);

			column.AutoIncrement = GetColumnAutoincrement(row);

			return column;
		}

		/// <summary>
		/// Auto-increment is read only for SQL Server and SQL Server CE, whose statements supply
		/// IS_AUTOINCREMENT. Every other server, or a missing column, gives false.
		/// </summary>
		private bool GetColumnAutoincrement(DataRowView row)
		{
			// Fill Autoincrement
			try
			{
				switch (ServerType)
				{
					case "ORACLE":
						break;
					case "SQLSERVER":
						return  Convert.ToBoolean(row["IS_AUTOINCREMENT"]);
					case "SQLSERVERCE":
						return  Convert.ToBoolean(row["IS_AUTOINCREMENT"]);
				}
			}
			catch
			{
				// Oracle is not respecting the schema definition...
			}
			return false;
		}




		/// <summary>
		/// Detects what database we are going to connect to.
		/// </summary>
		/// <param name="con"></param>
		/// <returns>Type of SQL server somehow we are succeed detecting</returns>
		protected static String GetDatabaseType(DbConnection con)
		{
			// The server kind is decided by the connection class name, so provider assemblies that
			// are not referenced here can still be recognized.
			switch (con.GetType().Name)
			{
				case "SqlConnection":
					return "SQLSERVER";

				case "SqlCeConnection":
					return "SQLSERVERCE";

				case "OracleConnection":
					return "ORACLE";

				case "OdbcConnection":
					{
						// Substring tests are made on the upper-cased driver file name, and the
						// first match wins. Anything unrecognized becomes the generic "ODBC" kind,
						// which has no specialized statements.
						String sDriver = ((OdbcConnection)con).Driver.ToUpper();
						// Order in given if-statement list matters
						if (sDriver.IndexOf("SQLSRV") >= 0)
							return "SQLSERVER";
						else if (sDriver.IndexOf("SQLNCLI") >= 0)
							return "SQLSERVER";
						else if (sDriver.IndexOf("SQORA") >= 0)
							return "ORACLE";
						else if (sDriver.IndexOf("MSORCL") >= 0)
							return "ORACLE";
						else
							return "ODBC";
					}

				case "OleDbConnection":
					{
						// Same scheme for OLE DB provider names. An unmatched provider falls out
						// of the switch and gives an empty string.
						String sProvider = ((OleDbConnection)con).Provider.ToUpper();
						// Order in given if-statement list matters
						if (sProvider.IndexOf("JET.OLEDB") >= 0)
							return "ACCESS";
						else if (sProvider.IndexOf("SQLOLEDB") >= 0)
							return "SQLSERVER";
						else if (sProvider.IndexOf("SQLNCLI") >= 0)
							return "SQLSERVER";
						else if (sProvider.IndexOf("ORAOLEDB") >= 0)
							return "ORACLE";
						else if (sProvider.IndexOf("MSDAORA") >= 0)
							return "ORACLE";
						else if (sProvider.IndexOf("MSDASQL") >= 0)
							return "ODBC";
					}
					break;
			}
			// An empty server kind matches none of the statement switches, so every schema query
			// takes the generic fall-back.
			return String.Empty;
		}

		/// <summary>
		/// Gets schema of database container given (a kind of specific data view on data).
		/// </summary>
		private DataTable GetDatabaseSchema(String schema, params String[] criteriaColumnsValues)
		{
			Guid schemaGuid = Guid.Empty;
			String schemaCommand = null;
			// The array always has at least five slots, so every case below can fill its fixed
			// positions. It grows when more criteria are given, so criteriaColumnsValues[i] can be
			// matched with schemaColumnNames[i] without going out of range.
			String[] schemaColumnNames = new String[criteriaColumnsValues != null && criteriaColumnsValues.Length > 5 ? criteriaColumnsValues.Length : 5];

			// Get different types of schemas
			switch (schema)
			{
				case "Tables":
					schemaGuid = OleDbSchemaGuid.Tables;
					schemaCommand = GetTablesStatement();
					schemaColumnNames[0] = "TABLE_NAME";
					schemaColumnNames[1] = "TABLE_TYPE";
					break;
				case "Columns":
					schemaGuid = OleDbSchemaGuid.Columns;
					schemaCommand = GetColumnsStatement();
					schemaColumnNames[0] = "TABLE_NAME";
					schemaColumnNames[1] = "COLUMN_NAME";
					break;
				case "ConstraintColumns":
					schemaGuid = OleDbSchemaGuid.Key_Column_Usage;
					schemaCommand = GetKeyColumnUsageStatement();
					schemaColumnNames[0] = "CONSTRAINT_NAME";
					schemaColumnNames[1] = "TABLE_CATALOG";
					schemaColumnNames[2] = "TABLE_SCHEMA";
					schemaColumnNames[3] = "TABLE_NAME";
					schemaColumnNames[4] = "COLUMN_NAME";
					break;
				case "Constraints":
					schemaGuid = OleDbSchemaGuid.Table_Constraints;
					schemaCommand = GetConstraintsStatement();
					schemaColumnNames[0] = "CONSTRAINT_NAME";
					schemaColumnNames[1] = "TABLE_CATALOG";
					schemaColumnNames[2] = "TABLE_SCHEMA";
					schemaColumnNames[3] = "TABLE_NAME";
					schemaColumnNames[4] = "CONSTRAINT_TYPE";
					break;
				case "Views":
					schemaGuid = OleDbSchemaGuid.Views;
					schemaCommand = GetViewsStatement();
					schemaColumnNames[0] = "TABLE_NAME";
					break;
				case "Indexes":
					schemaGuid = OleDbSchemaGuid.Indexes;
					schemaCommand = GetIndexesStatement();
					schemaColumnNames[0] = "INDEX_NAME";
					schemaColumnNames[1] = "TYPE";
					schemaColumnNames[2] = "TABLE_NAME";
					break;
				case "PrimaryKeys":
					schemaGuid = OleDbSchemaGuid.Primary_Keys;
					break;
				case "ForeignKeys":
					schemaGuid = OleDbSchemaGuid.Foreign_Keys;
					schemaCommand = GetForeignKeysStatement();
					schemaColumnNames[0] = "FK_TABLE_NAME";
					schemaColumnNames[1] = "PK_TABLE_NAME";
					break;
			}

			// Every specialized statement is wrapped as "select * from (...) alias", so the where
			// clause added below can filter on the aliased column names, such as TABLE_NAME, and
			// not on catalog column names.
			if (schemaCommand != null)
			{
				// encapsulate in try catch clause and if fails than continue normally
				try
				{
					// Specialized queries are fastest, we have them defined for all+ major RDBMSes
					Boolean bUseParams = false;
					DbCommand selectCommand = _con.CreateCommand();
					if (criteriaColumnsValues != null) 
					{
						for (int i = 0; i < criteriaColumnsValues.Length; i++ )
						{
							// Criteria are matched to column names by position. For Tables, {
							// null, "TABLE" } adds only "TABLE_TYPE=...". A criterion with no
							// mapped column name is dropped here, but in the fall-back below it
							// still becomes a restriction.
							if (criteriaColumnsValues[i] != null && schemaColumnNames[i] != null) 
							{
								if (!bUseParams)
								{
									schemaCommand += " where ";
									bUseParams = true;	
								}
								else
								{
									schemaCommand += " and ";
								}

								schemaCommand += schemaColumnNames[i] + "=";

								// Different database systems have different parameter naming conventions. 
								// "?" is the default that works for OleDB, but SQL and Oracle do not allow ?, so we will infer the connection types.
								String strParameterName = null;
								// SqlClient and SQL Server CE bind named "@p" parameters, and
								// Oracle binds ":p" parameters. Every other connection, including
								// an ODBC or OLE DB connection to SQL Server, gets a positional
								// "?". For those, the parameters must be added in the same order
								// as the placeholders, and the loop keeps that order.
								switch(ServerType)
								{
									case "SQLSERVER":
										if (_con is SqlConnection)
										{
											strParameterName = "p" + i;
											schemaCommand += "@" + strParameterName;
										}
										break;
									case "SQLSERVERCE":
										strParameterName = "p" + i;
										schemaCommand += "@" + strParameterName;
										break;
									case "ORACLE":
										strParameterName = "p" + i;
										schemaCommand += ":" + strParameterName;
										break;
								}

								if (strParameterName == null)
								{
									schemaCommand += "?";
								}

								// Add the parameter to our command.
								DbParameter oParameter = selectCommand.CreateParameter();
								// Positional parameters are left unnamed, because only their order
								// matters.
								if (strParameterName != null) 
								{
									oParameter.ParameterName = strParameterName;
								}

								oParameter.Value = criteriaColumnsValues[i];
								selectCommand.Parameters.Add(oParameter);
							}
						}
					}

					selectCommand.CommandText = schemaCommand;
					selectCommand.CommandType = CommandType.Text;
					// The reader's schema table drives the column list of the result. Columns
					// named in mapSchemaColumnTypes are declared with the mapped type in place of
					// the reader's type. The DataTable then converts values such as 'TRUE' or
					// 'FALSE' to Boolean when rows are added, so Convert.ToBoolean on those
					// columns works the same way for every server.
					DbDataReader dr = selectCommand.ExecuteReader(CommandBehavior.SequentialAccess);
					DataTable schemaTable = dr.GetSchemaTable();
					DataTable table = new DataTable(schema);
					table.BeginInit();
					foreach (DataRow column in schemaTable.Rows)
					{
						String strColumnName = column["ColumnName"] as String;
						Type columnType = null;
						if (!DBSchemaProvider.mapSchemaColumnTypes.TryGetValue(strColumnName, out columnType))
							columnType = column["DataType"] as Type;
						table.Columns.Add(strColumnName, columnType);
					}
					table.EndInit();
					table.BeginLoadData();
					while (dr.Read())
					{
						Object[] values = new Object[dr.FieldCount];
						// A row is copied only when GetValues reports at least one value. All
						// fields are copied in reader order, which matches the column order built
						// above.
						if (dr.GetValues(values) > 0)
							table.Rows.Add(values);
					}
					table.EndLoadData();
					dr.Close();

					// Any failure of the specialized query, whether in execution, conversion or a
					// missing column, lands in the empty catch. Control then drops to the generic
					// fall-back instead of failing the load.
					return table;
				}
				catch {}
			}

			// The fall-back technique: General OleDbSchemaGuid-based method
			String sSchemaTableCatalog = null;
			String sSchemaTableSchema = null;
			switch(ServerType)
			{
				case "SQLSERVER":
					try
					{
						// For SQL Server, the catalog restriction is pinned to the current
						// database, so catalog queries do not return objects from other databases.
						sSchemaTableCatalog = _con.Database;
					}
					catch {}
					break;
				case "SQLSERVERCE":
					try
					{
						sSchemaTableCatalog = _con.Database;
					}
					catch {}
					break;
				case "ORACLE":
					try
					{
						DbCommand cmd = _con.CreateCommand();
						// For Oracle, the schema restriction is the connected user. This matches
						// the user_* views used by the specialized statements.
						cmd.CommandText = "select user from dual";
						cmd.CommandType = CommandType.Text;
						sSchemaTableSchema = cmd.ExecuteScalar().ToString();
					}
					catch {}
					break;
			}
			// Check that we have restrictions to query
			if (criteriaColumnsValues != null && criteriaColumnsValues.Length > 0 || sSchemaTableCatalog != null || sSchemaTableSchema != null)
			{
				// Add empty string restrictions
				int restrictionsLength = 2;
				if (criteriaColumnsValues != null)
				{
					// The restriction array is cut at the last non-null criterion, plus the two
					// leading slots. For example, { null, null, "T" } has its last non-null item
					// at index 2, so the length is 2 + 3 = 5: catalog, schema, null, null, "T".
					// When every criterion is null, the length stays at 2.
					for (int i = criteriaColumnsValues.Length - 1; i >= 0; i--)
					{
						if (criteriaColumnsValues[i] != null)
						{
							restrictionsLength += i + 1;
							break;
						}
					}
				}

				// Fill the restrictions
				String[] restrictions = new String[restrictionsLength];
				restrictions[0] = sSchemaTableCatalog;
				restrictions[1] = sSchemaTableSchema;
				if (criteriaColumnsValues != null)
				{
					for (int i = 2; i < restrictions.Length; i++)
					{
						restrictions[i] = criteriaColumnsValues[i - 2];
					}
				}
				
				// GetOleDbSchemaTable is a quicker method to query OleDb connections
				if (_con is OleDbConnection)
				{
					try
					{
						// With OLE DB, a provider error gives null instead of an exception.
						// LoadTable, LoadFKs and LoadTableIndexes check for null.
						return (_con as OleDbConnection).GetOleDbSchemaTable(schemaGuid, restrictions);
					}
					catch (OleDbException)
					{
						return null;
					}
				}
				else
				{
					// Every other provider is asked through GetSchema with the same collection
					// name and restriction array. What each restriction slot means depends on the
					// provider.
					return _con.GetSchema(schema, restrictions);
				}
			}
			else // No restrictions or schema tables like Tables
			{
				// This branch is reached only when there are no criteria and no catalog or schema
				// was found. In that case the whole collection is returned unfiltered.
				if (_con is OleDbConnection)
					return (_con as OleDbConnection).GetOleDbSchemaTable(schemaGuid, null);
				return _con.GetSchema(schema);
			}
		}

		/// <summary>
		/// Converts cell value from column definition of a database metadata table to <see cref="DbType"/>.
		/// </summary>
		/// <param name="columnDef">A row from metadata table that defines column to be converted to .NET-compliant data type.</param>
		/// <returns>.NET-compliant type according to the column definition from metadata table.</returns>
		protected static DbType GetColumnType(DataRow columnDef)
		{
			try
			{
				// DATA_TYPE must be convertible to an int code from OleDbType. A code not listed
				// below, or a conversion failure, falls through to DbType.String.
				OleDbType type = (OleDbType)Enum.ToObject(typeof(OleDbType), Convert.ToInt32(columnDef["DATA_TYPE"]));
				switch (type)
				{
					case OleDbType.Char:
						return DbType.AnsiStringFixedLength;
					case OleDbType.VarChar:
					case OleDbType.LongVarChar:
						return DbType.AnsiString;
					case OleDbType.WChar:
						return DbType.StringFixedLength;
					case OleDbType.BSTR:
					case OleDbType.VarWChar:
					case OleDbType.LongVarWChar:
						return DbType.String;
					case OleDbType.Boolean:
						return DbType.Boolean;
					case OleDbType.TinyInt:
						return DbType.SByte;
					case OleDbType.UnsignedTinyInt:
						return DbType.Byte;
					case OleDbType.SmallInt:
						return DbType.Int16;
					case OleDbType.UnsignedSmallInt:
						return DbType.UInt16;
					case OleDbType.Integer:
						return DbType.Int32;
					case OleDbType.UnsignedInt:
						return DbType.UInt32;
					case OleDbType.BigInt:
						return DbType.Int64;
					case OleDbType.UnsignedBigInt:
						return DbType.UInt64;
					case OleDbType.Single:
						return DbType.Single;
					case OleDbType.Double:
						return DbType.Double;
					case OleDbType.Decimal:
					case OleDbType.Numeric:
					case OleDbType.VarNumeric:
						// Exact numerics with scale 0 are narrowed by precision. For example,
						// precision 1 gives Boolean, 3 gives SByte, 5 gives Int16, 10 gives Int32
						// and 12 gives Int64. Precision 19 with scale 4 gives Currency, and any
						// other scale stays Decimal.
						if (columnDef["NUMERIC_PRECISION"] != DBNull.Value && columnDef["NUMERIC_SCALE"] != DBNull.Value)
						{
							Int16 precision = Convert.ToInt16(columnDef["NUMERIC_PRECISION"]);
							Int16 scale = Convert.ToInt16(columnDef["NUMERIC_SCALE"]);
							if (scale == 0)
							{
								if (precision == 1)
									return DbType.Boolean;
								else if (precision <= 3)
									return DbType.SByte;
								else if (precision <= 5)
									return DbType.Int16;
								else if (precision <= 10)
									return DbType.Int32;
								else
									return DbType.Int64;
							}
							else if (scale == 4 && precision == 19)
								return DbType.Currency;
						}
						// Decimal is also the result when precision or scale is NULL.
						return DbType.Decimal;
					case OleDbType.Currency:
						return DbType.Currency;
					case OleDbType.Date:
					case OleDbType.DBDate:
					case OleDbType.DBTime:
					case OleDbType.DBTimeStamp:
						return DbType.DateTime;
					case OleDbType.Binary:
					case OleDbType.VarBinary:
					case OleDbType.LongVarBinary:
						return DbType.Binary;
					case OleDbType.Guid:
						return DbType.Guid;
				}
			}
			catch { }
			// Both unknown codes and conversion failures end here.
			return DbType.String; // By default
		}

		/// <summary>
		/// Gets the default value of the column given as a metadata table row.
		/// </summary>
		/// <param name="columnDef">A metadata table row, describing the column in question.</param>
		/// <returns>Default of the column or <see cref="DBNull.Value"/> if no reasonable default value can be assigned from database.</returns>
		protected static Object GetColumnDefault(DataRow columnDef)
		{
			// Null, DBNull, empty and a literal "null" (in any case) all mean no default.
			Object defo = columnDef["COLUMN_DEFAULT"];
			if (defo != null && defo != DBNull.Value)
			{
				String sDefault = defo.ToString().Trim();
				if (sDefault.Length > 0 && String.Compare(sDefault, "null", true) != 0)
				{
					// Each specific OLE DB provider except Microsoft Jet (Access) does wrap column default values with parenthesis
					while (sDefault.StartsWith("(") && sDefault.EndsWith(")"))
						// So we need to strip them
						sDefault = sDefault.Substring(1, sDefault.Length - 2);

					// Microsoft Jet, in turn, does wrap default string value with single or double quotes
					if (sDefault.StartsWith("'") && sDefault.EndsWith("'"))
						sDefault = sDefault.Substring(1, sDefault.Length - 2);
					// After the parentheses, one pair of single quotes and then one pair of double
					// quotes are removed. For example, "('abc')" becomes "abc".
					if (sDefault.StartsWith("\"") && sDefault.EndsWith("\""))
						sDefault = sDefault.Substring(1, sDefault.Length - 2);

					return sDefault;
				}
			}

			return DBNull.Value;
		}


		/// <summary>
		/// Returns a server-specific tables query, or null so that the generic catalog call is used
		/// instead.
		/// </summary>
		private String GetTablesStatement()
		{
			switch (ServerType)
			{
				case "SQLSERVER":
					// SQL Server before major version 8 uses the generic path. Major 8 reads
					// descriptions from sysproperties, and 9 and later read them from
					// sys.extended_properties.
					if (ServerVersion.Major < 8)
						break;
					string tablesSQLSERVER = "select * " +
						"from (" + 
						"select db_name() as TABLE_CATALOG, user_name(o.uid) as TABLE_SCHEMA, o.name as TABLE_NAME, " +
							"case o.xtype when 'U' then 'TABLE' when 'V' then 'VIEW' end as TABLE_TYPE, " +
							"NULL as TABLE_GUID, " +
							"NULL as TABLE_PROPID, " +
							"o.crdate as DATE_CREATED, " +
							"o.refdate as DATE_MODIFIED, " +
							"CONVERT(nvarchar, p.value) As DESCRIPTION " +
						"from sysobjects o left outer join " +
						(ServerVersion.Major < 9 ?
							"sysproperties p on p.id=o.id and p.smallid=0" :
							"sys.extended_properties p on p.class=1 and p.major_id=o.id and p.minor_id=0"
						) + " and p.name='MS_Description' " +
						"where o.uid=user_id() and permissions(o.id)!=0 and o.xtype in ('U', 'V')) " + 
					"as tables";
					return tablesSQLSERVER;
				case "SQLSERVERCE":
					const string tablesSQLSERVERCE = "select * " +
						"from (" +
						"select TABLE_CATALOG, " +
							"TABLE_SCHEMA, " +
							"TABLE_NAME, " +
							"TABLE_TYPE, " +
							"TABLE_GUID, " +
							"TABLE_PROPID, " +
							"DATE_CREATED, " +
							"DATE_MODIFIED, " +
							"DESCRIPTION " +
						"from information_schema.tables) as tables";
					return tablesSQLSERVERCE;
				// BIN$ names are excluded so that objects in the Oracle recycle bin are not listed
				// as tables.
				case "ORACLE":
					String tablesORACLE = "select * " +
						"from (" +
						"select /*+ RULE */ to_char(NULL) TABLE_CATALOG, " +
							"user TABLE_SCHEMA, " +
							"t.object_name TABLE_NAME, " +
							"t.object_type TABLE_TYPE, " +
							"NULL TABLE_GUID, " +
							"NULL TABLE_PROPID, " +
							"t.created DATE_CREATED, " +
							"t.last_ddl_time DATE_MODIFIED,  " +
							"c.comments DESCRIPTION " +
						"from user_objects t, user_tab_comments c " +
						"where t.object_type in ('TABLE', 'VIEW') and not t.object_name like 'BIN$%' " +
							"and c.table_name=t.object_name and c.table_type=t.object_type) " +
					"tables";
					return tablesORACLE;
			}
			// fall back to the general schema retrieval method
			return null;
		}

		/// <summary>
		/// The DATA_TYPE codes in these queries are OleDbType values, so that GetColumnType reads
		/// every server through one mapping. The nullable and default flags are returned as 'TRUE'
		/// or 'FALSE' so that the Boolean typing applies.
		/// </summary>
		private String GetColumnsStatement()
		{
			switch (ServerType)
			{
				case "SQLSERVER":
					// The same version rule as GetTablesStatement applies to the columns query.
					if (ServerVersion.Major < 8)
						break;
					string columnsSQLSERVER = "select * from (" +
						"select " +
						"c.TABLE_CATALOG, " +
							"c.TABLE_SCHEMA, " +
							"c.TABLE_NAME, " +
							"c.COLUMN_NAME, " +
							"NULL as COLUMN_GUID, " +
							"NULL as COLUMN_PROPID, " +
							"c.ORDINAL_POSITION, " +
							"case when c.COLUMN_DEFAULT is null then 'FALSE' else 'TRUE' end as COLUMN_HASDEFAULT, " +
							"c.COLUMN_DEFAULT, " +
							"case when c.COLUMN_DEFAULT is null then 2 else 0 end as COLUMN_FLAGS, " +
							"case c.IS_NULLABLE when 'YES' then 'TRUE' when 'TRUE' then 'TRUE' else 'FALSE' end as IS_NULLABLE, " +
							"case c.DATA_TYPE " +
							" when 'smallint' then 2 " +
							" when 'int' then 3 " +
							" when 'real' then 4 " +
							" when 'float' then 5 " +
							" when 'smallmoney' then 6 " +
							" when 'money' then 6 " +
							" when 'bit' then 11 " +
							" when 'sql_variant' then 12 " +
							" when 'tinyint' then 16 " +
							" when 'bigint' then 20 " +
							" when 'uniqueidentifier' then 72 " +
							" when 'varbinary' then 204 " +
							" when 'timestamp' then 135 " +
							" when 'binary' then 128 " +
							" when 'image' then 205 " +
							" when 'text' then 201 " +
							" when 'char' then 129 " +
							" when 'varchar' then 200 " +
							" when 'nchar' then 130 " +
							" when 'ntext' then 203 " +
							" when 'nvarchar' then 202 " +
							" when 'decimal' then 14 " +
							" when 'numeric' then 131 " +
							" when 'datetime' then 7 " +
							" when 'smalldatetime' then 7 " +
							" when 'xml' then 203 " +
							" else 0 " +
							"end as DATA_TYPE, " +
							"NULL as TYPE_GUID, " +
							"c.CHARACTER_MAXIMUM_LENGTH, " +
							"c.CHARACTER_OCTET_LENGTH, " +
							"c.NUMERIC_PRECISION, " +
							"c.NUMERIC_SCALE, " +
							"c.DATETIME_PRECISION, " +
							"case columnproperty(o.id, c.COLUMN_NAME, 'IsIdentity') " +
							"when 1 then 'TRUE' else 'FALSE' " +
						"end AS IS_AUTOINCREMENT,  " +
							"CONVERT(nvarchar, p.value) as DESCRIPTION  " +
							"from information_schema.columns c " +
							"inner join sysobjects o " +
							"on o.name=c.TABLE_NAME and o.uid=user_id() and permissions(o.id, c.COLUMN_NAME)!=0 " +
							"inner join sys.schemas s on s.name=c.TABLE_SCHEMA and s.schema_id=o.uid " +
							"left outer join " +
						(ServerVersion.Major < 9 ?
							"sysproperties p on p.id=o.id and p.smallid=c.ORDINAL_POSITION" :
							"sys.extended_properties p on p.class=1 and p.major_id=o.id and p.minor_id=c.ORDINAL_POSITION"
						) + " and p.name='MS_Description') " +
						"as columns";
					return columnsSQLSERVER;
				case "SQLSERVERCE":
					const string columnsSQLSERVERCE = "select * from (" +
						"select " +
						"c.TABLE_CATALOG, " +
							"c.TABLE_SCHEMA, " +
							"c.TABLE_NAME, " +
							"c.COLUMN_NAME, " +
							"NULL as COLUMN_GUID, " +
							"NULL as COLUMN_PROPID, " +
							"c.ORDINAL_POSITION, " +
							"case when c.COLUMN_DEFAULT is null then 'FALSE' else 'TRUE' end as COLUMN_HASDEFAULT, " +
							"c.COLUMN_DEFAULT, " +
							"case when c.COLUMN_DEFAULT is null then 2 else 0 end as COLUMN_FLAGS, " +
							"case c.IS_NULLABLE when 'YES' then 'TRUE' when 'TRUE' then 'TRUE' else 'FALSE' end as IS_NULLABLE, " +
							"case c.DATA_TYPE " +
							" when 'smallint' then 2 " +
							" when 'int' then 3 " +
							" when 'real' then 4 " +
							" when 'float' then 5 " +
							" when 'smallmoney' then 6 " +
							" when 'money' then 6 " +
							" when 'bit' then 11 " +
							" when 'sql_variant' then 12 " +
							" when 'tinyint' then 16 " +
							" when 'bigint' then 20 " +
							" when 'uniqueidentifier' then 72 " +
							" when 'varbinary' then 204 " +
							" when 'timestamp' then 135 " +
							" when 'binary' then 128 " +
							" when 'image' then 205 " +
							" when 'text' then 201 " +
							" when 'char' then 129 " +
							" when 'varchar' then 200 " +
							" when 'nchar' then 130 " +
							" when 'ntext' then 203 " +
							" when 'nvarchar' then 202 " +
							" when 'decimal' then 14 " +
							" when 'numeric' then 131 " +
							" when 'datetime' then 7 " +
							" when 'smalldatetime' then 7 " +
							" when 'xml' then 203 " +
							" else 0 " +
							"end as DATA_TYPE, " +
							"NULL as TYPE_GUID, " +
							"c.CHARACTER_MAXIMUM_LENGTH, " +
							"c.CHARACTER_OCTET_LENGTH, " +
							"c.NUMERIC_PRECISION, " +
							"c.NUMERIC_SCALE, " +
							"c.DATETIME_PRECISION, " +
							"DESCRIPTION " +
						"from information_schema.columns c) " +
						"as columns";
					return columnsSQLSERVERCE;
				case "ORACLE":
					// Oracle reports a character length only when data_precision is NULL. Numeric
					// columns therefore get precision and scale but no length.
					const string columnsORACLE = "select * from (" +
						"select /*+ RULE */ to_char(NULL) TABLE_CATALOG, " +
							"user TABLE_SCHEMA, " +
							"t.table_name TABLE_NAME, " +
							"t.column_name COLUMN_NAME, " +
							"NULL COLUMN_GUID, " +
							"NULL COLUMN_PROPID, " +
							"t.column_id ORDINAL_POSITION, " +
							"decode(t.default_length, NULL, 'FALSE', 'TRUE') COLUMN_HASDEFAULT, " +
							"t.data_default COLUMN_DEFAULT, " + 
							"decode(t.nullable, 'Y', 2, 0) COLUMN_FLAGS, " +
							"decode(t.nullable, 'Y', 'TRUE', 'FALSE') IS_NULLABLE, " +
							"decode(t.data_type, " +
								" 'FLOAT', 5, " +
								" 'BINARY_FLOAT', 4, " +
								" 'BINARY_DOUBLE', 5, " +
								" 'NUMBER', 131, " +
								" 'DATE', 7, " +
								" 'TIMESTAMP', 135, " +
								" 'TIMESTAMP WITH TIME ZONE', 135, " +
								" 'TIMESTAMP WITH LOCAL TIME ZONE', 135, " +
								" 'INTERVAL YEAR TO MONTH', 3, " +
								" 'INTERVAL DAY TO SECOND', 3, " +
								" 'CHAR', 129, " +
								" 'NCHAR', 130, " +
								" 'VARCHAR2', 200, " +
								" 'VARCHAR', 200, " +
								" 'NVARCHAR', 202, " +
								" 'LONG', 201, " +
								" 'CLOB', 201, " +
								" 'CFILE', 201, " +
								" 'NCLOB', 203, " +
								" 'RAW', 128, " +
								" 'LONG RAW', 205, " +
								" 'BLOB', 205, " +
								" 'BFILE', 205, " +
								" 'ROWID', 128, " +
								" 'UROWID', 128, " +
								" 'MLSLABEL', 128, " +
								" 0) DATA_TYPE, " +
							"NULL TYPE_GUID, " +
							"decode(t.data_precision, NULL, t.data_length, NULL) CHARACTER_MAXIMUM_LENGTH, " +
							"decode(t.data_precision, NULL, t.data_length, NULL) CHARACTER_OCTET_LENGTH, " +
							"t.data_precision NUMERIC_PRECISION, " +
							"t.data_scale NUMERIC_SCALE, " +
							"t.data_precision DATETIME_PRECISION, " +
							"c.comments DESCRIPTION " +
						"from user_tab_columns t, user_col_comments c " +
						"where c.table_name=t.table_name and not t.table_name like 'BIN$%' " +
							"and c.column_name=t.column_name) " +
						"columns";
					return columnsORACLE;
			}
			return null;
		}

		/// <summary>
		/// Used by the ConstraintColumns schema request. A null result sends that request to the
		/// generic Key_Column_Usage call.
		/// </summary>
		private String GetKeyColumnUsageStatement()
		{
			switch (ServerType)
			{
				case "SQLSERVER":
					// The union adds the column of each default constraint with ORDINAL_POSITION
					// 1, because a default always binds exactly one column.
					return "select * from (" +
						// key_column_usage from standard info schema is strangely empty, so we fill it here
						// first, table-defined constraints
						"select CONSTRAINT_CATALOG, " +
							"CONSTRAINT_SCHEMA, " +
							"CONSTRAINT_NAME, " +
							"TABLE_CATALOG, " +
							"TABLE_SCHEMA, " +
							"TABLE_NAME, " +
							"COLUMN_NAME, " +
							"ORDINAL_POSITION " +
						"from information_schema.key_column_usage " +
						"where TABLE_SCHEMA=user_name() " +
						"union " +
						// second, column-defined constraints
						"select db_name() as CONSTRAINT_CATALOG, " +
							"user_name(c_obj.uid) as CONSTRAINT_SCHEMA, " +
							"c_obj.name as CONSTRAINT_NAME, " +
							"db_name() as TABLE_CATALOG, " +
							"user_name(t_obj.uid) as TABLE_SCHEMA, " +
							"t_obj.name as TABLE_NAME, " +
							"c_col.name as COLUMN_NAME, " +
							"1 as ORDINAL_POSITION " +
						// We cannot create default constraint without column definition
						// so this select must return all the default constraints in the database
						"from sysobjects c_obj, sysobjects t_obj, syscolumns c_col " +
						"where t_obj.uid=user_id() and permissions(t_obj.id, c_col.name)!=0 " +
							"and t_obj.id=c_obj.parent_obj and c_obj.xtype='D' " +
							"and c_col.id=c_obj.parent_obj and c_col.colid=c_obj.info) " +
						"as key_column_usage";
				case "SQLSERVERCE":
					// key_column_usage from standard info schema is empty, we can't repare it here: no info schema access for sysobjects and syscolumns
					return "select * from (" +
						"select CONSTRAINT_CATALOG, " +
							"CONSTRAINT_SCHEMA, " +
							"CONSTRAINT_NAME," +
							"TABLE_CATALOG, " +
							"TABLE_SCHEMA, " +
							"TABLE_NAME, " +
							"COLUMN_NAME, " +
							"ORDINAL_POSITION " +
						"from information_schema.key_column_usage " +
						"where TABLE_SCHEMA=CONSTRAINT_SCHEMA) " +
						"as key_column_usage";
				case "ORACLE":
					const string key_column_usageORACLE = "select * from (" +
						"select /*+ ALL_ROWS */ to_char(NULL) CONSTRAINT_CATALOG, " +
							"c.owner CONSTRAINT_SCHEMA, " +
							"CONSTRAINT_NAME, " +
							"to_char(NULL) TABLE_CATALOG, " +
							"c.owner TABLE_SCHEMA, " +
							"c.TABLE_NAME, " +
							"i.COLUMN_NAME, " +
							"i.column_position ORDINAL_POSITION " +
						"from user_constraints c, user_ind_columns i " +
						"where i.index_name=c.constraint_name " +
							"and not c.table_name like 'BIN$%') " +
						"key_column_usage";
					return key_column_usageORACLE;
			}
			// Missing schema object will make the general mechanism fail-back to the default technique listed above: OleDbSchemaGuid.Key_Column
			return null;
		}

		/// <summary>
		/// CONSTRAINT_TYPE values are spelled out, for example 'PRIMARY KEY', so that results match
		/// across servers.
		/// </summary>
		private String GetConstraintsStatement()
		{
			switch (ServerType)
			{
				case "SQLSERVER":
					return "select * from (" +
						"select db_name() as CONSTRAINT_CATALOG, " +
							"user_name(c_obj.uid) as CONSTRAINT_SCHEMA, " +
							"c_obj.name as CONSTRAINT_NAME, " +
							"db_name() as TABLE_CATALOG, " +
							"user_name(t_obj.uid) as TABLE_SCHEMA, " +
							"t_obj.name as TABLE_NAME, " +
							"case c_obj.xtype " +
							" when 'C' " +
							" then 'CHECK' " +
							" when 'UQ' then 'UNIQUE' " +
							" when 'PK' then 'PRIMARY KEY' " +
							" when 'F' " +
							" then 'FOREIGN KEY' " +
							" when 'D' " +
							" then 'DEFAULT' " +
						"end as CONSTRAINT_TYPE, " +
							"'FALSE' as IS_DEFERRABLE, " +
							"'FALSE' as INITIALLY_DEFERRED " +
						"from sysobjects c_obj, sysobjects t_obj " +
						"where t_obj.uid=user_id() and permissions(t_obj.id)!=0 " +
							"and t_obj.id=c_obj.parent_obj " +
							"and c_obj.xtype in ('C' ,'UQ' ,'PK' ,'F', 'D')) " +
						"as table_constraints";
				case "SQLSERVERCE":
					return "select * from (" +
						"select CONSTRAINT_CATALOG," +
							"CONSTRAINT_SCHEMA," +
							"CONSTRAINT_NAME, " +
							"TABLE_CATALOG, " +
							"TABLE_SCHEMA, " +
							"TABLE_NAME, " +
							"case CONSTRAINT_TYPE " +
							" when 'C' " +
							" then 'CHECK' " +
							" when 'UQ' then 'UNIQUE' " +
							" when 'PK' then 'PRIMARY KEY' " +
							" when 'F' " +
							" then 'FOREIGN KEY' " +
							" when 'D' " +
							" then 'DEFAULT' " +
						"end IS_DEFERRABLE, " +
							"INITIALLY_DEFERRED " +
						"from information_schema.TABLE_CONSTRAINTS ) as table_constraints";
				case "ORACLE":
					const string table_constraintsORACLE = "select * from (" +
						"select /*+ RULE */ to_char(NULL) CONSTRAINT_CATALOG, " +
							"owner CONSTRAINT_SCHEMA, " +
							"CONSTRAINT_NAME, " +
							"to_char(NULL) TABLE_CATALOG, " +
							"owner TABLE_SCHEMA, " +
							"TABLE_NAME, " +
							"decode(constraint_type, 'P', 'PRIMARY KEY', 'U', 'UNIQUE', 'C', 'CHECK', 'R', 'FOREIGN KEY', '') CONSTRAINT_TYPE, " +
							"decode(deferrable, 'NOT DEFERRABLE', 'FALSE', 'TRUE') IS_DEFERRABLE, " +
							"decode(deferrable, 'NOT DEFERRABLE', 'FALSE', 'TRUE') INITIALLY_DEFERRED " +
						"from user_constraints " +
						"where not table_name like 'BIN$%') " +
						"table_constraints";
					return table_constraintsORACLE;
			}
			return null;
		}

		/// <summary>
		/// These statements are used only when the Views schema is requested.
		/// </summary>
		private String GetViewsStatement()
		{
			switch (ServerType)
			{
				case "SQLSERVER":
					return "select * from (" +
						"select  TABLE_CATALOG, " +
							"TABLE_SCHEMA, " +
							"TABLE_NAME, " +
							"SUBSTRING(VIEW_DEFINITION, CHARINDEX('SELECT ', VIEW_DEFINITION), 4000) as VIEW_DEFINITION, " +
							"CHECK_OPTION, " +
							"IS_UPDATABLE " +
						"from information_schema.views " +
						"where TABLE_SCHEMA=user_name() and TABLE_NAME not in ('syssegments', 'sysconstraints')) " +
						"as views";
				case "SQLSERVERCE":
					return "select * from information_schema.tables";
				case "ORACLE":
					const string viewsORACLE = "select * from (" +
						"select /*+ RULE */ to_char(NULL) TABLE_CATALOG, " +
							"user TABLE_SCHEMA, " +
							"v.view_name TABLE_NAME, " +
							"v.text VIEW_DEFINITION, " +
							"decode(c.constraint_type,'V','TRUE','FALSE') CHECK_OPTION, " +
							"NULL IS_UPDATABLE, " +
							"NULL DESCRIPTION, " +
							"o.created DATE_CREATED, " +
							"o.last_ddl_time DATE_MODIFIED " +
						"from user_views v, user_objects o, user_constraints c " +
						"where o.object_name=v.view_name and o.object_type='VIEW' " +
							"and c.table_name(+)=v.view_name) " +
						"views";
					return viewsORACLE;
			}
			return null;
		}

		/// <summary>
		/// PRIMARY_KEY and UNIQUE come from status bits of sysindexes, turned into 0 or 1. The
		/// (status &amp; 32) = 0 filter removes some index rows from the result.
		/// </summary>
		private String GetIndexesStatement()
		{
			switch (ServerType)
			{
				case "SQLSERVER":
					const string indexesSQLSERVER = "select * from (" +
						"select db_name() as TABLE_CATALOG, " +
							"user_name(o.uid) as TABLE_SCHEMA, " +
							"o.name as TABLE_NAME, " +
							"db_name() as INDEX_CATALOG, " +
							"user_name(o.uid) as INDEX_SCHEMA, " +
							"x.name as INDEX_NAME, " +
							"convert(bit,(x.status & 0x800)/0x800) as PRIMARY_KEY, " +
							"convert(bit,(x.status & 2)/2) as \"UNIQUE\", " +
							"convert(bit,(x.status & 16)/16) as \"CLUSTERED\", " +
							"convert(smallint, 1) as \"TYPE\", " +
							"convert(int, x.OrigFillFactor) as FILL_FACTOR, " +
							"convert(int,null) as INITIAL_SIZE, " +
							"convert(int,null) as NULLS, " +
							"convert(bit,0) as SORT_BOOKMARKS, " +
							"convert(bit,1) as AUTO_UPDATE, " +
							"convert(int,4) as NULL_COLLATION, " +
							"convert(int, xk.keyno) as ORDINAL_POSITION, " +
							"c.name as COLUMN_NAME " +
						"from sysobjects o, sysindexes x, syscolumns c, sysindexkeys xk " +
						"where o.uid=user_id() and permissions(o.id, c.name)!=0 and o.type='U' " +
							"and x.id=o.id and o.id=c.id and o.id=xk.id " +
							"and x.indid=xk.indid and c.colid=xk.colid " +
							"and xk.keyno<=x.keycnt and (x.status&32)=0) " +
						"as indexes";
					return indexesSQLSERVER;
				case "SQLSERVERCE":
					const string indexesSQLSERVERCE = "select * from (" +
						"select TABLE_CATALOG, " +
							"TABLE_SCHEMA, " +
							"TABLE_NAME, " +
							"INDEX_CATALOG, " +
							"INDEX_SCHEMA, " +
							"INDEX_NAME, " +
							"PRIMARY_KEY, " +
							"\"UNIQUE\", " +
							"\"CLUSTERED\", " +
							"\"TYPE\", " +
							"FILL_FACTOR, " +
							"convert(int,null) as INITIAL_SIZE, " +
							"convert(int,null) as NULLS, " +
							"convert(bit,0) as SORT_BOOKMARKS, " +
							"convert(bit,1) as AUTO_UPDATE, " +
							"convert(int,4) as NULL_COLLATION, " +
							"ORDINAL_POSITION, " +
							"COLUMN_NAME " +
						"from information_schema.indexes ) as indexes";
					return indexesSQLSERVERCE;
				case "ORACLE":
					// An index counts as a primary key only when a constraint of type 'P' has the
					// same name as the index. The outer join keeps indexes that have no
					// constraint.
					const string indexesORACLE = "select * from (" +
						"select /*+ RULE */ to_char(NULL) TABLE_CATALOG, " +
							"c.table_owner TABLE_SCHEMA, " +
							"c.TABLE_NAME, " +
							"to_char(NULL) INDEX_CATALOG, " +
							"c.table_owner INDEX_SCHEMA, " +
							"c.INDEX_NAME, " +
							"DECODE(t.constraint_type, 'P', 'TRUE', 'FALSE') PRIMARY_KEY, " +
							"DECODE(c.uniqueness, 'UNIQUE', 'TRUE', 'FALSE') \"UNIQUE\", " +
							"decode(c.clustering_factor, NULL, to_char(NULL), 0, 'FALSE', 'TRUE') CLUSTERED, " +
							"1 \"TYPE\", " +
							"0 FILL_FACTOR, " +
							"c.initial_extent INITIAL_SIZE, " +
							"0 NULLS, " +
							"'FALSE' SORT_BOOKMARKS, " +
							"'TRUE' AUTO_UPDATE, " +
							"2 NULL_COLLATION, " +
							"i.column_position ORDINAL_POSITION, " +
							"i.COLUMN_NAME " +
						"from user_indexes c, user_ind_columns i, user_constraints t " +
						"where i.index_name=c.index_name and not c.table_name like 'BIN$%' and " +
							"t.constraint_name(+)=c.index_name) " +
						"indexes";
					return indexesORACLE;
			}
			return null;
		}

		/// <summary>
		/// Every variant returns the same column names, because LoadFKs reads FK_NAME, ORDINAL, the
		/// table and column names and both rules.
		/// </summary>
		private String GetForeignKeysStatement()
		{
			switch (ServerType)
			{
				case "SQLSERVER":
					// Source and target columns are paired by equal ORDINAL_POSITION in
					// key_column_usage, which produces one row per column pair.
					const string foreignKeysSQLSERVER = "SELECT * FROM (" +
						"SELECT " +
							" cons.CONSTRAINT_NAME AS FK_NAME, " +
							" cons.UNIQUE_CONSTRAINT_NAME AS PK_NAME, " +
							" src.COLUMN_NAME AS FK_COLUMN_NAME, " +
							" tgt.COLUMN_NAME AS PK_COLUMN_NAME, " +
							" src.ORDINAL_POSITION AS ORDINAL, " +
							" src.TABLE_NAME AS FK_TABLE_NAME, " +
							" tgt.TABLE_NAME AS PK_TABLE_NAME, " +
							" cons.UPDATE_RULE AS UPDATE_RULE, " +
							" cons.DELETE_RULE AS DELETE_RULE " +
						"FROM " +
							"INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS AS cons, " +
							"INFORMATION_SCHEMA.KEY_COLUMN_USAGE AS src, " +
							"INFORMATION_SCHEMA.KEY_COLUMN_USAGE AS tgt " +
						"WHERE " +
							"cons.CONSTRAINT_SCHEMA = user_name() AND " +
							"cons.CONSTRAINT_NAME = src.CONSTRAINT_NAME AND " +
							"cons.UNIQUE_CONSTRAINT_NAME = tgt.CONSTRAINT_NAME AND " +
							"src.ORDINAL_POSITION = tgt.ORDINAL_POSITION) " +
						"AS foreign_keys";
					return foreignKeysSQLSERVER;
				case "SQLSERVERCE":
					const string foreignKeysSQLSERVERCE = "SELECT * FROM (" +
						"SELECT " +
							"cons.CONSTRAINT_NAME AS FK_NAME, " +
							"cons.UNIQUE_CONSTRAINT_NAME AS PK_NAME, " +
							"src.COLUMN_NAME AS FK_COLUMN_NAME, " +
							"tgt.COLUMN_NAME AS PK_COLUMN_NAME, " +
							"src.ORDINAL_POSITION AS ORDINAL, " +
							"src.TABLE_NAME AS FK_TABLE_NAME, " +
							"tgt.TABLE_NAME AS PK_TABLE_NAME, " +
							"cons.UPDATE_RULE AS UPDATE_RULE, " +
							"cons.DELETE_RULE AS DELETE_RULE " +
						"FROM " +
							"INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS AS cons, " +
							"INFORMATION_SCHEMA.KEY_COLUMN_USAGE AS src, " +
							"INFORMATION_SCHEMA.KEY_COLUMN_USAGE AS tgt " +
						"WHERE " +
							"cons.CONSTRAINT_NAME = src.CONSTRAINT_NAME AND " +
							"cons.UNIQUE_CONSTRAINT_NAME = tgt.CONSTRAINT_NAME AND " +
							"src.ORDINAL_POSITION = tgt.ORDINAL_POSITION ) " +
						"AS foreign_keys";
					return foreignKeysSQLSERVERCE;
				case "ORACLE":
					// Oracle has no update rule in user_constraints, so the query returns the
					// constant 'CASCADE' for it.
					const string foreignKeysORACLE = "SELECT * FROM (" +
						"SELECT /*+ RULE */ " +
							"cons.CONSTRAINT_NAME FK_NAME, " +
							" cons.R_CONSTRAINT_NAME PK_NAME, " +
							" src.COLUMN_NAME FK_COLUMN_NAME, " +
							" tgt.COLUMN_NAME PK_COLUMN_NAME, " +
							" src.POSITION ORDINAL, " +
							" src.TABLE_NAME FK_TABLE_NAME, " +
							" tgt.TABLE_NAME PK_TABLE_NAME, " +
							" 'CASCADE' UPDATE_RULE, " +
							" cons.DELETE_RULE DELETE_RULE " +
						"FROM user_constraints cons, " +
							" user_cons_columns src, " +
							" user_cons_columns tgt " +
						"WHERE cons.CONSTRAINT_TYPE = 'R' " +
							"AND " +
							" cons.CONSTRAINT_NAME = src.CONSTRAINT_NAME " +
							"AND " +
							" cons.R_CONSTRAINT_NAME = tgt.CONSTRAINT_NAME " +
							"AND " +
							" src.POSITION = tgt.POSITION " +
						") foreign_keys";
					return foreignKeysORACLE;
			}
			return null;
		}
	}
}
