// Stand-in ADO.NET provider for the structure loader: opens a real SQLite file through Mono.Data.Sqlite and answers
// the schema collections it asks for (Tables, Columns, Indexes, ForeignKeys) in the OLE DB
// shape that DBSchemaProvider's generic path reads, from SQLite's own catalog. Registered by name in
// the <system.data><DbProviderFactories> section of the program's app.config.
using System.Data.Common;
using Mono.Data.Sqlite;

namespace OleDbSchemaSqlite
{
    public sealed class OleDbSchemaSqliteFactory : DbProviderFactory
    {
        public static readonly OleDbSchemaSqliteFactory Instance = new OleDbSchemaSqliteFactory();

        public override DbConnection CreateConnection()
        {
            return new OleDbSchemaSqliteConnection();
        }

        public override DbConnectionStringBuilder CreateConnectionStringBuilder()
        {
            return new SqliteConnectionStringBuilder();
        }
    }
}
