Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Access
Imports dalnoNex.DAL
Imports dalnoNex.IDAO
Imports dalnoNex.IDAO.IDAO_Constants

Namespace ACE
    ''' <summary>
    ''' AutoDual makes COM build a dual class interface from the public members, so changing them
    ''' changes what early-bound COM clients see.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class AceQuerydef : Implements IDAO.IQuerydef
        ''' <summary>
        ''' Nothing after the parameterless constructor; every member then fails with an error that
        ''' names that member.
        ''' </summary>
        Private _Querydef As Dao.QueryDef

        Public Sub New()
            _Querydef = Nothing
        End Sub
        ''' <summary>
        ''' Only the reference is kept, so changes made through the engine show through this
        ''' wrapper.
        ''' </summary>
        Public Sub New(pQuerydef As Dao.QueryDef)
            Me.New()
            Try
                _Querydef = pQuerydef
            Catch ex As Exception
                Throw New Exception("Error in New(querydef): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Closes open Dynasets created using the QueryDef object.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Close() Implements IQuerydef.Close
            Try
                _Querydef.Close()
            Catch ex As Exception
                Throw New Exception("Error in Close(): " & ex.Message)
            End Try
        End Sub

        ''' <summary> 
        ''' Returns or sets a value that can specify 
        ''' (1) the source of records for a table or query, or 
        ''' (2) information about the underlying data source
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns> 
        ''' <remarks></remarks>
        Public Property Connect As String Implements IQuerydef.Connect
            Get
                Try
                    Return _Querydef.Connect
                Catch ex As Exception
                    Throw New Exception("Error in Connect() get: " & ex.Message)
                End Try
            End Get
            Set(pvsValue As String)
                Try
                    _Querydef.Connect = pvsValue
                Catch ex As Exception
                    Throw New Exception("Error in Connect() set: " & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Creates a new user-defined Property object.
        ''' </summary>
        ''' <param name="pvsName"></param>
        ''' <param name="pveType"></param>
        ''' <param name="pvoValue"></param>
        ''' <remarks></remarks>
        Public Function CreateProperty(Optional pvsName As String = "",
                                       Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet,
                                       Optional pvoValue As Object = "",
                                       Optional pvbDDL As Boolean = False) As IDAO.IProperty Implements IDAO.IQuerydef.CreateProperty
            Try
                ' The method is reached through the Dao._QueryDef interface. The value is passed
                ' as its string form, so a Nothing value fails here. With all defaults, the engine
                ' gets an empty name, dbTypeNotSet and an empty string. The type enumeration and
                ' the pvbDDL flag go to the engine unchanged.
                Dim DaoProperty As Dao.Property = CType(_Querydef, Dao._QueryDef).CreateProperty(pvsName, pveType, pvoValue.ToString, pvbDDL)
                Return New AceProperty(DaoProperty)
            Catch ex As Exception
                Throw New Exception("Error in CreateProperty(): " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Returns the date this QueryDef was created.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property DateCreated As Date Implements IQuerydef.DateCreated
            Get
                Try
                    ' The engine returns the date as Object. A value that cannot convert to Date
                    ' throws InvalidCastException, reported as a DateCreated() error.
                    Return CType(_Querydef.DateCreated, Date)
                Catch ex As Exception
                    Throw New Exception("Error in DateCreated() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Runs an SQL action query.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Execute(pvsSource As String, pveOptions As Object) Implements IQuerydef.Execute
            Try
                ' The engine runs this QueryDef's own SQL. Only the options value reaches it,
                ' unchanged.
                CType(_Querydef, Dao._QueryDef).Execute(pveOptions)
            Catch ex As Exception
                Throw New Exception("Error in Execute(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' A collection of Field objects. Use the Fields collection to return a
        ''' Field object for each column in a query.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Fields As IFields Implements IQuerydef.Fields
            Get
                Try
                    ' A new wrapper over the engine's live collection is built on every read;
                    ' wrappers are never cached.
                    Dim oFields As New AceFields(_Querydef.Fields)
                    Return oFields
                Catch ex As Exception
                    Throw New Exception("Error in Fields() get: " & ex.Message)
                End Try
            End Get
            Set(value As IFields)
                Throw New NotImplementedException("Fields() set")
            End Set
        End Property

        ''' <summary>
        ''' Returns an indication of when this query was last changed.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LastUpdated As DateTime Implements IQuerydef.LastUpdated
            Get
                Try
                    ' Same conversion as DateCreated; a value that is not a date is reported as a
                    ' LastUpdated() error.
                    Return CType(_Querydef.LastUpdated, Date)
                Catch ex As Exception
                    Throw New Exception("Error in LastUpdated() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Returns or sets the name of the QueryDef object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Name As String Implements IQuerydef.Name
            Get
                Try
                    Return _Querydef.Name
                Catch ex As Exception
                    Throw New Exception("Error in Name() get: " & ex.Message)
                End Try
            End Get
            Set(value As String)
                Try
                    ' The new name goes straight to the engine; a name it rejects surfaces as a
                    ' Name() set error.
                    _Querydef.Name = value
                Catch ex As Exception
                    Throw New Exception("Error in Name() set: " & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Creates a Recordset object of the appropriate type and returns an object variable that
        ''' represents the new Recordset.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function OpenRecordset(pvsSource As String, pveType As Object, pveOptions As Object, pveLockEdits As Object) As IDAO.IRecordset Implements IDAO.IQuerydef.OpenRecordset
            Try
                ' Type, options and lock values reach the engine unchanged as Object, so they must
                ' be values the engine accepts. The recordset comes from this QueryDef's SQL.
                Dim DaoRecordset As Dao.Recordset = CType(_Querydef, Dao._QueryDef).OpenRecordset(pveType, pveOptions, pveLockEdits)
                Return New AceRecordset(DaoRecordset)
            Catch ex As Exception
                Throw New Exception("Error in OpenRecordset(): " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Properties are defined by both the database and its objects and as user-defined properties.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Properties As IDAO.IProperties Implements IDAO.IQuerydef.Properties
            Get
                Try
                    ' A new wrapper over the engine's live collection is built on every read.
                    Return New AceProperties(_Querydef.Properties)
                Catch ex As Exception
                    Throw New Exception("Error in Properties() get: " & ex.Message)
                End Try
            End Get
            Set(value As IProperties)
                Throw New NotImplementedException("Properties() set")
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the SQL statement that defines a QueryDef object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SQL As String Implements IQuerydef.SQL
            Get
                Try
                    Return _Querydef.SQL
                Catch ex As Exception
                    Throw New Exception("Error in SQL() get: " & ex.Message)
                End Try
            End Get
            Set(pvsValue As String)
                Try
                    ' The statement goes straight to the engine; one it rejects surfaces as an
                    ' SQL() set error.
                    _Querydef.SQL = pvsValue
                Catch ex As Exception
                    Throw New Exception("Error in SQL() set: " & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Returns a generic XmlDocument object containing the entire QueryDef object. This includes
        ''' all metadata and properties for the QueryDef itself, as well as any group-level or
        ''' user-level security applied to the QueryDef.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToXml() As Xml.XmlDocument Implements IQuerydef.ToXml
            Throw New NotImplementedException("ToXml")
        End Function

        ''' <summary>
        ''' Returns the type of a QueryDef.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Type As Short Implements IQuerydef.Type
            Get
                Try
                    ' The engine's query type code (DAO's QueryDefTypeEnum: 0 a select query).
                    Return _Querydef.Type
                Catch ex As Exception
                    Throw New Exception("Error in Type() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Returns True if the data in the records returned by a QueryDef can be modified; otherwise,
        ''' returns False.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Updatable As Boolean Implements IQuerydef.Updatable
            Get
                Try
                    Return _Querydef.Updatable
                Catch ex As Exception
                    Throw New Exception("Error in Updatable(): " & ex.Message)
                End Try
            End Get
        End Property
    End Class
End Namespace
