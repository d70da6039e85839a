' Wraps the DAO engine, its databases and the database collection behind the IDAO interfaces so
' callers never touch DAO types directly. AceDatabaseManager owns one DBEngine and is the entry
' point: its OpenDatabase and CreateDatabase getters hand back AceDatabase wrappers, and its
' Databases getter exposes the default workspace's open databases through AceDatabases and
' JetDatabasesEnumerator. AceDatabase forwards each call to its DAO Database and wraps any DAO
' object it returns in the matching Ace wrapper. Every wrapped call catches failures and rethrows
' a plain Exception whose message names the member and appends the original message text; the
' original exception is not attached as InnerException.
Option Strict On

Imports dalnoNex.IDAO
Imports dalnoNex.IDAO.IDAO_Constants
Imports System.Runtime.InteropServices
Imports DAO = Microsoft.Office.Interop.Access.Dao

Namespace ACE


    ''' <summary>
    ''' AutoDual makes COM generate a dual class interface, so COM clients can call these members
    ''' early-bound as well as through IDispatch.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class AceDatabase
        Implements IDatabase

#Region " Private Fields "
        ''' <summary>
        ''' Created fresh by the parameterless constructor, so every instance starts with its own
        ''' connection object unless a caller replaces it through Connection.
        ''' </summary>
        Private _Connection As RAL.CRALConnection
        ''' <summary>
        ''' The live DAO database that almost every member forwards to. It stays Nothing after the
        ''' parameterless constructor, so members other than Connection and LanguageEnumToString
        ''' fail with a wrapped error until a database is supplied.
        ''' </summary>
        Private _Database As Microsoft.Office.Interop.Access.Dao.Database
#End Region

#Region "Ctors/Dtors"
        Public Sub New()
            Try
                _Connection = New RAL.CRALConnection
                _Database = Nothing
            Catch ex As Exception
                Throw New Exception("Error in AceDatabase.New(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Chains to New() first, so the connection object exists before the DAO database is
        ''' stored. The argument is only read, not replaced.
        ''' </summary>
        Public Sub New(ByRef oDatabase As Microsoft.Office.Interop.Access.Dao.Database)
            Me.New()
            Try
                _Database = oDatabase
            Catch ex As Exception
                Throw New Exception("Error in AceDatabase.New(db): " & ex.Message)
            End Try
        End Sub

#End Region

        Public Sub Close() Implements IDatabase.Close
            Try
                _Database.Close()
            Catch ex As Exception
                Throw New Exception("Error in Close(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Plain get and set of the connection object; the Try blocks only rewrap messages.
        ''' </summary>
        Public Property Connection As RAL.CRALConnection Implements IDAO.IDatabase.Connection
            Get
                Try
                    Return _Connection
                Catch ex As Exception
                    Throw New Exception("Error in Connection() get: " & ex.Message)
                End Try
            End Get
            Set(value As RAL.CRALConnection)
                Try
                    _Connection = value
                Catch ex As Exception
                    Throw New Exception("Error in Connection() set: " & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' The value is converted with ToString before it reaches DAO, so an Integer 42 arrives as
        ''' the string "42", while Nothing is passed through as Nothing. The type enum is boxed as
        ''' Object to match the DAO signature. The DAO property is returned wrapped in an
        ''' AceProperty.
        ''' </summary>
        Public Function CreateProperty(Optional pvsName As String = Nothing, Optional pveType As IDAO_Constants.DataTypeEnum = DataTypeEnum.dbTypeNotSet, Optional pvoValue As Object = Nothing, Optional pvbDDL As Boolean = False) As IProperty Implements IDAO.IDatabase.CreateProperty
            Try
                Dim oProp As Microsoft.Office.Interop.Access.Dao.Property = _Database.CreateProperty(pvsName, CType(pveType, Object), If(pvoValue Is Nothing, Nothing, pvoValue.ToString), pvbDDL)
                Dim oPropWrap As IProperty = New AceProperty(oProp)
                Return oPropWrap
            Catch ex As Exception
                Throw New Exception("Error in CreateProperty(): " & ex.Message)
            End Try
        End Function

        Public Function CreateQueryDef(pvsName As String, pvsSQL As String) As IQuerydef Implements IDAO.IDatabase.CreateQueryDef
            Try
                Return New AceQuerydef(_Database.CreateQueryDef(pvsName, pvsSQL))
            Catch ex As Exception
                Throw New Exception("Error in CreateQueryDef(): " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Only the name is given; table, foreign table and attributes are passed as Type.Missing,
        ''' so DAO treats them as omitted and they must be set on the returned relation before it is
        ''' appended.
        ''' </summary>
        Public Function CreateRelation(pvsName As String) As IRelation Implements IDAO.IDatabase.CreateRelation
            ' Stays unassigned if DAO throws, but the Catch always rethrows, so the Return after
            ' the Try is reached only on success.
            Dim NewRelation As IRelation
            Try
                Dim oRelation As Microsoft.Office.Interop.Access.Dao.Relation = _Database.CreateRelation(pvsName, Type.Missing, Type.Missing, Type.Missing)
                NewRelation = New AceRelation(oRelation)
            Catch ex As Exception
                Throw New Exception("Error in CreateRelation(): " & ex.Message)
            End Try
            Return NewRelation
        End Function

        ''' <summary>
        ''' A missing name becomes Type.Missing rather than Nothing, so DAO creates an unnamed
        ''' TableDef instead of receiving a null name.
        ''' </summary>
        Public Function CreateTableDef(Optional pvsTableName As String = Nothing) As ITabledef Implements IDAO.IDatabase.CreateTableDef
            Dim NewTableDef As ITabledef
            Try
                Dim oTabledef As Microsoft.Office.Interop.Access.Dao.TableDef
                ' The explicit check gives a readable message instead of a null reference error.
                ' Because it throws inside the Try, the local Catch rewraps it, so the caller sees
                ' "Error in CreateTableDef(): " followed by the full type name, ".CreateTableDef:
                ' No open database!".
                If _Database Is Nothing Then
                    Dim sError As String = Me.GetType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod.Name & ": No open database!"
                    Throw New Exception(sError)
                End If

                If Not pvsTableName Is Nothing Then
                    oTabledef = _Database.CreateTableDef(pvsTableName, Type.Missing, Type.Missing, Type.Missing)
                Else
                    oTabledef = _Database.CreateTableDef(Type.Missing, Type.Missing, Type.Missing, Type.Missing)
                End If
                NewTableDef = New AceTabledef(oTabledef)
            Catch ex As Exception
                Throw New Exception("Error in CreateTableDef(): " & ex.Message)
            End Try
            Return NewTableDef
        End Function



        Friend Event Database_Close() Implements IDatabase.Database_Close

        ''' <summary>
        ''' The options enum is boxed as Object for the DAO call; the SQL text or query name is
        ''' passed through unchanged.
        ''' </summary>
        Public Sub Execute(pvsSource As String, Optional pveOptions As RecordsetOptionEnum = RecordsetOptionEnum.dbNotSet) Implements IDAO.IDatabase.Execute
            Try
                _Database.Execute(pvsSource, CType(pveOptions, Object))
            Catch ex As Exception
                Throw New Exception("Error in Execute(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Uses the same LanguageConstants.EnumToString helper that
        ''' AceDatabaseManager.CreateDatabase applies to its locale, so both give the same string
        ''' for the same enum value.
        ''' </summary>
        Public Function LanguageEnumToString(pveEnum As LanguageConstants.ABX_DB_LANGUAGE_ENUM) As String Implements IDAO.IDatabase.LanguageEnumToString
            Try
                Return LanguageConstants.EnumToString(pveEnum)
            Catch ex As Exception
                Throw New Exception("Error in LanguageEnumToString(): " & ex.Message)
            End Try
        End Function

        Public ReadOnly Property Name As String Implements IDAO.IDatabase.Name
            Get
                Try
                    Return _Database.Name
                Catch ex As Exception
                    Throw New Exception("Error in Name(): " & ex.Message)
                End Try
            End Get
        End Property

        Public Sub NewPassword(pvsOldPassword As String, pvsNewPassword As String) Implements IDAO.IDatabase.NewPassword
            Try
                _Database.NewPassword(pvsOldPassword, pvsNewPassword)
            Catch ex As Exception
                Throw New Exception("Error in NewPassword(): " & ex.Message)
            End Try
        End Sub

        Public ReadOnly Property OpenDatabase(pvsName As String, Optional pvbReadOnly As Boolean = False) As IDatabase
            Get
                Throw New NotImplementedException("OpenDatabase()")
            End Get
        End Property

        ''' <summary>
        ''' Type and options are boxed as Object and the fourth DAO argument, the lock-edit value,
        ''' is passed as Type.Missing so DAO applies its own default. The resulting DAO recordset is
        ''' returned inside a new AceRecordset.
        ''' </summary>
        Public Function OpenRecordset(pvsSource As String, Optional pveType As RecordsetTypeEnum = RecordsetTypeEnum.dbNotSet, Optional pveOptions As RecordsetOptionEnum = RecordsetOptionEnum.dbNotSet) As IRecordset Implements IDAO.IDatabase.OpenRecordset
            Try
                Dim oRecordset As Microsoft.Office.Interop.Access.Dao.Recordset
                oRecordset = _Database.OpenRecordset(pvsSource, CType(pveType, Object), CType(pveOptions, Object), Type.Missing)
                Dim NewRecordset As New AceRecordset(oRecordset)
                Return NewRecordset
            Catch ex As Exception
                Throw New Exception("Error in OpenRecordset(): " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Each read builds a new AceProperties around the live DAO collection, so the wrapper
        ''' object differs on every access while the underlying properties stay shared.
        ''' </summary>
        Public ReadOnly Property Properties As IProperties Implements IDAO.IDatabase.Properties
            Get
                Try
                    Return New AceProperties(_Database.Properties)
                Catch ex As Exception
                    Throw New Exception("Error in Properties() get: " & ex.Message)
                End Try
            End Get
        End Property


        ''' <summary>
        ''' As with Properties, every access returns a new wrapper over the same live DAO QueryDefs
        ''' collection.
        ''' </summary>
        Public ReadOnly Property QueryDefs As IQuerydefs Implements IDAO.IDatabase.QueryDefs
            Get
                Try
                    Return New AceQuerydefs(_Database.QueryDefs)
                Catch ex As Exception
                    Throw New Exception("Error in QueryDefs() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' New wrapper on each access over the DAO Recordsets collection of this database.
        ''' </summary>
        Public ReadOnly Property RecordSets As IRecordsets Implements IDAO.IDatabase.RecordSets
            Get
                Try
                    Return New AceRecordsets(_Database.Recordsets)
                Catch ex As Exception
                    Throw New Exception("Error in RecordSets() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' New wrapper on each access over the DAO Relations collection.
        ''' </summary>
        Public ReadOnly Property Relations As IRelations Implements IDAO.IDatabase.Relations
            Get
                Try
                    Return New AceRelations(_Database.Relations)
                Catch ex As Exception
                    Throw New Exception("Error in Relations() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' New wrapper on each access over the DAO TableDefs collection, so tables appended through
        ''' one wrapper are visible through the next.
        ''' </summary>
        Public ReadOnly Property TableDefs As ITabledefs Implements IDAO.IDatabase.TableDefs
            Get
                Try
                    Return New AceTabledefs(_Database.TableDefs)
                Catch ex As Exception
                    Throw New Exception("Error in TableDefs() get: " & ex.Message)
                End Try
            End Get
        End Property


        ''' <summary>
        ''' Straight pass-through of the DAO flag telling whether this database supports
        ''' transactions.
        ''' </summary>
        Public ReadOnly Property Transactions As Boolean Implements IDAO.IDatabase.Transactions
            Get
                Try
                    Return _Database.Transactions
                Catch ex As Exception
                    Throw New Exception("Error in Transactions() get: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property Updatable As Boolean Implements IDAO.IDatabase.Updatable
            Get
                Try
                    Return _Database.Updatable
                Catch ex As Exception
                    Throw New Exception("Error in Updatable() get: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property Version As String Implements IDAO.IDatabase.Version
            Get
                Try
                    Return _Database.Version
                Catch ex As Exception
                    Throw New Exception("Error in Version() get: " & ex.Message)
                End Try
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds the single DBEngine that every database and transaction call of this manager goes
    ''' through.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class AceDatabaseManager
        Implements IDatabaseManager

#Region " Private Fields "
        Private _DaoDBM As DAO.DBEngine
#End Region

#Region "Ctors/Dtors"
        Public Sub New()
            ' Each manager creates its own DBEngine through COM interop; the constructor has no
            ' Try, so a failure here surfaces as the original exception.
            _DaoDBM = New DAO.DBEngine
        End Sub
#End Region

        ''' <summary>
        ''' BeginTrans, CommitTrans and Rollback act on the DBEngine, which DAO applies to its
        ''' default workspace, so the transaction covers databases opened through this manager.
        ''' Callers must pair each BeginTrans with CommitTrans or Rollback.
        ''' </summary>
        Public Sub BeginTrans() Implements IDatabaseManager.BeginTrans
            Try
                _DaoDBM.BeginTrans()
            Catch ex As Exception
                Throw New Exception("Error in BeginTrans(): " & ex.Message)
            End Try

        End Sub

        Public Sub CommitTrans() Implements IDAO.IDatabaseManager.CommitTrans
            Try
                ' An option value of 0 is passed explicitly because the interop signature requires
                ' the argument.
                _DaoDBM.CommitTrans(0)
            Catch ex As Exception
                Throw New Exception("Error in CommitTrans(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Arguments go to DAO unchanged: a Nothing locale is passed as Nothing and the default
        ''' options ask DAO to keep the source's format.
        ''' </summary>
        Public Sub CompactDatabase(SrcName As String, DstName As String, Optional Locale As String = Nothing, Optional Options As DatabaseTypeEnum = DatabaseTypeEnum.dbSameAsSourceDb) Implements IDatabaseManager.CompactDatabase
            Try
                _DaoDBM.CompactDatabase(SrcName, DstName, Locale, Options)
            Catch ex As Exception
                Throw New Exception("Error in CompactDatabase(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Exposed as a read-only parameterised property, so every read of it calls DAO
        ''' CreateDatabase again. The locale enum is first turned into its string form by
        ''' LanguageConstants.EnumToString, and the new DAO database comes back wrapped in an
        ''' AceDatabase.
        ''' </summary>
        Public ReadOnly Property CreateDatabase(pvsName As String, pveLocale As LanguageConstants.ABX_DB_LANGUAGE_ENUM, Optional pveOptions As DatabaseTypeEnum = DatabaseTypeEnum.dbVersion30) As IDatabase Implements IDatabaseManager.CreateDatabase
            Get
                Try
                    Dim oNewDB As Microsoft.Office.Interop.Access.Dao.Database = _DaoDBM.CreateDatabase(pvsName, LanguageConstants.EnumToString(pveLocale), pveOptions)
                    Dim oNewDBWrap As New AceDatabase(oNewDB)
                    Return oNewDBWrap
                Catch ex As Exception
                    Throw New Exception("Error in CreateDatabase() get: " & ex.Message)
                End Try
            End Get
        End Property

        Public ReadOnly Property Databases As IDatabases Implements IDatabaseManager.Databases
            Get
                Try
                    ' Workspace 0 is the engine's default workspace, which holds databases opened
                    ' or created through this engine.
                    Dim NewJetDatabases As Microsoft.Office.Interop.Access.Dao.Databases = _DaoDBM.Workspaces.Item(0).Databases
                    Return New AceDatabases(NewJetDatabases)
                Catch ex As Exception
                    Throw New Exception("Error in Databases() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Also a property, so every read opens the file again and returns a new AceDatabase around
        ''' a new DAO Database. All four arguments go to DAO unchanged, including the empty connect
        ''' string default.
        ''' </summary>
        Public ReadOnly Property OpenDatabase(pvsName As String, Optional pvbExclusive As Boolean = False, Optional pvbReadOnly As Boolean = False, Optional pvsConnect As String = "") As IDatabase Implements IDatabaseManager.OpenDatabase
            Get
                Try
                    Dim oDatabase As DAO.Database = _DaoDBM.OpenDatabase(pvsName, pvbExclusive, pvbReadOnly, pvsConnect)
                    Return New AceDatabase(oDatabase)
                Catch ex As Exception
                    Throw New Exception("Error in OpenDatabase(): " & ex.Message)
                End Try
            End Get
        End Property

        Public Sub Rollback() Implements IDatabaseManager.Rollback
            Try
                _DaoDBM.Rollback()
            Catch ex As Exception
                Throw New Exception("Error in Rollback(): " & ex.Message)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Adapts a DAO Databases collection to IDatabases and makes it enumerable from both .NET and
    ''' COM.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class AceDatabases
        Implements IDatabases

#Region " Private Fields "
        Private _Databases As DAO.Databases
#End Region

#Region " Ctors/Dtors "
        Public Sub New()
            _Databases = Nothing
        End Sub

        Public Sub New(pDatabases As DAO.Databases)
            Me.New()
            Try
                _Databases = pDatabases
            Catch ex As Exception
                Throw New Exception("Error in New(): " & ex.Message)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Body is empty.
        ''' </summary>
        Public Sub Add(poDatabase As IDatabase) Implements IDatabases.Add

        End Sub

        Public ReadOnly Property Count As Integer Implements IDatabases.Count
            Get
                Try
                    Return _Databases.Count
                Catch ex As Exception
                    Throw New Exception("Error in Count() get: " & ex.Message)
                End Try
            End Get
        End Property

        Public Function Exists(pvsName As String) As Boolean Implements IDatabases.Exists
            Throw New NotImplementedException("Exists")
        End Function

        ''' <summary>
        ''' Looks up by zero-based position in the DAO collection. Each call wraps the result in a
        ''' new AceDatabase, so two reads of the same index give different wrapper objects over the
        ''' same DAO database.
        ''' </summary>
        Public ReadOnly Property Item(pviIndex As Integer) As IDatabase Implements IDatabases.Item
            Get
                Try
                    Dim oDatabase As Microsoft.Office.Interop.Access.Dao.Database
                    oDatabase = _Databases.Item(pviIndex)
                    Return New AceDatabase(oDatabase)
                Catch ex As Exception
                    Throw New Exception("Error in Item(Int) get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Same lookup by database name; a name DAO cannot find raises a DAO error that is
        ''' rewrapped here.
        ''' </summary>
        Public ReadOnly Property Item(pvsIndex As String) As IDatabase Implements IDatabases.Item
            Get
                Try
                    Dim oDatabase As Microsoft.Office.Interop.Access.Dao.Database
                    oDatabase = _Databases.Item(pvsIndex)
                    Return New AceDatabase(oDatabase)
                Catch ex As Exception
                    Throw New Exception("Error in Item(String) get: " & ex.Message)

                End Try
            End Get
        End Property

        ''' <summary>
        ''' DispId -4 is the standard COM DISPID_NEWENUM, and the custom marshaler converts the
        ''' returned IEnumerator into an IEnumVARIANT. Together they let COM clients iterate this
        ''' collection with For Each.
        ''' </summary>
        <System.Runtime.InteropServices.DispIdAttribute(-4)>
        Public Function GetEnumerator() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler,CustomMarshalers,Version=2.0.0.0, Culture=Neutral, PublicKeyToken=b03f5f7f11d50a3a")> System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Try
                Return New JetDatabasesEnumerator(_Databases)
            Catch ex As Exception
                Throw New Exception("Error in GetEnumerator(): " & ex.Message)
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Walks a DAO Databases collection by index and hands out a new AceDatabase wrapper for the
    ''' current item.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class JetDatabasesEnumerator
        Implements IEnumerator, IDisposable
#Region " Private Fields "
        ''' <summary>
        ''' Starts one before the first item, as IEnumerator requires, so the first MoveNext lands
        ''' on index 0.
        ''' </summary>
        Private _Position As Integer = -1
        Private _Items As DAO.Databases
#End Region

#Region " Ctors/Dtors "
        Public Sub New(poDbCollection As DAO.Databases)
            Try
                _Items = poDbCollection
            Catch ex As Exception
                Throw New Exception("Error in New(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Drops the collection reference and forces a garbage collection. After this, MoveNext and
        ''' Current fail on the missing collection and report wrapped errors.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Items = Nothing
            GC.Collect()
        End Sub

#End Region

        ''' <summary>
        ''' Reads the live collection at the current index rather than a snapshot, so databases
        ''' closed during enumeration shift the indices. Calling it before the first MoveNext uses
        ''' index -1 and raises a wrapped DAO error.
        ''' </summary>
        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Try
                    Dim oDatabase As DAO.Database = _Items.Item(_Position)
                    Dim oDatabaseWrap As New AceDatabase(oDatabase)
                    Return oDatabaseWrap
                Catch ex As Exception
                    Throw New Exception("Error in Current() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Advances first and then compares with the current Count. For two open databases the
        ''' calls return True (index 0), True (index 1), then False (index 2).
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Try
                _Position += 1
                If _Position < _Items.Count Then Return True Else Return False
            Catch ex As Exception
                Throw New Exception("Error in MoveNext(): " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Returns to the before-first position, so the next MoveNext starts again at index 0.
        ''' </summary>
        Public Sub Reset() Implements IEnumerator.Reset
            Try
                _Position = -1
            Catch ex As Exception
                Throw New Exception("Error in Reset(): " & ex.Message)
            End Try
        End Sub

    End Class

End Namespace
