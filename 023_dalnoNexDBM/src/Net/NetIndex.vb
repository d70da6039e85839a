' Describes a single index: its flags (clustered, primary, unique, required, ignore nulls,
' foreign), its name, its property set and its field set. Each change reported by the field set is
' raised again with this index's current name put in front, so listeners learn which index
' changed. Setting Name raises Index_Rename with the old and new names before the new name is
' stored.
Namespace Net
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class NetIndex
    Implements IDAO.IIndex
    'attributes
    Private _Clustered As Boolean = False

    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' The Name setter raises Index_Rename from "" to the new name here. No handler can be attached
    ''' yet during construction, so that event reaches no one.
    ''' </summary>
    Public Sub New(ByVal pvsName As String)
        Me.New()
        Me.Name = pvsName
    End Sub
    Public Property Clustered() As Boolean Implements IDAO.IIndex.Clustered
        Get
            Return Me._Clustered
        End Get
        Set(ByVal value As Boolean)
            Me._Clustered = value
        End Set
    End Property

    Public Function CreateField(Optional ByVal pvsName As String = Nothing, Optional ByVal pveType As IDAO.IDAO_Constants.DataTypeEnum = IDAO.IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional ByVal pvlSize As Integer = -1) As IDAO.IField Implements IDAO.IIndex.CreateField
        Try
            ' The new field is added through the collection's own Add without a key and then
            ' returned. Any failure, including a failed cast of the field set, surfaces as a
            ' wrapped exception.
            Dim klsField As New NetField(pvsName, pveType, pvlSize)
            CType(Me._Fields, VBA.Collection).Add(klsField)
            Return klsField
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

    Public ReadOnly Property DistinctCount() As Integer Implements IDAO.IIndex.DistinctCount
        Get
            Throw New NotImplementedException("CNetIndex.DistinctCount")
        End Get
    End Property

    ''' <summary>
    ''' Declared WithEvents, so the Handles clauses below follow whatever object the Fields setter
    ''' stores.
    ''' </summary>
    Private WithEvents _Fields As New DBM.Any.IndexFields
    Friend Event Index_Field_Append(ByVal psIndexName As String, ByVal pvoField As dalnoNex.IDAO.IField) Implements dalnoNex.IDAO.IIndex.Index_Field_Append
    Private Sub ehFieldAppend(ByVal pvoField As IDAO.IField) Handles _Fields.Field_Append
        Try
            ' Me.Name is read when the event fires, so a renamed index reports its current name.
            RaiseEvent Index_Field_Append(Me.Name, pvoField)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    Friend Event Index_Field_Delete(ByVal pvsIndexName As String, ByVal pvsFieldName As String) Implements dalnoNex.IDAO.IIndex.Index_Field_Delete
    Private Sub ehFieldDelete(ByVal pvsName As String) Handles _Fields.Field_Delete
        Try
            RaiseEvent Index_Field_Delete(Me.Name, pvsName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    Friend Event Index_Field_Rename(ByVal pvsIndexName As String, ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String) Implements dalnoNex.IDAO.IIndex.Index_Field_Rename
    Private Sub ehFieldRename(ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String) Handles _Fields.Field_Rename
        Try
            RaiseEvent Index_Field_Rename(Me.Name, pvsOldFieldName, pvsNewFieldName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    Public Property Fields() As IDAO.IFields Implements IDAO.IIndex.Fields
        Get
            Return Me._Fields
        End Get
        Set(ByVal value As IDAO.IFields)
            ' Any field set that is not a DBM.Any.IndexFields makes this cast throw.
            Me._Fields = CType(value, DBM.Any.IndexFields)
        End Set
    End Property

    Private _Foreign As Boolean = False
    ''' <summary>
    ''' Nothing in this class assigns _Foreign, so it stays False.
    ''' </summary>
    Public ReadOnly Property Foreign() As Boolean Implements IDAO.IIndex.Foreign
        Get
            Return Me._Foreign
        End Get
    End Property

    ''' <summary>
    ''' Nulls are ignored by default; every other flag starts False.
    ''' </summary>
    Private _IgnoreNulls As Boolean = True
    Public Property IgnoreNulls() As Boolean Implements IDAO.IIndex.IgnoreNulls
        Get
            Return Me._IgnoreNulls
        End Get
        Set(ByVal value As Boolean)
            Me._IgnoreNulls = value
        End Set
    End Property

    Friend Event Index_Rename(ByVal pvsOldIndexName As String, ByVal pvsNewIndexName As String) Implements dalnoNex.IDAO.IIndex.Index_Rename

    Private _Name As String = ""
    Public Property Name() As String Implements IDAO.IIndex.Name
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            ' Raised before the field is updated, so handlers reading Name still see the old
            ' value. It also fires when the new name equals the old one.
            RaiseEvent Index_Rename(Me._Name, value)
            Me._Name = value
        End Set
    End Property

    Private _Primary As Boolean = False
    Public Property Primary() As Boolean Implements IDAO.IIndex.Primary
        Get
            Return Me._Primary
        End Get
        Set(ByVal value As Boolean)
            Me._Primary = value
        End Set
    End Property

    Private WithEvents _Properties As New NetProperties
    Public Property Properties() As IDAO.IProperties Implements IDAO.IIndex.Properties
        Get
            Return Me._Properties
        End Get
        Set(ByVal value As IDAO.IProperties)
            ' Only a NetProperties instance is accepted; any other implementation makes the cast
            ' throw.
            Me._Properties = CType(value, NetProperties)
        End Set
    End Property

    Private _Required As Boolean = False
    Public Property Required() As Boolean Implements IDAO.IIndex.Required
        Get
            Return Me._Required
        End Get
        Set(ByVal value As Boolean)
            Me._Required = value
        End Set
    End Property

    Private _Unique As Boolean = False
    Public Property Unique() As Boolean Implements IDAO.IIndex.Unique
        Get
            Return Me._Unique
        End Get
        Set(ByVal value As Boolean)
            Me._Unique = value
        End Set
    End Property
End Class
End Namespace
