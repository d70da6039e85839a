namespace dalnoNex.DAL
{
	/// <summary>
	/// Provider types and the connection strings built for them.
	/// </summary>
	public static class Constants
	{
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
