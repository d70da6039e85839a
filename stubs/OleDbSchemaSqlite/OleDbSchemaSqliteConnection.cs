// Stand-in ADO.NET connection (see OleDbSchemaSqliteFactory): a SQLite connection whose GetSchema
// answers in the OLE DB schema-rowset shape.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace OleDbSchemaSqlite
{
    public sealed class OleDbSchemaSqliteConnection : DbConnection
    {
        // OLE DB type codes (System.Data.OleDb.OleDbType) for DATA_TYPE.
        private const int Double = 5, Boolean = 11, Guid = 72, BigInt = 20, Integer = 3, VarBinary = 204,
            Numeric = 131, DBTimeStamp = 135, VarWChar = 202;

        private readonly SqliteConnection _inner = new SqliteConnection();

        public override string ConnectionString
        {
            get { return _inner.ConnectionString; }
            set { _inner.ConnectionString = value; }
        }

        public override string Database { get { return _inner.Database; } }
        public override string DataSource { get { return _inner.DataSource; } }
        public override string ServerVersion { get { return _inner.ServerVersion; } }
        public override ConnectionState State { get { return _inner.State; } }

        public override void ChangeDatabase(string databaseName) { _inner.ChangeDatabase(databaseName); }
        public override void Open() { _inner.Open(); }
        public override void Close() { _inner.Close(); }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            return _inner.BeginTransaction(isolationLevel);
        }

        protected override DbCommand CreateDbCommand()
        {
            return _inner.CreateCommand();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                _inner.Dispose();
            base.Dispose(disposing);
        }

        public override DataTable GetSchema(string collectionName)
        {
            return GetSchema(collectionName, null);
        }

        /// <summary>
        /// The collection with the rows that match the non-null restrictions, which come in the
        /// order of the OLE DB restriction columns of that collection.
        /// </summary>
        public override DataTable GetSchema(string collectionName, string[] restrictionValues)
        {
            DataTable table;
            string[] restrictionColumns;
            switch (collectionName)
            {
                case "Tables": table = Tables(); restrictionColumns = new[] { "TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "TABLE_TYPE" }; break;
                case "Columns": table = Columns(); restrictionColumns = new[] { "TABLE_CATALOG", "TABLE_SCHEMA", "TABLE_NAME", "COLUMN_NAME" }; break;
                case "Indexes": table = Indexes(); restrictionColumns = new[] { "TABLE_CATALOG", "TABLE_SCHEMA", "INDEX_NAME", "TYPE", "TABLE_NAME" }; break;
                case "ForeignKeys": table = ForeignKeys(); restrictionColumns = new[] { "PK_TABLE_CATALOG", "PK_TABLE_SCHEMA", "PK_TABLE_NAME", "FK_TABLE_CATALOG", "FK_TABLE_SCHEMA", "FK_TABLE_NAME" }; break;
                default: return _inner.GetSchema(collectionName, restrictionValues);
            }
            if (restrictionValues != null)
            {
                for (int i = 0; i < restrictionValues.Length && i < restrictionColumns.Length; i++)
                {
                    if (restrictionValues[i] == null)
                        continue;
                    foreach (DataRow row in table.Select())
                    {
                        if (!string.Equals(Convert.ToString(row[restrictionColumns[i]]), restrictionValues[i], StringComparison.OrdinalIgnoreCase))
                            table.Rows.Remove(row);
                    }
                }
            }
            return table;
        }

        private static DataTable NewTable(string name, params object[] columns)
        {
            DataTable table = new DataTable(name);
            for (int i = 0; i < columns.Length; i += 2)
                table.Columns.Add((string)columns[i], (Type)columns[i + 1]);
            return table;
        }

        private List<object[]> Query(string sql, string type = null)
        {
            List<object[]> rows = new List<object[]>();
            using (SqliteCommand command = _inner.CreateCommand())
            {
                command.CommandText = sql;
                command.Parameters.Add(new SqliteParameter("@type", type));
                using (SqliteDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        object[] values = new object[reader.FieldCount];
                        reader.GetValues(values);
                        rows.Add(values);
                    }
                }
            }
            return rows;
        }

        private static string Quote(string name)
        {
            return "\"" + name.Replace("\"", "\"\"") + "\"";
        }

        private List<string> TableNames(string type)
        {
            List<string> names = new List<string>();
            foreach (object[] row in Query("select name from sqlite_master where type = @type and name not like 'sqlite_%' order by name", type))
                names.Add((string)row[0]);
            return names;
        }

        private DataTable Tables()
        {
            DataTable table = NewTable("Tables", "TABLE_CATALOG", typeof(string), "TABLE_SCHEMA", typeof(string),
                "TABLE_NAME", typeof(string), "TABLE_TYPE", typeof(string), "DESCRIPTION", typeof(string));
            foreach (string name in TableNames("table"))
                table.Rows.Add(null, null, name, "TABLE", null);
            foreach (string name in TableNames("view"))
                table.Rows.Add(null, null, name, "VIEW", null);
            return table;
        }

        /// <summary>
        /// A column's OLE DB type, length, precision and scale, from its declared SQLite type.
        /// </summary>
        private static void MapType(string declared, out int dataType, out object length, out object precision, out object scale)
        {
            string type = (declared ?? "").ToUpperInvariant();
            Match size = Regex.Match(type, @"\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)");
            length = precision = scale = DBNull.Value;
            if (type.Contains("BIGINT")) dataType = BigInt;
            else if (type.Contains("INT")) dataType = Integer;
            else if (type.Contains("CHAR") || type.Contains("CLOB") || type.Contains("TEXT"))
            {
                dataType = VarWChar;
                if (size.Success) length = long.Parse(size.Groups[1].Value);
            }
            else if (type.Contains("REAL") || type.Contains("FLOA") || type.Contains("DOUB")) dataType = Double;
            else if (type.Contains("BOOL")) dataType = Boolean;
            else if (type.Contains("DATE") || type.Contains("TIME")) dataType = DBTimeStamp;
            else if (type.Contains("GUID") || type.Contains("UNIQUEIDENTIFIER")) dataType = Guid;
            else if (type.Contains("DEC") || type.Contains("NUM"))
            {
                dataType = Numeric;
                if (size.Success)
                {
                    precision = int.Parse(size.Groups[1].Value);
                    scale = size.Groups[2].Success ? int.Parse(size.Groups[2].Value) : 0;
                }
            }
            else dataType = VarBinary;
        }

        private DataTable Columns()
        {
            DataTable table = NewTable("Columns", "TABLE_CATALOG", typeof(string), "TABLE_SCHEMA", typeof(string), "TABLE_NAME", typeof(string),
                "COLUMN_NAME", typeof(string), "ORDINAL_POSITION", typeof(long), "COLUMN_HASDEFAULT", typeof(bool), "COLUMN_DEFAULT", typeof(string),
                "IS_NULLABLE", typeof(bool), "DATA_TYPE", typeof(int), "CHARACTER_MAXIMUM_LENGTH", typeof(long),
                "NUMERIC_PRECISION", typeof(int), "NUMERIC_SCALE", typeof(int), "DESCRIPTION", typeof(string));
            foreach (string name in TableNames("table"))
            {
                // table_info: cid, name, type, notnull, dflt_value, pk
                foreach (object[] column in Query("pragma table_info(" + Quote(name) + ")"))
                {
                    int dataType;
                    object length, precision, scale;
                    MapType(column[2] as string, out dataType, out length, out precision, out scale);
                    table.Rows.Add(null, null, name, column[1], Convert.ToInt64(column[0]) + 1, column[4] != DBNull.Value,
                        column[4] == DBNull.Value ? null : column[4].ToString(), Convert.ToInt64(column[3]) == 0,
                        dataType, length, precision, scale, null);
                }
            }
            return table;
        }

        /// <summary>
        /// The primary-key columns of a table in key order (table_info's pk is the 1-based position).
        /// </summary>
        private List<string> PrimaryKeyColumns(string tableName)
        {
            SortedDictionary<long, string> columns = new SortedDictionary<long, string>();
            foreach (object[] column in Query("pragma table_info(" + Quote(tableName) + ")"))
            {
                long pk = Convert.ToInt64(column[5]);
                if (pk > 0)
                    columns.Add(pk, (string)column[1]);
            }
            return new List<string>(columns.Values);
        }

        private DataTable Indexes()
        {
            DataTable table = NewTable("Indexes", "TABLE_CATALOG", typeof(string), "TABLE_SCHEMA", typeof(string), "TABLE_NAME", typeof(string),
                "INDEX_NAME", typeof(string), "TYPE", typeof(int), "PRIMARY_KEY", typeof(bool), "UNIQUE", typeof(bool),
                "COLUMN_NAME", typeof(string), "ORDINAL_POSITION", typeof(long));
            foreach (string name in TableNames("table"))
            {
                List<string> pk = PrimaryKeyColumns(name);
                for (int i = 0; i < pk.Count; i++)
                    table.Rows.Add(null, null, name, "PK_" + name, 1, true, true, pk[i], i + 1);
                // index_list: seq, name, unique, origin ('c' created, 'u' unique constraint, 'pk')
                foreach (object[] index in Query("pragma index_list(" + Quote(name) + ")"))
                {
                    if (index.Length > 3 && "pk".Equals(index[3]))
                        continue;
                    string indexName = (string)index[1];
                    // index_info: seqno, cid, name
                    foreach (object[] column in Query("pragma index_info(" + Quote(indexName) + ")"))
                        table.Rows.Add(null, null, name, indexName, 1, false, Convert.ToInt64(index[2]) != 0, column[2], Convert.ToInt64(column[0]) + 1);
                }
            }
            return table;
        }

        /// <summary>
        /// SQLite keeps no names for foreign keys; each is named FK_table_id.
        /// </summary>
        private DataTable ForeignKeys()
        {
            DataTable table = NewTable("ForeignKeys", "PK_TABLE_CATALOG", typeof(string), "PK_TABLE_SCHEMA", typeof(string), "PK_TABLE_NAME", typeof(string),
                "PK_COLUMN_NAME", typeof(string), "FK_TABLE_CATALOG", typeof(string), "FK_TABLE_SCHEMA", typeof(string), "FK_TABLE_NAME", typeof(string),
                "FK_COLUMN_NAME", typeof(string), "ORDINAL", typeof(long), "UPDATE_RULE", typeof(string), "DELETE_RULE", typeof(string),
                "PK_NAME", typeof(string), "FK_NAME", typeof(string));
            foreach (string name in TableNames("table"))
            {
                // foreign_key_list: id, seq, table, from, to, on_update, on_delete, match
                foreach (object[] fk in Query("pragma foreign_key_list(" + Quote(name) + ")"))
                {
                    string parent = (string)fk[2];
                    int seq = Convert.ToInt32(fk[1]);
                    // A key written without parent columns refers to the parent's primary key.
                    object parentColumn = fk[4] != DBNull.Value ? fk[4] : PrimaryKeyColumns(parent)[seq];
                    table.Rows.Add(null, null, parent, parentColumn, null, null, name, fk[3], seq + 1, fk[5], fk[6],
                        "PK_" + parent, "FK_" + name + "_" + fk[0]);
                }
            }
            return table;
        }
    }
}
