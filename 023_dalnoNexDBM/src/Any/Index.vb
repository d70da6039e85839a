' Holds one index definition: its name, flag settings, field list and property list, each kept in
' a private backing field behind a pass-through accessor. The flags start False and the name
' starts empty. Fields and Properties start as Nothing and stay Nothing until a caller assigns
' them. DistinctCount and Foreign have no setter, so nothing here moves them from 0 and False.
' CreateField only builds a standalone [Field]; putting it in the index's field list takes a
' separate call on Fields.
Option Explicit On

Imports VBA
Imports VBACollectionFactory
Imports System.Reflection

Namespace Any
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class Index
    Implements IDAO.IIndex

    Dim _Clustered As Boolean = False
    Public Property Clustered As Boolean Implements IDAO.IIndex.Clustered
        Get
            Clustered = _Clustered
        End Get
        Set(value As Boolean)
            _Clustered = value
        End Set
    End Property

    ''' <summary>
    ''' The defaults (no name, dbTypeNotSet, size -1) go unchanged to the [Field] constructor, which
    ''' decides what they mean. A constructor failure returns as a plain Exception naming
    ''' CreateField.
    ''' </summary>
    Public Function CreateField(Optional pvsName As String = Nothing, Optional pveType As IDAO.IDAO_Constants.DataTypeEnum = IDAO.IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvlSize As Integer = -1) As IDAO.IField Implements IDAO.IIndex.CreateField
        Try
            Dim loField As New [Field](pvsName, pveType, pvlSize)
            CreateField = loField
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

    Dim _DistinctCount As Integer = 0
    ReadOnly Property DistinctCount As Integer Implements IDAO.IIndex.DistinctCount
        Get
            DistinctCount = _DistinctCount
        End Get
    End Property

    Friend Event Index_Field_Append(pvoField As IDAO.IField, pvsIndexName As String) Implements IDAO.IIndex.Index_Field_Append
    Friend Event Index_Field_Delete(pvoField As IDAO.IField, pvsIndexName As String) Implements IDAO.IIndex.Index_Field_Delete
    Friend Event Index_Field_Rename(pvoField As IDAO.IField, pvsIndexName As String, pvsOldName As String, pvsNewName As String) Implements IDAO.IIndex.Index_Field_Rename

    ''' <summary>
    ''' Kept as the concrete IndexFields type while the property takes and returns IDAO.IFields, so
    ''' the setter converts on assignment; an IFields object that is not an IndexFields fails that
    ''' conversion there.
    ''' </summary>
    Dim _Fields As IndexFields = Nothing
    Public Property Fields As IDAO.IFields Implements IDAO.IIndex.Fields
        Get
            Fields = _Fields
        End Get
        Set(value As IDAO.IFields)
            _Fields = value
        End Set
    End Property

    Dim _Foreign As Boolean = False
    ReadOnly Property Foreign As Boolean Implements IDAO.IIndex.Foreign
        Get
            Foreign = _Foreign
        End Get
    End Property

    Dim _IgnoreNulls As Boolean = False
    Public Property IgnoreNulls As Boolean Implements IDAO.IIndex.IgnoreNulls
        Get
            IgnoreNulls = _IgnoreNulls
        End Get
        Set(value As Boolean)
            _IgnoreNulls = value
        End Set
    End Property

    Friend Event Index_Rename(pvsName As String, pvsOldName As String) Implements IDAO.IIndex.Index_Rename

    Dim _Name As String = ""
    Public Property Name As String Implements IDAO.IIndex.Name
        Get
            Name = _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Dim _Primary As Boolean = False
    Public Property Primary As Boolean Implements IDAO.IIndex.Primary
        Get
            Primary = _Primary
        End Get
        Set(value As Boolean)
            _Primary = value
        End Set
    End Property

    ''' <summary>
    ''' This has the same narrowing as Fields: the setter accepts IDAO.IProperties but can only
    ''' store a Properties instance, so any other implementation fails when assigned.
    ''' </summary>
    Dim _Properties As Properties = Nothing
    Public Property Properties As IDAO.IProperties Implements IDAO.IIndex.Properties
        Get
            Properties = _Properties
        End Get
        Set(value As IDAO.IProperties)
            _Properties = value
        End Set
    End Property

    Dim _Required As Boolean = False
    Public Property Required As Boolean Implements IDAO.IIndex.Required
        Get
            Required = _Required
        End Get
        Set(value As Boolean)
            _Required = value
        End Set
    End Property

    Dim _Unique As Boolean = False
    Public Property Unique As Boolean Implements IDAO.IIndex.Unique
        Get
            Unique = _Unique
        End Get
        Set(value As Boolean)
            _Unique = value
        End Set
    End Property

    'index init
    Public Sub New()
        MyBase.New()
    End Sub

    'file init
    Public Sub New(pvsName As String)
        ' Runs the parameterless constructor first, so every default is in place before the name
        ' is set. The name is stored exactly as given, including Nothing.
        Me.New()
        Try
            _Name = pvsName
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & ":" & ex.Message)
        End Try
    End Sub
End Class
End Namespace
