using System;
using dalnoNex.Dialogs.DbSelect8;

namespace Examples
{
    /// <summary>022: splits a connect string into its keys and reads them back, and maps its driver to a provider type.</summary>
    public static class Part022
    {
        public static int Run(string[] args)
        {
            string connect = args.Length > 0 ? args[0] : "ODBC;Driver={SQL Server};Server=db1;Database=Site;UID=sa;PWD=secret";
            Microsoft.VisualBasic.Collection properties = CConnection.PropertyCollectionFromConnection(connect);
            if (properties == null)
            {
                Console.WriteLine("Too few parts in: " + connect);
                return 1;
            }
            foreach (string key in new[] { CConnection.CONNECTION_DRIVER, CConnection.CONNECTION_SERVER, CConnection.CONNECTION_DATABASE, CConnection.CONNECTION_UID, CConnection.CONNECTION_PWD })
                Console.WriteLine("{0}={1}", key, CConnection.PropertyCollectionValue(ref properties, key));
            Console.WriteLine("Provider type: " + CConnection.TranslateDriverToProviderType(CConnection.PropertyCollectionValue(ref properties, CConnection.CONNECTION_DRIVER)));
            return 0;
        }
    }
}
