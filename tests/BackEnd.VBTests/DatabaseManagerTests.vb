Imports dalnoNex.IDAO
Imports Xunit
Imports Dao = Microsoft.Office.Interop.Access.Dao

''' <summary>Databases opened through DatabaseManager (the DAO path) and their definitions.</summary>
Public Class DatabaseManagerTests

    Private ReadOnly _File As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sqlite")

    Public Sub New()
        Dim db As Dao.Database = New Dao.DBEngine().CreateDatabase(_File, "")
        db.Execute("CREATE TABLE CUSTOMER (CustomerID LONG PRIMARY KEY, Name TEXT(50) NOT NULL)")
        db.Execute("CREATE TABLE ORDERS (OrderID LONG PRIMARY KEY, CustomerID LONG, Amount DOUBLE, CONSTRAINT CustomerOrders FOREIGN KEY (CustomerID) REFERENCES CUSTOMER (CustomerID))")
        db.Execute("CREATE INDEX ByCustomer ON ORDERS (CustomerID)")
        db.Execute("INSERT INTO CUSTOMER VALUES (1, 'Ada')")
        db.CreateQueryDef("BigOrders", "SELECT OrderID, Amount FROM ORDERS WHERE Amount > 20")
        db.Close()
    End Sub

    Private Shared Function Names(ByVal items As IEnumerable) As String
        Dim list As New List(Of String)
        For Each item As Object In items
            list.Add(item.Name)
        Next
        Return String.Join(",", list)
    End Function

    <Fact>
    Public Sub OpensAFileAndReadsTablesFieldsIndexesRelationsAndQueries()
        Dim db As IDatabase = New DatabaseManager().OpenDatabase(_File)
        Assert.Equal("CUSTOMER,ORDERS", Names(db.TableDefs))
        Dim orders As ITabledef = db.TableDefs("orders")
        Assert.Equal("OrderID,CustomerID,Amount", Names(orders.Fields))
        Assert.Equal(IDAO_Constants.DataTypeEnum.dbDouble, orders.Fields("Amount").Type)
        Assert.Equal(50, db.TableDefs("CUSTOMER").Fields("Name").Size)
        Assert.True(db.TableDefs("CUSTOMER").Fields("Name").Required)
        Assert.Equal("PrimaryKey,ByCustomer", Names(orders.Indexes))
        Assert.True(orders.Indexes("PrimaryKey").Primary)
        Assert.Equal("CustomerID", Names(orders.Indexes("ByCustomer").Fields))
        Dim relation As IRelation = db.Relations("CustomerOrders")
        Assert.Equal("CUSTOMER", relation.Table)
        Assert.Equal("ORDERS", relation.ForeignTable)
        Assert.Equal("CustomerID", relation.Fields(0).ForeignName)
        Assert.Equal("SELECT OrderID, Amount FROM ORDERS WHERE Amount > 20", db.QueryDefs("BigOrders").SQL)
        Assert.Equal("OrderID,Amount", Names(db.QueryDefs("BigOrders").Fields))
        db.Close()
    End Sub

    <Fact>
    Public Sub QueryTypeIsTheQueryDefTypeCode()
        Dim db As IDatabase = New DatabaseManager().OpenDatabase(_File)
        Assert.IsType(Of Short)(db.QueryDefs("BigOrders").Type)
        Assert.Equal(0S, db.QueryDefs("BigOrders").Type)
        db.Close()
    End Sub

    <Fact>
    Public Sub CreateDatabaseGivesTheEngineTheLanguagesCollatingOrder()
        Dim manager As New DatabaseManager
        manager.OpenDatabase(_File).Close()
        Dim created As IDatabase = manager.CreateDatabase(_File & ".new", LanguageConstants.ABX_DB_LANGUAGE_ENUM.dbLangGeneral)
        Assert.Equal(0, created.TableDefs.Count)
        created.Close()
    End Sub

    <Fact>
    Public Sub ExecuteWithFailOnErrorChangesNothingWhenARowFails()
        Dim db As IDatabase = New DatabaseManager().OpenDatabase(_File)
        db.Execute("INSERT INTO CUSTOMER VALUES (2, 'Bea')")
        Assert.Throws(Of Exception)(Sub() db.Execute("UPDATE CUSTOMER SET Name = 'Cy', CustomerID = 1", CType(128, IDAO_Constants.RecordsetOptionEnum)))
        Dim rs As IRecordset = db.OpenRecordset("SELECT Name FROM CUSTOMER WHERE CustomerID = 1")
        Assert.Equal("Ada", rs.Fields("Name").Value)
        rs.Close()
        db.Close()
    End Sub

    <Fact>
    Public Sub OdbcConnectStringGoesToTheDaoPath()
        Dim db As IDatabase = New DatabaseManager().OpenDatabase("", False, False, " odbc;DBQ=" & _File)
        Assert.Equal(2, db.TableDefs.Count)
        db.Close()
    End Sub

    <Fact>
    Public Sub CreatesAndChangesDefinitionsThatReadBack()
        Dim manager As New DatabaseManager
        Dim db As IDatabase = manager.OpenDatabase(_File)
        Dim table As ITabledef = db.CreateTableDef("SHIPMENT")
        table.Fields.Append(table.CreateField("ShipID", IDAO_Constants.DataTypeEnum.dbLong))
        table.Fields.Append(table.CreateField("OrderID", IDAO_Constants.DataTypeEnum.dbLong))
        table.Fields.Append(table.CreateField("Carrier", IDAO_Constants.DataTypeEnum.dbText, 40))
        Dim key As IIndex = table.CreateIndex("PrimaryKey")
        key.Primary = True
        key.Fields.Append(key.CreateField("ShipID"))
        table.Indexes.Append(key)
        db.TableDefs.Append(table)
        Assert.Equal(3, db.TableDefs.Count)
        Assert.Equal("SHIPMENT", db.TableDefs("shipment").Name)

        Dim stored As ITabledef = db.TableDefs("SHIPMENT")
        Dim byOrder As IIndex = stored.CreateIndex("ByOrder")
        byOrder.Fields.Append(byOrder.CreateField("OrderID"))
        stored.Indexes.Append(byOrder)
        stored.Fields("Carrier").Name = "Courier"
        stored.Properties.Append(stored.CreateProperty("Description", IDAO_Constants.DataTypeEnum.dbText, "Shipments"))
        Dim relation As IRelation = db.CreateRelation("OrderShipments")
        relation.Table = "ORDERS"
        relation.ForeignTable = "SHIPMENT"
        Dim link As IField = relation.CreateField("OrderID")
        link.ForeignName = "OrderID"
        relation.Fields.Append(link)
        db.Relations.Append(relation)
        db.Close()

        db = manager.OpenDatabase(_File)
        Dim shipment As ITabledef = db.TableDefs("SHIPMENT")
        Assert.Equal("ShipID,OrderID,Courier", Names(shipment.Fields))
        Assert.Equal(40, shipment.Fields("Courier").Size)
        Assert.Equal("PrimaryKey,ByOrder", Names(shipment.Indexes))
        Assert.Equal("ByOrder", shipment.Indexes("byorder").Name)
        Assert.True(shipment.Indexes("PrimaryKey").Primary)
        Assert.Equal("Shipments", shipment.Properties.Item("Description").Value)
        Assert.Equal(2, db.Relations.Count)
        Assert.Equal("ORDERS", db.Relations("OrderShipments").Table)
        Assert.Equal("SHIPMENT", db.Relations("OrderShipments").ForeignTable)
        db.Close()
    End Sub

    <Fact>
    Public Sub MissingDatabaseIsReportedByOpenDatabase()
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New DatabaseManager().OpenDatabase(_File & ".missing"))
        Assert.StartsWith("Error in OpenDatabase : Error in OpenDatabase(): Could not find file", ex.Message)
    End Sub

    <Fact>
    Public Sub DuplicateFieldIsRefusedAndTheTableKeepsItsFields()
        Dim db As IDatabase = New DatabaseManager().OpenDatabase(_File)
        Dim customer As ITabledef = db.TableDefs("CUSTOMER")
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() customer.Fields.Append(customer.CreateField("name", IDAO_Constants.DataTypeEnum.dbText)))
        Assert.Equal("Error in Append(): Field 'name' already exists.", ex.Message)
        Assert.Equal("CustomerID,Name", Names(db.TableDefs("CUSTOMER").Fields))
        db.Close()
    End Sub

    <Fact>
    Public Sub RecordsetBookmarksReturnToTheirRowsAndCloseIsAnnounced()
        Dim db As IDatabase = New DatabaseManager().OpenDatabase(_File)
        Dim rs As IRecordset = db.OpenRecordset("CUSTOMER")
        rs.AddNew()
        rs.Fields("CustomerID").Value = 2
        rs.Fields("Name").Value = "Bea"
        rs.Update()
        Dim added As String = rs.LastModified
        rs.MoveFirst()
        Dim first As String = rs.Bookmark
        rs.MoveNext()
        Assert.NotEqual(first, rs.Bookmark)
        rs.Move(0, first)
        Assert.Equal("Ada", rs.Fields("Name").Value)
        rs.Move(0, added)
        Assert.Equal("Bea", rs.Fields("Name").Value)
        Dim closed As Integer = 0
        AddHandler rs.Recordset_Close, Sub() closed += 1
        rs.Close()
        Assert.Equal(1, closed)
        db.Close()
    End Sub

    <Fact>
    Public Sub ChangedFieldsReportIsModifiedAndPropertiesNeedNoValue()
        Dim db As IDatabase = New DatabaseManager().OpenDatabase(_File)
        Dim customer As ITabledef = db.TableDefs("CUSTOMER")
        Dim name As IField = customer.Fields("Name")
        Assert.False(name.IsModified)
        name.Required = False
        Assert.True(name.IsModified)
        Assert.Equal("Note", customer.CreateProperty("Note", IDAO_Constants.DataTypeEnum.dbText).Name)
        Assert.Equal("Note", db.CreateProperty("Note", IDAO_Constants.DataTypeEnum.dbText).Name)
        db.Close()
    End Sub

End Class
