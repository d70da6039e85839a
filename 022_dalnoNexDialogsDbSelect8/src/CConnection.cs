/*
 * Parses ODBC-style connection strings into a keyed Microsoft.VisualBasic.Collection and reads
 * single values back from it. PropertyCollectionFromConnection stores each parameter under its
 * upper-cased name, which lines up with the CONNECTION_* constants used as lookup keys in
 * PropertyCollectionValue. TranslateDriverToProviderType turns a driver name into a provider type.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Reflection;
using System.Data;

using ProviderTypes = dalnoNex.DAL.Constants.ProviderTypes;

namespace dalnoNex.Dialogs.DbSelect8
{
	public class CConnection
	{
		#region Declarations
		#region Constants
		/// <summary>
		/// Key names as PropertyCollectionFromConnection stores them. It upper-cases every
		/// parameter name, so these constants match its keys.
		/// </summary>
		public const string CONNECTION_DRIVER = "DRIVER";
		public const string CONNECTION_SERVER = "SERVER";
		public const string CONNECTION_DATABASE = "DATABASE";
		public const string CONNECTION_UID = "UID";
		public const string CONNECTION_PWD = "PWD";
		#endregion Declarations
		#endregion Construction/destruction

		#region Public Functions
		[CLSCompliant(false)]
		public static ProviderTypes TranslateDriverToProviderType(string pvsDriver)
		{
			// Returns ptSQLClient whatever driver is passed, because pvsDriver is never read.
			try
			{
                return ProviderTypes.ptSQLClient;
            }
			catch (Exception exc)
			{
				throw new Exception("Error in: " + MethodBase.GetCurrentMethod().Name + " :" + exc.Message);
			}
		}
        #endregion public functions

        #region general functions for connecting to database
    public static Microsoft.VisualBasic.Collection PropertyCollectionFromConnection(string pvsDAOConnectString)
		{
			try
			{
				Microsoft.VisualBasic.Collection lPropertyCollectionFromConnection;
				Microsoft.VisualBasic.Collection lTempCollection = new Microsoft.VisualBasic.Collection();
				string[] lsaParameters = pvsDAOConnectString.Split(';');
				{
					// Fewer than three segments (upper bound below 2) gives null rather than an
					// empty collection. For example, "ODBC;SERVER=s1" has upper bound 1.
					if (Information.UBound(lsaParameters, 1) < 2)
					{
						return null;
					}

					//start loop at 1 (don't do the first, it's ODBC;
					int loopTo = Information.UBound(lsaParameters, 1);
					// Index 0 is skipped. Empty segments, such as the one after a trailing ';',
					// are ignored.
					for (int k = 1; k <= loopTo; k++)
					{
						if (Strings.Len(lsaParameters[k]) > 0)
						{
							// Splits at the first '=' only, so values may themselves contain '='.
							// A segment with no '=' has no element 1 and fails. A repeated key
							// makes Add throw. Both errors are rethrown wrapped below.
							string[] lsaKeyValue = Strings.Split(lsaParameters[k], "=", 2);
							lTempCollection.Add(Strings.Trim(lsaKeyValue[1]), Strings.UCase(Strings.Trim(lsaKeyValue[0])), null, null);
						}
					}
				}
				lPropertyCollectionFromConnection = lTempCollection;
				return lPropertyCollectionFromConnection;
			}
			catch (Exception exc)
			{
				throw new Exception("Error in " + MethodBase.GetCurrentMethod().DeclaringType + "." + MethodBase.GetCurrentMethod().Name + ":" + exc.Message);
			}
		}

		public static string PropertyCollectionValue(ref Microsoft.VisualBasic.Collection PropertyCollection, string Key)
		{
			string output = string.Empty;
			try
			{
				// A missing key throws inside the indexer. The exception is swallowed so the
				// caller gets an empty string.
				output = Conversions.ToString(PropertyCollection[Key]);
			}
			catch (Exception)
			{
			}
			return output;
		}
		#endregion general functions for connecting to database
	}
}
