' Wraps one Access DAO TableDef behind the IDAO.ITabledef interface, so callers can work with a
' table definition without touching the interop types. Each property and method forwards straight
' to the wrapped TableDef. Anything it hands back, whether a field, index, property, recordset or
' one of their collections, is wrapped in the matching Ace class, built fresh on each call.
' Failures from the interop layer are caught and rethrown as a plain Exception whose message
' starts with the member name. The wrapped object is set only by the constructor that takes a
' TableDef, and the class keeps no other data.
Namespace ACE
''' <summary>
''' ITabledef DAO for Microsoft Office Access projects. For more information on the 
''' member functions, consult Microsoft's DAO reference (linked below). For more 
''' information on the properties, consult Microsoft's DAO reference. This DAO class 
''' includes only the functionality that Microsoft considers part of the DAO object
''' model.
''' </summary>
''' <remarks>
''' For Microsoft ACE Dao documentation, see:
''' <see href="https://learn.microsoft.com/en-us/office/vba/api/overview/access/object-model">Access object model references</see>
''' </remarks>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class AceTabledef
    Implements IDAO.ITabledef

#Region " Member Variables "

    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used, and nothing else in the class
    ''' assigns it. The forwarding members then fail with a NullReferenceException, which their
    ''' Catch blocks turn into an "Error in ..." Exception.
    ''' </summary>
    Private _Tabledef As Microsoft.Office.Interop.Access.Dao.TableDef = Nothing
    ''' <summary>The wrapped DAO object, for the collections' Append.</summary>
    Friend ReadOnly Property DaoObject As Microsoft.Office.Interop.Access.Dao.TableDef
        Get
            Return _Tabledef
        End Get
    End Property

#End Region

#Region " Constructor/Destructor "

    ''' <summary>
    ''' Leaves the wrapper empty; the forwarding members only work when the TableDef comes from the
    ''' other constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Keeps a reference to the given TableDef, so changes made through this wrapper and through
    ''' any other holder of that TableDef act on the same object. Nothing is checked here, and a
    ''' Nothing argument is stored as is.
    ''' </summary>
    Public Sub New(pTabledef As Microsoft.Office.Interop.Access.Dao.TableDef)

        ' Chains to the parameterless constructor so any setup added there also runs for this
        ' overload.
        Me.New()

        Try
            _Tabledef = pTabledef
        Catch ex As Exception
            Throw New Exception("Error in New(tabledef): " & ex.Message)
        End Try

    End Sub

#End Region

#Region " Properties/Methods "

#Region " Properties/Methods - DAO Conversion Methods "

#End Region

#Region " Properties/Methods - Explicitly Implemented DAO "

#Region " Properties/Methods - Explicit Object Model "

#End Region

#Region " Properties/Methods - Explicit Object-Property Model "

    ''' <summary>
    ''' Passed through unchanged; the integer is the DAO attribute bit mask for the table, so
    ''' combine flags with Or before setting it.
    ''' </summary>
    Public Property Attributes As Integer Implements IDAO.ITabledef.Attributes
        Get
            Try
                Return _Tabledef.Attributes
            Catch ex As Exception
                ' Like every forwarding member, this wraps any failure in a plain Exception
                ' prefixed with the member name. The original exception is not kept as
                ' InnerException, so only its message text survives.
                Throw New Exception("Error in Attributes() get: " & ex.Message)
            End Try
        End Get
        Set(value As Integer)
            Try
                _Tabledef.Attributes = value
            Catch ex As Exception
                Throw New Exception("Error in Attributes() set: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Connection string of a linked table. Together with SourceTableName, it tells DAO where the
    ''' linked data lives.
    ''' </summary>
    Public Property Connect As String Implements IDAO.ITabledef.Connect
        Get
            Try
                Return _Tabledef.Connect
            Catch ex As Exception
                Throw New Exception("Error in Connect() get: " & ex.Message)
            End Try
        End Get
        Set(value As String)
            Try
                _Tabledef.Connect = value
            Catch ex As Exception
                Throw New Exception("Error in Connect() set: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Builds a DAO Field for this table and wraps it in a new AceField, but does not add it to the
    ''' table; the caller still has to append it through the Fields collection. The defaults
    ''' Nothing, dbTypeNotSet and -1 are handed to DAO as they are rather than being left out.
    ''' </summary>
    Public Function CreateField(Optional pvsName As String = Nothing, Optional pveType As IDAO.IDAO_Constants.DataTypeEnum = IDAO.IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvlSize As Integer = -1) As IDAO.IField Implements IDAO.ITabledef.CreateField
        Try
            Return New AceField(_Tabledef.CreateField(pvsName, pveType, pvlSize))
        Catch ex As Exception
            Throw New Exception("Error in CreateField(): " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as CreateField: the new DAO Index is wrapped in an AceIndex but is not part of
    ''' Indexes until appended. A Nothing name is passed on to DAO unchanged.
    ''' </summary>
    Public Function CreateIndex(Optional pvsName As String = Nothing) As IDAO.IIndex Implements IDAO.ITabledef.CreateIndex
        Try
            Return New AceIndex(_Tabledef.CreateIndex(pvsName))
        Catch ex As Exception
            Throw New Exception("Error in CreateIndex(): " & ex.Message)
        End Try
    End Function

    Public Function CreateProperty(Optional pvsName As String = Nothing, Optional pveType As IDAO.IDAO_Constants.DataTypeEnum = IDAO.IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvoValue As Object = Nothing, Optional pvbDDL As Boolean = False) As IDAO.IProperty Implements IDAO.ITabledef.CreateProperty
        Try
            ' Converts the value to text before passing it, so 42 reaches DAO as "42" and True as
            ' "True". A Nothing value stays Nothing instead of having ToString called on it.
            Return New AceProperty(_Tabledef.CreateProperty(pvsName, pveType, If(pvoValue Is Nothing, Nothing, pvoValue.ToString), pvbDDL))
        Catch ex As Exception
            Throw New Exception("Error in CreateProperty(): " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Typed Object to match the DAO member, so callers must convert it to Date themselves.
    ''' </summary>
    Public ReadOnly Property DateCreated As Object Implements IDAO.ITabledef.DateCreated
        Get
            Try
                Return _Tabledef.DateCreated
            Catch ex As Exception
                Throw New Exception("Error in DateCreated() get: " & ex.Message)
            End Try
        End Get
    End Property

    Public Property Fields As IDAO.IFields Implements IDAO.ITabledef.Fields
        Get
            Try
                ' A new AceFields wrapper is built on every read, so two reads return different
                ' objects over the same DAO Fields collection; compare them by content, not by
                ' reference.
                Return New AceFields(_Tabledef.Fields)
            Catch ex As Exception
                Throw New Exception("Error in Fields() get: " & ex.Message)
            End Try
        End Get
        Set(value As IDAO.IFields)
            ' Replacing the whole collection is not supported; add or remove fields through the
            ' collection the getter returns.
            Throw New NotImplementedException("Fields() set")
        End Set
    End Property

    Friend Event Table_Field_Append(pvoItem As Object) Implements IDAO.ITabledef.Table_Field_Append

    Friend Event Table_Field_Delete(pvoItem As Object) Implements IDAO.ITabledef.Table_Field_Delete

    Friend Event Table_Field_Rename(pvoItem As Object, pvsOldName As String) Implements IDAO.ITabledef.Table_Field_Rename

    Friend Event Table_Field_Property_Append(pvoItem As Object, pvsPropertyName As String) Implements IDAO.ITabledef.Table_Field_Property_Append

    Friend Event Table_Field_Property_Delete(pvoItem As Object, pvsPropertyName As String) Implements IDAO.ITabledef.Table_Field_Property_Delete

    Public Property Indexes As IDAO.IIndexes Implements IDAO.ITabledef.Indexes
        Get
            Try
                ' As with Fields, each read builds a new AceIndexes wrapper over the same DAO
                ' Indexes collection.
                Return New AceIndexes(_Tabledef.Indexes)
            Catch ex As Exception
                Throw New Exception("Error in Indexes() get: " & ex.Message)
            End Try
        End Get
        Set(value As IDAO.IIndexes)
            Throw New NotImplementedException("Indexes() set")
        End Set
    End Property

    Friend Event Table_Index_Append(pvoItem As Object) Implements IDAO.ITabledef.Table_Index_Append

    Friend Event Table_Index_Delete(pvoItem As Object) Implements IDAO.ITabledef.Table_Index_Delete

    Friend Event Table_Index_Rename(pvoItem As Object, pvsOldName As String) Implements IDAO.ITabledef.Table_Index_Rename

    Friend Event Table_Index_Field_Append(pvoItem As Object, pvsPropertyName As String) Implements IDAO.ITabledef.Table_Index_Field_Append

    Friend Event Table_Index_Field_Delete(pvoItem As Object, pvsPropertyName As String) Implements IDAO.ITabledef.Table_Index_Field_Delete

    Friend Event Table_Index_Field_Rename(pvoItem As Object, pvsOldName As String) Implements IDAO.ITabledef.Table_Index_Field_Rename

    ''' <summary>
    ''' Like DateCreated, this is read-only and typed Object.
    ''' </summary>
    Public ReadOnly Property LastUpdated As Object Implements IDAO.ITabledef.LastUpdated
        Get
            Try
                Return _Tabledef.LastUpdated
            Catch ex As Exception
                Throw New Exception("Error in LastUpdated() get: " & ex.Message)
            End Try
        End Get
    End Property

    Friend Event Table_Rename(pvoItem As Object, pvsOldName As String) Implements IDAO.ITabledef.Table_Rename

    Public Property Name As String Implements IDAO.ITabledef.Name
        Get
            Try
                Return _Tabledef.Name
            Catch ex As Exception
                Throw New Exception("Error in Name() get: " & ex.Message)
            End Try
        End Get
        Set(value As String)
            ' A name DAO rejects, such as one already used by another table, surfaces as an "Error
            ' in Name() set: ..." Exception.
            Try
                _Tabledef.Name = value
            Catch ex As Exception
                Throw New Exception("Error in Name() set: " & ex.Message)
            End Try
        End Set
    End Property

    Public Function OpenRecordset(Optional pveType As IDAO.IDAO_Constants.RecordsetTypeEnum = IDAO.IDAO_Constants.RecordsetTypeEnum.dbNotSet, Optional pveOptions As IDAO.IDAO_Constants.RecordsetOptionEnum = IDAO.IDAO_Constants.RecordsetOptionEnum.dbNotSet) As IDAO.IRecordset Implements IDAO.ITabledef.OpenRecordset
        Try
            ' Each call opens a new DAO Recordset and wraps it in a new AceRecordset. The dbNotSet
            ' defaults are passed to DAO unchanged. The class keeps no reference to the result, so
            ' closing it is up to the caller.
            Return New AceRecordset(_Tabledef.OpenRecordset(pveType, pveOptions))
        Catch ex As Exception
            Throw New Exception("Error in OpenRecordset(): " & ex.Message)
        End Try
    End Function

    Public Property Properties As IDAO.IProperties Implements IDAO.ITabledef.Properties
        Get
            Try
                ' Each read builds a new AceProperties wrapper over the TableDef's DAO Properties
                ' collection.
                Return New AceProperties(_Tabledef.Properties)
            Catch ex As Exception
                Throw New Exception("Error in Properties() get: " & ex.Message)
            End Try
        End Get
        Set(value As IDAO.IProperties)
            Throw New NotImplementedException("Properties() set")
        End Set
    End Property

    Friend Event Table_Property_Append(pvoItem As Object) Implements IDAO.ITabledef.Table_Property_Append

    Friend Event Table_Property_Delete(pvoItem As Object) Implements IDAO.ITabledef.Table_Property_Delete

    Public ReadOnly Property RecordCount As Integer Implements IDAO.ITabledef.RecordCount
        Get
            Try
                ' Forwarded as is; for linked tables DAO reports -1 rather than a real count.
                Return _Tabledef.RecordCount
            Catch ex As Exception
                Throw New Exception("Error in RecordCount() get: " & ex.Message)
            End Try
        End Get
    End Property

    Public Property SourceTableName As String Implements IDAO.ITabledef.SourceTableName
        Get
            Try
                ' Name of the table in the external source that a linked table points to; it is
                ' used together with Connect.
                Return _Tabledef.SourceTableName
            Catch ex As Exception
                Throw New Exception("Error in SourceTableName() get: " & ex.Message)
            End Try
        End Get
        Set(value As String)
            Try
                _Tabledef.SourceTableName = value
            Catch ex As Exception
                Throw New Exception("Error in SourceTableName() set: " & ex.Message)
            End Try
        End Set
    End Property

    Public ReadOnly Property Updatable As Boolean Implements IDAO.ITabledef.Updatable
        Get
            Try
                ' Forwards DAO's flag telling whether this table definition can be changed.
                Return _Tabledef.Updatable
            Catch ex As Exception
                Throw New Exception("Error in Updatable() get: " & ex.Message)
            End Try
        End Get
    End Property

    Public Property ValidationRule As String Implements IDAO.ITabledef.ValidationRule
        Get
            Try
                ' Table-level validation expression checked by the database engine when a record
                ' is saved. ValidationText holds the message shown when the check fails.
                Return _Tabledef.ValidationRule
            Catch ex As Exception
                Throw New Exception("Error in ValidationRule() get: " & ex.Message)
            End Try
        End Get
        Set(value As String)
            Try
                _Tabledef.ValidationRule = value
            Catch ex As Exception
                Throw New Exception("Error in ValidationRule() set: " & ex.Message)
            End Try
        End Set
    End Property

    Public Property ValidationText As String Implements IDAO.ITabledef.ValidationText
        Get
            Try
                ' Message text paired with ValidationRule, stored and returned exactly as given.
                Return _Tabledef.ValidationText
            Catch ex As Exception
                Throw New Exception("Error in ValidationText() get: " & ex.Message)
            End Try
        End Get
        Set(value As String)
            Try
                _Tabledef.ValidationText = value
            Catch ex As Exception
                Throw New Exception("Error in ValidationText() set: " & ex.Message)
            End Try
        End Set
    End Property

#End Region

#Region " Properties/Methods - Explicit Object-Property-Value Model "

#End Region

#End Region

#End Region

End Class
End Namespace
