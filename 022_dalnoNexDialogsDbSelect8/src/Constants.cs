namespace dalnoNex.DAL
{
	/// <summary>
	/// Provider types and the connection strings built for them, and the DAO-shaped enums of the
	/// database manager (dalnoNex.IDAO.IDAO_Constants inherits them).
	/// </summary>
	public class Constants
	{
		/// <summary>Field and property data types; values as DAO's; dbTypeNotSet is none given.</summary>
		public enum DataTypeEnum
		{
			dbTypeNotSet = 0,
			dbBoolean = 1,
			dbLong = 4,
			dbDouble = 7,
			dbText = 10
		}

		/// <summary>Database format options; values as DAO's; dbSameAsSourceDb keeps the source's.</summary>
		public enum DatabaseTypeEnum
		{
			dbSameAsSourceDb = 0,
			dbVersion30 = 32
		}

		/// <summary>Edit state of a recordset's current record; values as DAO's.</summary>
		public enum EditModeEnum
		{
			dbEditNone = 0,
			dbEditInProgress = 1,
			dbEditAdd = 2
		}

		/// <summary>Options of a recordset or an Execute; dbNotSet passes none.</summary>
		public enum RecordsetOptionEnum
		{
			dbNotSet = 0
		}

		/// <summary>Recordset types; dbNotSet leaves the engine's default.</summary>
		public enum RecordsetTypeEnum
		{
			dbNotSet = 0
		}

		public enum ProviderTypes
		{
			ptIO,
			ptSQLClient
		}

		/// <summary>
		/// A connection string with Windows login left to the caller, who appends to it; only the
		/// SQL client provider builds one, every other type gives an empty string.
		/// </summary>
		public static string ConnectString(ProviderTypes pveProviderType, string pvsServer, string pvsDatabase)
		{
			switch (pveProviderType)
			{
				case ProviderTypes.ptSQLClient:
					return "Data Source=" + pvsServer + ";Initial Catalog=" + pvsDatabase + ";";
				default:
					return string.Empty;
			}
		}

		public static string ConnectString(ProviderTypes pveProviderType, string pvsServer, string pvsDatabase, string pvsUsername, string pvsPassword)
		{
			string lsConnectString = ConnectString(pveProviderType, pvsServer, pvsDatabase);
			if (lsConnectString.Length > 0)
				lsConnectString = lsConnectString + "User ID=" + pvsUsername + ";Password=" + pvsPassword + ";";
			return lsConnectString;
		}
	}
}
