using System;
using System.Collections.Generic;
using System.Data;
using Bentley.EC.DBStructure;
using Bentley.EC.SchemaMapping;
using Bentley.EC.SchemaMapping.SQLBuilder;
using Mono.Data.Sqlite;
using Xunit;

namespace BackEnd.Tests
{
    /// <summary>007's SQL builder: statements of a generated class map with a where clause, run against SQLite.</summary>
    public class SQLStatementBuilderTests
    {
        private static ECClassMap CustomerMap(out SQLStatementBuilder builder)
        {
            DatabaseCollection databases = new DatabaseCollection();
            Table customer = databases.Add("SHOP").Tables.Add("CUSTOMER");
            customer.Columns.Add("ID").Type.DbTypeStr = "Int32";
            customer.Columns.Add("NAME").Type.DbTypeStr = "String";
            customer.Columns.Add("CITY").Type.DbTypeStr = "String";
            customer.CreatePrimaryKey("PK_CUSTOMER");
            customer.PrimaryKey.Columns.Add(customer.Columns["ID"]);
            ECClassMap map = new DBSchemaGenerator(databases, "Shop").SchemaMap.ClassMaps["Shop.01.00:CUSTOMER"];
            foreach (ECPropertyMap propertyMap in map.PropertyMaps)
                propertyMap.IsReadOnly = propertyMap.ECPropertyName == "ID";
            map.SelectStatement.Where = "CUSTOMER.CITY <> 'Nowhere'";
            builder = new SQLStatementBuilder(databases, new DBOptions());
            return map;
        }

        /// <summary>Runs a statement, giving each column reference the value of that column in row.</summary>
        private static IDataReader Run(SqliteConnection connection, StatementAndParams statement, Dictionary<string, object> row, bool query)
        {
            SqliteCommand command = new SqliteCommand(statement.Statement, connection);
            foreach (object parameter in statement.Parameters)
            {
                ColumnValueReferenceToken reference = parameter as ColumnValueReferenceToken;
                command.Parameters.Add(new SqliteParameter { Value = reference == null ? parameter : row[reference.ReferencedColumn.FullName] });
            }
            if (query)
                return command.ExecuteReader();
            Assert.Equal(1, command.ExecuteNonQuery());
            return null;
        }

        private static Dictionary<string, object> Row(int id, string name, string city)
        {
            return new Dictionary<string, object> { { "CUSTOMER.ID", id }, { "CUSTOMER.NAME", name }, { "CUSTOMER.CITY", city } };
        }

        [Fact]
        public void StatementsOfAClassMapWithAWhereClauseRunOnSqlite()
        {
            SQLStatementBuilder builder;
            ECClassMap map = CustomerMap(out builder);
            using (SqliteConnection connection = new SqliteConnection("Data Source=:memory:"))
            {
                connection.Open();
                new SqliteCommand("CREATE TABLE CUSTOMER (ID INTEGER PRIMARY KEY, NAME TEXT, CITY TEXT)", connection).ExecuteNonQuery();
                StatementAndParams insert = Assert.Single(builder.GetStatementsByType(CommitOperationType.Insert, map, null, null));
                Assert.Equal("INSERT INTO CUSTOMER (ID, CITY, NAME) VALUES (?, ?, ?)", insert.Statement);
                Run(connection, insert, Row(1, "Ann", "Oslo"), false);
                Run(connection, insert, Row(2, "Bob", "Nowhere"), false);
                Run(connection, insert, Row(3, "Bea", "Rome"), false);
                Run(connection, insert, Row(4, "Cid", "Oslo"), false);
                Run(connection, Assert.Single(builder.GetStatementsByType(CommitOperationType.Update, map, null, null)), Row(3, "Bea", "Bergen"), false);
                Run(connection, Assert.Single(builder.GetStatementsByType(CommitOperationType.Delete, map, null, null)), Row(4, null, null), false);

                TokenSequence where = new TokenSequence();
                where.AppendTableColumn(new TableColumn("CUSTOMER", "NAME"));
                where.AppendRelationalOperator(ValueComparisonOperation.LIKE);
                where.AppendValue("B%");
                where.AppendLogicalOperator("or");
                where.AppendTableColumn(new TableColumn("CUSTOMER", "ID"));
                where.AppendRelationalOperator(ValueComparisonOperation.ANY_OF);
                where.AppendValues(new List<object> { 1, 4 }.GetEnumerator());
                StatementAndParams select = builder.GetSelectStatement(map, where);
                Assert.Equal("SELECT CUSTOMER.ID, CUSTOMER.CITY, CUSTOMER.NAME FROM CUSTOMER WHERE (CUSTOMER.CITY <> 'Nowhere') AND (CUSTOMER.NAME LIKE ? OR CUSTOMER.ID IN (?, ?))",
                    select.Statement);
                ListOfColumns columns = builder.GetClassMapStdColumns(map);
                List<string> rows = new List<string>();
                using (IDataReader reader = Run(connection, select, null, true))
                    while (reader.Read())
                        rows.Add(reader[columns.IndexOf(new TableColumn("CUSTOMER", "NAME"))] + "@" + reader[columns.IndexOf(new TableColumn("CUSTOMER", "CITY"))]);
                Assert.Equal(new[] { "Ann@Oslo", "Bea@Bergen" }, rows.ToArray());

                using (IDataReader reader = Run(connection, builder.GetCountStatement(map, where), null, true))
                    Assert.True(reader.Read() && Convert.ToInt32(reader[0]) == 2);
            }
        }

        [Fact]
        public void MapsThatCannotBeWrittenAreRefused()
        {
            SQLStatementBuilder builder;
            ECClassMap map = CustomerMap(out builder);
            foreach (ECPropertyMap propertyMap in map.PropertyMaps)
                propertyMap.IsReadOnly = true;
            Assert.Throws<SQLStatementBuilderException>(() => builder.GetStatementsByType(CommitOperationType.Update, map, null, null));
            map.Instance.ID.Clear();
            Assert.Throws<SchemaMapException>(() => builder.GetSelectStatement(map, null));
            map.Tables.Clear();
            Assert.Throws<SchemaMapException>(() => builder.GetStatementsByType(CommitOperationType.Delete, map, null, null));

            TokenSequence unresolved = new TokenSequence();
            unresolved.AppendPropertyReference("NAME");
            unresolved.AppendRelationalOperator(ValueComparisonOperation.EQUAL);
            unresolved.AppendValuesList(new List<object> { "Ann" });
            Assert.Throws<SQLStatementBuilderException>(() => builder.GetSelectStatement(CustomerMap(out builder), unresolved));
        }
    }
}
