/*
 * Builds database connection strings for one provider type, which is set at construction (ptIO by
 * default) or later through ProviderType. ConnectionStringFnS switches on that type. The ODBC path
 * assembles a Driver/SERVER/DATABASE string itself and handles only ptSQLClient. The native path
 * delegates to DAL.Constants.ConnectString. MasterDBName and ToString also derive their results
 * from the same provider type.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;

using ProviderTypes = dalnoNex.DAL.Constants.ProviderTypes;

namespace dalnoNex.Dialogs.DbSelect8
{
	internal class clsDbProvider
	{
		#region Private Declarations
		private ProviderTypes _ProviderType;
		#endregion Private Declarations

		#region constructors/destructors
		public clsDbProvider() : base()
		{
			this._ProviderType = ProviderTypes.ptIO;
		}
		public clsDbProvider(ProviderTypes pveProviderType)
		{
			this._ProviderType = pveProviderType;
		}
		#endregion constructors/destructors

		internal ProviderTypes ProviderType
		{
			get
			{
				return this._ProviderType;
			}
			set
			{
				this._ProviderType = value;
			}
		}

		/// <summary>
		/// Only ptSQLClient has a master database name. Any other provider gets null.
		/// </summary>
		internal string MasterDBName
		{
			get
			{
                switch (this._ProviderType)
				{
					case ProviderTypes.ptSQLClient:
						return "MASTER";
				}
                return null;
			}
		}

        #region public functions
		internal string ConnectionStringFnS(string pvsDriver, string pvsPort, string pvsServer, string pvsDatabase, string pvsUsername, string pvsPassword, bool pvbUseWindowsAuthentication, bool pvbOdbc)
		{
			try
			{
				string lConnectionStringFnS = string.Empty; ;
				string lsServer;
                lsServer = string.Empty;
                // An empty server leaves the result as an empty string. A null server throws, and
                // the exception is rethrown wrapped below.
                if (pvsServer.Length > 0)
				{
					// A non-empty port is appended after a comma. For example, server "db1" and
					// port "1433" give "db1,1433".
					if (Operators.CompareString(pvsPort, "", false) == 0)
						lsServer = pvsServer;
					else
						lsServer = pvsServer + "," + pvsPort;
					if (pvbOdbc)
					{
                        lConnectionStringFnS = string.Empty;
                        switch (this._ProviderType)
						{
							case ProviderTypes.ptSQLClient:
                                // For example, driver "SQL Server", server "db1" and database
                                // "Sales" give "Driver={SQL Server};SERVER=db1;DATABASE=Sales;".
                                // Then either Trusted_Connection=yes; or UID and PWD are appended.
                                lConnectionStringFnS = "Driver={" + pvsDriver + "};SERVER=" + lsServer + ";DATABASE=" + pvsDatabase + ";";
								if (pvbUseWindowsAuthentication)
								{
									lConnectionStringFnS = lConnectionStringFnS + "Trusted_Connection=yes;";
								}
								else
								{
									lConnectionStringFnS = lConnectionStringFnS + "UID=" + pvsUsername + ";PWD=" + pvsPassword + ";";
								}
								break;
							// Other providers have no ODBC format here, so they get an empty
							// string.
							default:
								{
									lConnectionStringFnS = "";
									break;
								}
						}
                    }
					else
					{
						// The native path passes the server with any port, and Windows login
						// appends Trusted_Connection to whatever ConnectString returns.
						if (pvbUseWindowsAuthentication)
						{
							lConnectionStringFnS = DAL.Constants.ConnectString(this._ProviderType, lsServer, pvsDatabase);
							lConnectionStringFnS = lConnectionStringFnS + "Trusted_Connection=yes;";
						}
						else
						{
							lConnectionStringFnS = DAL.Constants.ConnectString(this._ProviderType, lsServer, pvsDatabase, pvsUsername, pvsPassword);
						}
					}
				}
				return lConnectionStringFnS;
			}
			catch (Exception exc)
			{
                // Only the inner message is kept; the original exception is not attached as the
                // inner exception.
                throw new Exception("Error in ConnectionStringFnS: " + exc.Message);
			}
		}
		#endregion public functions

		#region public overrides
		public override string ToString()
		{
			// Returns the enum member name, for example "ptSQLClient".
			return Enum.GetName(typeof(ProviderTypes), this._ProviderType);
		}
		#endregion public overrides
	}



}
