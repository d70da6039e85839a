Imports dalnoNex.IDAO
Imports Dao = Microsoft.Office.Interop.Access.Dao

''' <summary>
''' 023: makes the database where the file is missing (CUSTOMER, ORDERS with a foreign key and an
''' index, a query) and uses a file that is there as it is; opens it through DatabaseManager (the
''' DAO path, SQLite behind the DAO stand-in) and lists its tables, fields, indexes, relations and
''' query definitions; then, where it has no SHIPMENT yet, creates the table SHIPMENT with fields, a
''' primary key, an index, a relation to ORDERS and a description property, renames a field and
''' lists the definitions again as read back.
''' </summary>
Public Class Part023

    Public Shared Function Run(ByVal args() As String) As Integer
        Dim path As String = If(args.Length > 0, args(0), IO.Path.Combine(IO.Path.GetTempPath(), "part023.sqlite"))
        If Not IO.File.Exists(path) Then
            Dim engine As New Dao.DBEngine
            Dim sample As Dao.Database = engine.CreateDatabase(path, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            sample.Execute("CREATE TABLE CUSTOMER (CustomerID LONG PRIMARY KEY, Name TEXT(50) NOT NULL, City TEXT(30))")
            sample.Execute("CREATE TABLE ORDERS (OrderID LONG PRIMARY KEY, CustomerID LONG, Amount DOUBLE, CONSTRAINT CustomerOrders FOREIGN KEY (CustomerID) REFERENCES CUSTOMER (CustomerID))")
            sample.Execute("CREATE INDEX ByCustomer ON ORDERS (CustomerID)")
            sample.Execute("INSERT INTO CUSTOMER VALUES (1, 'Ada', 'Leeds'), (2, 'Ben', 'York')")
            sample.Execute("INSERT INTO ORDERS VALUES (10, 1, 12.5), (11, 1, 99), (12, 2, 40)")
            sample.CreateQueryDef("BigOrders", "SELECT OrderID, Amount FROM ORDERS WHERE Amount > 20")
            sample.Close()
        End If

        ' Open and read the definitions.
        Dim manager As New DatabaseManager
        Dim db As IDatabase = manager.OpenDatabase(path)
        Console.WriteLine("Opened {0}", db.Name)
        List(db)
        If db.TableDefs.Cast(Of ITabledef)().Any(Function(t) String.Equals(t.Name, "SHIPMENT", StringComparison.OrdinalIgnoreCase)) Then
            Console.WriteLine("SHIPMENT is there already (an earlier run?): nothing is changed.")
            db.Close()
            Return 0
        End If

        ' A new table with fields and a primary key, an index on it, a relation and a property.
        Dim table As ITabledef = db.CreateTableDef("SHIPMENT")
        table.Fields.Append(table.CreateField("ShipID", IDAO_Constants.DataTypeEnum.dbLong))
        table.Fields.Append(table.CreateField("OrderID", IDAO_Constants.DataTypeEnum.dbLong))
        table.Fields.Append(table.CreateField("Carrier", IDAO_Constants.DataTypeEnum.dbText, 40))
        Dim key As IIndex = table.CreateIndex("PrimaryKey")
        key.Primary = True
        key.Fields.Append(key.CreateField("ShipID"))
        table.Indexes.Append(key)
        db.TableDefs.Append(table)

        Dim stored As ITabledef = db.TableDefs("SHIPMENT")
        Dim byOrder As IIndex = stored.CreateIndex("ByOrder")
        byOrder.Fields.Append(byOrder.CreateField("OrderID"))
        stored.Indexes.Append(byOrder)
        stored.Fields.Append(stored.CreateField("Shipped", IDAO_Constants.DataTypeEnum.dbBoolean))
        stored.Fields("Carrier").Name = "Courier"
        stored.Properties.Append(stored.CreateProperty("Description", IDAO_Constants.DataTypeEnum.dbText, "Shipments of orders"))

        Dim relation As IRelation = db.CreateRelation("OrderShipments")
        relation.Table = "ORDERS"
        relation.ForeignTable = "SHIPMENT"
        Dim link As IField = relation.CreateField("OrderID")
        link.ForeignName = "OrderID"
        relation.Fields.Append(link)
        db.Relations.Append(relation)
        db.Close()

        Console.WriteLine()
        Console.WriteLine("After creating SHIPMENT, read back:")
        db = manager.OpenDatabase(path)
        List(db)
        db.Close()
        Return 0
    End Function

    Private Shared Sub List(ByVal db As IDatabase)
        For Each t As ITabledef In db.TableDefs
            Console.WriteLine("Table {0} ({1} rows)", t.Name, t.RecordCount)
            For Each f As IField In t.Fields
                Console.WriteLine("  field {0} {1}({2}){3}", f.Name, f.Type, f.Size, If(f.Required, " required", ""))
            Next
            For Each i As IIndex In t.Indexes
                Console.WriteLine("  index {0}{1}{2} on {3}", i.Name, If(i.Primary, " primary", ""), If(i.Unique, " unique", ""), Names(i.Fields))
            Next
            For Each p As IProperty In t.Properties
                Console.WriteLine("  property {0} = {1}", p.Name, p.Value)
            Next
        Next
        For Each r As IRelation In db.Relations
            Dim pairs As New List(Of String)
            For Each f As IField In r.Fields
                pairs.Add(f.Name & "=" & f.ForeignName)
            Next
            Console.WriteLine("Relation {0}: {1} -> {2} on {3}", r.Name, r.Table, r.ForeignTable, String.Join(", ", pairs))
        Next
        For Each q As IQuerydef In db.QueryDefs
            Console.WriteLine("Query {0}: {1} (fields {2})", q.Name, q.SQL, Names(q.Fields))
        Next
    End Sub

    Private Shared Function Names(ByVal fields As IFields) As String
        Dim list As New List(Of String)
        For Each f As IField In fields
            list.Add(f.Name)
        Next
        Return String.Join(", ", list)
    End Function

End Class
