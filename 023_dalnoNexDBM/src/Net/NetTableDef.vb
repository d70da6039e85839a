' Holds a table definition in memory behind the ITabledef interface: scalar settings such as
' Connect, SourceTableName and the validation strings, plus one field, one index and one property
' collection that the table owns. Each collection is held WithEvents, so its append, delete and
' rename notifications reach the private eh handlers. Each handler re-raises the notification as a
' Table_ event with the table's current Name as the first argument, then pumps the Windows message
' queue. CreateField, CreateIndex and CreateProperty only construct new objects, and callers
' append them to the collections, which is what triggers the events. Renaming the table raises
' Table_Rename before the stored name changes.
Option Explicit

Imports System.Runtime.InteropServices
Imports dalnoNex.IDAO

Namespace Net
''' <summary>
''' AutoDual has COM generate a dual interface from the class's public members, so both early-bound
''' and late-bound COM clients can call them.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Friend Class NetTableDef
    Implements ITabledef

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' This sets _Name directly rather than through the Name property, so constructing a named
    ''' table never raises Table_Rename.
    ''' </summary>
    Public Sub New(ByVal pvsName As String)
        Me.New()
        _Name = pvsName
    End Sub

    Private _Attributes As Integer = 0
    Public Property Attributes() As Integer Implements ITabledef.Attributes
        Get
            Return _Attributes
        End Get
        Set(ByVal Value As Integer)
            _Attributes = Value
        End Set
    End Property
    Private _Connect As String = ""
    Public Property Connect() As String Implements ITabledef.Connect
        Get
            Return _Connect
        End Get
        Set(ByVal Value As String)
            _Connect = Value
        End Set
    End Property

    ''' <summary>
    ''' This builds a NetField that is not yet attached to any collection, so no Table_Field_Append
    ''' fires until the caller appends it to Fields. The defaults dbTypeNotSet and -1 are passed
    ''' unchanged to NetField.
    ''' </summary>
    Public Function CreateField(Optional ByVal pvsName As String = Nothing, Optional ByVal pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional ByVal pvlSize As Integer = -1) As IField Implements ITabledef.CreateField
        Try
            CreateField = New NetField(pvsName, pveType, pvlSize)
        Catch ex As Exception
            ' Any constructor failure is rethrown as a plain Exception whose message is "Error in
            ' CreateField: " followed by the original message. CreateIndex and CreateProperty do
            ' the same with their own prefixes.
            Throw New Exception("Error in CreateField: " & ex.Message)
        End Try
    End Function

    Public Function CreateIndex(Optional ByVal pvsName As String = Nothing) As IIndex Implements ITabledef.CreateIndex
        Try
            CreateIndex = New NetIndex(pvsName)
        Catch ex As Exception
            Throw New Exception("Error in CreateIndex: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' pvbDDL and pvoValue go to NetProperty as given. A property made here belongs to nothing
    ''' until it is appended to a Properties collection.
    ''' </summary>
    Public Function CreateProperty(Optional ByVal pvsName As String = Nothing, Optional ByVal pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional ByVal pvoValue As Object = Nothing, Optional ByVal pvbDDL As Boolean = False) As IProperty Implements ITabledef.CreateProperty
        Try
            CreateProperty = New NetProperty(pvsName, pveType, pvoValue, pvbDDL)
        Catch ex As Exception
            Throw New Exception("Error in CreateProperty: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' _DateCreated is set only in its declaration, so this returns Nothing for every instance of
    ''' this class. LastUpdated behaves the same way.
    ''' </summary>
    Public ReadOnly Property DateCreated As Object Implements ITabledef.DateCreated
        Get
            Return _DateCreated
        End Get
    End Property
    Private _DateCreated As Object = Nothing
    ''' <summary>
    ''' Because the field is declared WithEvents, the Handles clauses below are bound to whichever
    ''' object the field currently holds. Assigning through the Fields setter therefore unhooks the
    ''' old collection and hooks the new one.
    ''' </summary>
    Private WithEvents _Fields As New NetFields
    Friend Event Table_Field_Append As ITabledef.Table_Field_AppendEventHandler Implements ITabledef.Table_Field_Append
    ''' <summary>
    ''' Forwards a field append with the table's Name added in front, so one listener attached to
    ''' the table can tell which table changed. The other eh handlers follow the same pattern.
    ''' </summary>
    Private Sub ehFieldAppend(ByVal pvoField As IField) Handles _Fields.Field_Append
        Try
            RaiseEvent Table_Field_Append(Name, pvoField)
            ' Application.DoEvents processes pending Windows messages after each forwarded event,
            ' which lets a bound UI repaint during long runs of appends. It also means other
            ' queued handlers may run before control returns to the collection.
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            ' GetCurrentMethod.Name yields the handler's own name, so a failing listener produces
            ' a message like "Error in ehFieldAppend : " followed by its message, thrown back into
            ' the collection that raised the event.
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Field_Delete As ITabledef.Table_Field_DeleteEventHandler Implements ITabledef.Table_Field_Delete
    Private Sub ehFieldDelete(ByVal pvsName As String) Handles _Fields.Field_Delete
        Try
            RaiseEvent Table_Field_Delete(Name, pvsName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Field_Rename As ITabledef.Table_Field_RenameEventHandler Implements ITabledef.Table_Field_Rename
    ''' <summary>
    ''' Example: in table "Orders", renaming field "Qty" to "Quantity" arrives here as ("Qty",
    ''' "Quantity") and is raised as Table_Field_Rename("Orders", "Qty", "Quantity").
    ''' </summary>
    Private Sub ehFieldRename(ByVal pvsOldFieldName As String, ByVal pvsNewfieldName As String) Handles _Fields.Field_Rename
        Try
            RaiseEvent Table_Field_Rename(Name, pvsOldFieldName, pvsNewfieldName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Field_Property_Append As ITabledef.Table_Field_Property_AppendEventHandler Implements ITabledef.Table_Field_Property_Append
    Private Sub ehFieldPropertyAppend(ByVal pvsFieldName As String, ByVal pvoProperty As IProperty) Handles _Fields.Field_Property_Append
        Try
            RaiseEvent Table_Field_Property_Append(Name, pvsFieldName, pvoProperty)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Field_Property_Delete As ITabledef.Table_Field_Property_DeleteEventHandler Implements ITabledef.Table_Field_Property_Delete
    Private Sub ehFieldPropertyDelete(ByVal pvsFieldName As String, ByVal pvsPropertyName As String) Handles _Fields.Field_Property_Delete
        Try
            RaiseEvent Table_Field_Property_Delete(Name, pvsFieldName, pvsPropertyName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Public Property Fields As IFields Implements ITabledef.Fields
        Get
            Return _Fields
        End Get
        Set(value As IFields)
            ' _Fields is typed NetFields, so the IFields value is narrowed implicitly. At runtime
            ' it must be a NetFields, or the assignment fails with InvalidCastException. A value
            ' of Nothing is accepted and leaves no handlers attached.
            _Fields = value
        End Set
    End Property
    ''' <summary>
    ''' Index notifications follow the field pattern. The handlers forward index-level and
    ''' index-field-level changes, each with the table name prepended.
    ''' </summary>
    Private WithEvents _Indexes As New NetIndexes
    Friend Event Table_Index_Append As ITabledef.Table_Index_AppendEventHandler Implements ITabledef.Table_Index_Append
    Private Sub ehIndexAppend(ByVal pvoIndex As IIndex) Handles _Indexes.Index_Append
        Try
            RaiseEvent Table_Index_Append(Name, pvoIndex)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Delete As ITabledef.Table_Index_DeleteEventHandler Implements ITabledef.Table_Index_Delete
    Private Sub ehIndexDelete(ByVal pvsName As String) Handles _Indexes.Index_Delete
        Try
            RaiseEvent Table_Index_Delete(Name, pvsName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Rename As ITabledef.Table_Index_RenameEventHandler Implements ITabledef.Table_Index_Rename
    Private Sub ehIndexRename(ByVal pvsOldIndexName As String, ByVal pvsNewIndexName As String) Handles _Indexes.Index_Rename
        Try
            RaiseEvent Table_Index_Rename(Name, pvsOldIndexName, pvsNewIndexName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Field_Append As ITabledef.Table_Index_Field_AppendEventHandler Implements ITabledef.Table_Index_Field_Append
    Private Sub ehIndexFieldAppend(ByVal pvsIndexName As String, ByVal pvoField As IField) Handles _Indexes.Index_Field_Append
        Try
            RaiseEvent Table_Index_Field_Append(Name, pvsIndexName, pvoField)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Field_Delete As ITabledef.Table_Index_Field_DeleteEventHandler Implements ITabledef.Table_Index_Field_Delete
    Private Sub ehIndexFieldDelete(ByVal pvsIndexName As String, ByVal pvsFieldName As String) Handles _Indexes.Index_Field_Delete
        Try
            RaiseEvent Table_Index_Field_Delete(Name, pvsIndexName, pvsFieldName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Field_Rename As ITabledef.Table_Index_Field_RenameEventHandler Implements ITabledef.Table_Index_Field_Rename
    ''' <summary>
    ''' Example: in table "Orders", renaming field "Qty" to "Quantity" inside index "ixQty" is
    ''' raised as Table_Index_Field_Rename("Orders", "ixQty", "Qty", "Quantity").
    ''' </summary>
    Private Sub ehIndexFieldRename(ByVal pvsIndexName As String, ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String) Handles _Indexes.Index_Field_Rename
        Try
            RaiseEvent Table_Index_Field_Rename(Name, pvsIndexName, pvsOldFieldName, pvsNewFieldName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Public Property Indexes As IIndexes Implements ITabledef.Indexes
        Get
            Return _Indexes
        End Get
        Set(value As IIndexes)
            ' As with Fields, the value must be a NetIndexes at runtime, and the WithEvents
            ' handlers move to the new object.
            _Indexes = value
        End Set
    End Property
    Public ReadOnly Property LastUpdated As Object Implements ITabledef.LastUpdated
        Get
            Return _LastUpdated
        End Get
    End Property
    Private _LastUpdated As Object = Nothing
    Friend Event Table_Rename As ITabledef.Table_RenameEventHandler Implements ITabledef.Table_Rename
    Private _Name As String = ""
    Public Property Name() As String Implements ITabledef.Name
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            ' The event is raised before _Name changes, so listeners receive the old and new
            ' names, and Name itself still returns the old value during the event. It fires even
            ' when Value equals the current name, and unlike the collection handlers it does not
            ' call DoEvents.
            RaiseEvent Table_Rename(_Name, Value)
            _Name = Value
        End Set
    End Property
    Public Function OpenRecordset(Optional ByVal pveType As IDAO_Constants.RecordsetTypeEnum = IDAO_Constants.RecordsetTypeEnum.dbNotSet, Optional ByVal pveOptions As IDAO_Constants.RecordsetOptionEnum = IDAO_Constants.RecordsetOptionEnum.dbNotSet) As IRecordset Implements ITabledef.OpenRecordset
        Throw New NotImplementedException("NetTableDef.OpenRecordset()")
    End Function
    ''' <summary>
    ''' Table-level properties. Their append and delete events are forwarded with the table name, in
    ''' the same way as fields.
    ''' </summary>
    Private WithEvents _Properties As New NetProperties
    Friend Event Table_Property_Append As ITabledef.Table_Property_AppendEventHandler Implements ITabledef.Table_Property_Append
    Private Sub ehPropertyAppend(ByVal pvoProperty As IProperty) Handles _Properties.Property_Append
        Try
            RaiseEvent Table_Property_Append(Name, pvoProperty)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Property_Delete As ITabledef.Table_Property_DeleteEventHandler Implements ITabledef.Table_Property_Delete
    Private Sub ehPropertyDelete(ByVal pvsPropertyName As String) Handles _Properties.Property_Delete
        Try
            RaiseEvent Table_Property_Delete(Name, pvsPropertyName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Public Property Properties As IProperties Implements ITabledef.Properties
        Get
            Return _Properties
        End Get
        Set(value As IProperties)
            ' This must be a NetProperties at runtime. Replacing it moves the Property_Append and
            ' Property_Delete handlers to the new collection.
            _Properties = value
        End Set
    End Property
    Private _RecordCount As Integer = 0
    ''' <summary>
    ''' _RecordCount keeps its initial 0 because nothing in the class assigns it. Updatable likewise
    ''' stays False.
    ''' </summary>
    Public ReadOnly Property RecordCount() As Integer Implements ITabledef.RecordCount
        Get
            Return _RecordCount
        End Get
    End Property
    Private _SourceTableName As String = ""
    Public Property SourceTableName() As String Implements ITabledef.SourceTableName
        Get
            Return _SourceTableName
        End Get
        Set(ByVal Value As String)
            _SourceTableName = Value
        End Set
    End Property
    Private _Updatable As Boolean = False
    Public ReadOnly Property Updatable() As Boolean Implements ITabledef.Updatable
        Get
            Return _Updatable
        End Get
    End Property
    Private _ValidationRule As String = ""
    Public Property ValidationRule() As String Implements ITabledef.ValidationRule
        Get
            Return _ValidationRule
        End Get
        Set(ByVal Value As String)
            _ValidationRule = Value
        End Set
    End Property
    Private _ValidationText As String = ""
    Public Property ValidationText() As String Implements ITabledef.ValidationText
        Get
            Return _ValidationText
        End Get
        Set(ByVal Value As String)
            _ValidationText = Value
        End Set
    End Property
End Class
End Namespace
