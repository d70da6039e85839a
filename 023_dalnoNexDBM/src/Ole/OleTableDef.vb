' Holds the definition of one table for the OLE DB layer and implements the ITabledef contract.
' Name, connection string, attributes, source table name and validation text are plain settable
' values. Timestamps, record count and updatability are read-only and keep their initial values
' unless code inside the class writes their backing fields. Field and index collections start
' empty for each instance, and the collection properties accept only the concrete OleFields,
' OleIndexes and OleProperties types. The ITabledef change events are declared here so that
' handlers can attach to them.
Imports System
Imports IDAO = dalnoNex.IDAO
Imports ole = System.Data.OleDb
Namespace Ole
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Partial Friend Class OleTableDef
        Implements IDAO.ITabledef

        ''' <summary>
        ''' Starts at 0 and is stored exactly as assigned; nothing here reads or checks individual
        ''' bits.
        ''' </summary>
        Public Property Attributes As Integer = 0 Implements IDAO.ITabledef.Attributes
        Public Property Connect As String = "" Implements IDAO.ITabledef.Connect
        ''' <summary>
        ''' There is no setter, so outside callers cannot change this value; it reads Nothing until
        ''' code in the class assigns _DateCreated.
        ''' </summary>
        Public ReadOnly Property DateCreated As Object Implements IDAO.ITabledef.DateCreated
            Get
                Return _DateCreated
            End Get
        End Property

        Dim _DateCreated As Object = Nothing
        Public Event Table_Field_Append As IDAO.ITabledef.Table_Field_AppendEventHandler Implements IDAO.ITabledef.Table_Field_Append
        Public Event Table_Field_Delete As IDAO.ITabledef.Table_Field_DeleteEventHandler Implements IDAO.ITabledef.Table_Field_Delete
        Public Event Table_Field_Rename As IDAO.ITabledef.Table_Field_RenameEventHandler Implements IDAO.ITabledef.Table_Field_Rename
        Public Event Table_Field_Property_Append As IDAO.ITabledef.Table_Field_Property_AppendEventHandler Implements IDAO.ITabledef.Table_Field_Property_Append
        Public Event Table_Field_Property_Delete As IDAO.ITabledef.Table_Field_Property_DeleteEventHandler Implements IDAO.ITabledef.Table_Field_Property_Delete
        ''' <summary>
        ''' Each table definition gets its own empty collection, so Fields is non-null right after
        ''' construction.
        ''' </summary>
        Dim _Fields As OleFields = New OleFields
        Public Property Fields As IDAO.IFields Implements IDAO.ITabledef.Fields
            Get
                Return _Fields
            End Get
            Set(value As IDAO.IFields)
                ' DirectCast accepts only an OleFields instance (or a subclass). Any other IFields
                ' implementation throws InvalidCastException, while assigning Nothing succeeds and
                ' leaves Fields null.
                _Fields = DirectCast(value, OleFields)
            End Set
        End Property
        Public Event Table_Index_Append As IDAO.ITabledef.Table_Index_AppendEventHandler Implements IDAO.ITabledef.Table_Index_Append
        Public Event Table_Index_Delete As IDAO.ITabledef.Table_Index_DeleteEventHandler Implements IDAO.ITabledef.Table_Index_Delete
        Public Event Table_Index_Rename As IDAO.ITabledef.Table_Index_RenameEventHandler Implements IDAO.ITabledef.Table_Index_Rename
        Public Event Table_Index_Field_Append As IDAO.ITabledef.Table_Index_Field_AppendEventHandler Implements IDAO.ITabledef.Table_Index_Field_Append
        Public Event Table_Index_Field_Delete As IDAO.ITabledef.Table_Index_Field_DeleteEventHandler Implements IDAO.ITabledef.Table_Index_Field_Delete
        Public Event Table_Index_Field_Rename As IDAO.ITabledef.Table_Index_Field_RenameEventHandler Implements IDAO.ITabledef.Table_Index_Field_Rename
        Dim _Indexes As OleIndexes = New OleIndexes
        Public Property Indexes As IDAO.IIndexes Implements IDAO.ITabledef.Indexes
            Get
                Return _Indexes
            End Get
            Set(value As IDAO.IIndexes)
                ' Follows the same cast rule as Fields: a non-OleIndexes value throws
                ' InvalidCastException, and Nothing is stored as is.
                _Indexes = DirectCast(value, OleIndexes)
            End Set
        End Property
        ''' <summary>
        ''' A read-only auto-property, so the initializer fixes it at Nothing; only class code
        ''' writing _LastUpdated can change it.
        ''' </summary>
        Public ReadOnly Property LastUpdated As Object = Nothing Implements IDAO.ITabledef.LastUpdated
        Public Event Table_Rename As IDAO.ITabledef.Table_RenameEventHandler Implements IDAO.ITabledef.Table_Rename
        Public Property Name As String = "" Implements IDAO.ITabledef.Name
        Public Function OpenRecordset(Optional pveType As IDAO.IDAO_Constants.RecordsetTypeEnum = IDAO.IDAO_Constants.RecordsetTypeEnum.dbNotSet, Optional pveOptions As IDAO.IDAO_Constants.RecordsetOptionEnum = IDAO.IDAO_Constants.RecordsetOptionEnum.dbNotSet) As IDAO.IRecordset Implements IDAO.ITabledef.OpenRecordset
            Throw New NotImplementedException("CNetTableDef.OpenRecordset()")
        End Function
        Public Event Table_Property_Append As IDAO.ITabledef.Table_Property_AppendEventHandler Implements IDAO.ITabledef.Table_Property_Append
        Public Event Table_Property_Delete As IDAO.ITabledef.Table_Property_DeleteEventHandler Implements IDAO.ITabledef.Table_Property_Delete
        ''' <summary>
        ''' Unlike _Fields and _Indexes this field has no initializer, so Properties returns Nothing
        ''' until a value is assigned.
        ''' </summary>
        Dim _Properties As OleProperties
        Public Property Properties As IDAO.IProperties Implements IDAO.ITabledef.Properties
            Get
                Return _Properties
            End Get
            Set(value As IDAO.IProperties)
                ' Only an OleProperties instance or Nothing can be assigned; any other IProperties
                ' implementation throws InvalidCastException.
                _Properties = DirectCast(value, OleProperties)
            End Set
        End Property
        ''' <summary>
        ''' Read-only with an initializer, so it reports 0 to callers unless class code sets
        ''' _RecordCount.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer = 0 Implements IDAO.ITabledef.RecordCount
        Public Property SourceTableName As String = "" Implements IDAO.ITabledef.SourceTableName
        Public ReadOnly Property Updatable As Boolean = False Implements IDAO.ITabledef.Updatable
        Public Property ValidationRule As String = "" Implements IDAO.ITabledef.ValidationRule
        Public Property ValidationText As String = "" Implements IDAO.ITabledef.ValidationText
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Me.New() runs the base constructor and every field and property initializer first,
        ''' giving Name "" and empty Fields and Indexes. The backing field _Name is then written
        ''' directly, bypassing the property setter. For example, New OleTableDef("T1") ends with
        ''' Name "T1" and no fields or indexes.
        ''' </summary>
        Public Sub New(pvsName As String)
            Me.New()
            _Name = pvsName
        End Sub
    End Class
End Namespace
