using System;
using dalnoNex.DAL;
using dalnoNex.Dialogs.DbSelect8;
using Xunit;

namespace BackEnd.Tests
{
    public class DbSelectTests
    {
        [Fact]
        public void ConnectStringSplitsIntoUpperCasedKeys()
        {
            Microsoft.VisualBasic.Collection properties = CConnection.PropertyCollectionFromConnection("ODBC;Driver={SQL Server};server = db1 ;Database=Site;uid = sa;PWD=secret;");
            Assert.Equal("db1", CConnection.PropertyCollectionValue(ref properties, CConnection.CONNECTION_SERVER));
            Assert.Equal("sa", CConnection.PropertyCollectionValue(ref properties, CConnection.CONNECTION_UID));
            Assert.Equal("{SQL Server}", CConnection.PropertyCollectionValue(ref properties, CConnection.CONNECTION_DRIVER));
            Assert.Equal(string.Empty, CConnection.PropertyCollectionValue(ref properties, "PORT"));
            Assert.Equal(Constants.ProviderTypes.ptSQLClient, CConnection.TranslateDriverToProviderType("SQL Server"));
            // A value keeps the equals signs after the first one.
            properties = CConnection.PropertyCollectionFromConnection("ODBC;Driver={SQL Server};Server=db1;Database=Site;UID=sa;PWD=se=cret;");
            Assert.Equal("se=cret", CConnection.PropertyCollectionValue(ref properties, CConnection.CONNECTION_PWD));
        }

        [Fact]
        public void ShortOrMalformedConnectStringsAreRefused()
        {
            Assert.Null(CConnection.PropertyCollectionFromConnection("ODBC;DSN=x"));
            Assert.Throws<Exception>(() => CConnection.PropertyCollectionFromConnection("ODBC;DSN=x;Server"));
            Microsoft.VisualBasic.Collection none = null;
            Assert.Equal(string.Empty, CConnection.PropertyCollectionValue(ref none, "DSN"));
        }
    }
}
