' Holds a field definition entirely in memory, with no link to a DAO field; every value lives in a
' private backing member. Most setters also raise the _IsModified flag, so IsModified reports
' whether a caller has changed the definition since it was built. The three-argument constructor
' assigns name, type and size through those setters and then clears the flag, so a newly built
' field reads as unmodified. Properties are kept in a separate Properties collection, and
' CreateProperty only builds a Property object without adding it to that collection.
Imports dalnoNex.IDAO
Imports dalnoNex.IDAO.IDAO_Constants
Namespace Any
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Friend Class Field : Implements IField
    Private _AllowZeroLength As Boolean = False
    Public Property AllowZeroLength As Boolean Implements IDAO.IField.AllowZeroLength
        Get
            Return _AllowZeroLength
        End Get
        Set(value As Boolean)
            _AllowZeroLength = value
            ' Every tracked setter marks the field modified, even when the new value equals the
            ' old one.
            _IsModified = True
        End Set
    End Property
    Public Sub AppendChunk(psSource As Object) Implements IDAO.IField.AppendChunk
        Throw New NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub
    Private _Attributes As Integer = 0
    Public Property Attributes As Integer Implements IDAO.IField.Attributes
        Get
            Return _Attributes
        End Get
        Set(value As Integer)
            _Attributes = value
            _IsModified = True
        End Set
    End Property
    Private _Caption As String = ""
    Public Property Caption As String Implements IDAO.IField.Caption
        Get
            Return _Caption
        End Get
        Set(value As String)
            _Caption = value
            _IsModified = True
        End Set
    End Property
    Private _CaptionIsVertical As Boolean = False
    Public Property CaptionIsVertical As Boolean Implements IDAO.IField.CaptionIsVertical
        Get
            Return _CaptionIsVertical
        End Get
        Set(value As Boolean)
            _CaptionIsVertical = value
            _IsModified = True
        End Set
    End Property

    Public Function CreateProperty(Optional pvsName As String = Nothing, Optional pveType As DataTypeEnum = DataTypeEnum.dbTypeNotSet, Optional pvsValue As String = Nothing, Optional pvbDDL As Boolean = False) As IProperty Implements IDAO.IField.CreateProperty
        Try
            ' The Property constructor receives name, type and the DDL flag; the value is applied
            ' separately below.
            Dim proProp As New [Property](pvsName, pveType, pvbDDL)
            ' Only a value other than Nothing is assigned, so omitting pvsValue leaves whatever
            ' default the Property constructor sets.
            If pvsValue IsNot Nothing Then proProp.Value = pvsValue
            Return proProp
        Catch ex As Exception
            ' GetCurrentMethod().Name produces a message such as "Error in CreateProperty:"
            ' followed by the inner message; the original exception type is not kept.
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try
    End Function
    Private _DataUpdatable As Boolean = False
    Public ReadOnly Property DataUpdatable As Boolean Implements IDAO.IField.DataUpdatable
        Get
            Return _DataUpdatable
        End Get
    End Property
    Private _DefaultValue As String = ""
    Public Property DefaultValue As String Implements IDAO.IField.DefaultValue
        Get
            Return _DefaultValue
        End Get
        Set(value As String)
            _DefaultValue = value
            _IsModified = True
        End Set
    End Property
    Private _Description As String = ""
    Public Property Description As String Implements IDAO.IField.Description
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
            _IsModified = True
        End Set
    End Property
    Private _FieldSize As Integer = 0
    Public ReadOnly Property FieldSize As Integer Implements IDAO.IField.FieldSize
        Get
            Return _FieldSize
        End Get
    End Property
    Private Event Field_Prop_Append(pro_Object As Object, pvoProp As IProperty) Implements IField.Field_Property_Append
    Private Event Field_Prop_Delete(pro_Object As Object, pvoProp As IProperty) Implements IField.Field_Property_Delete
    Friend Event Field_Rename(sOldName As String) Implements IField.Field_Rename
    Private _ForeignName As String = ""
    Public Property ForeignName As String Implements IDAO.IField.ForeignName
        Get
            Return _ForeignName
        End Get
        Set(value As String)
            _ForeignName = value
            _IsModified = True
        End Set
    End Property
    Default Public ReadOnly Property GetChunk(pvlOffset As Integer, pvlNumBytes As Integer) As Object Implements IDAO.IField.GetChunk
        Get
            Throw New NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    ''' <summary>
    ''' The dirty flag is cleared only by the three-argument constructor; no member here resets it
    ''' after later edits.
    ''' </summary>
    Private _IsModified As Boolean = False
    Public ReadOnly Property IsModified As Boolean Implements IDAO.IField.IsModified
        Get
            Return _IsModified
        End Get
    End Property
    Private _Name As String = ""
    Public Property Name As String Implements IDAO.IField.Name
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            _IsModified = True
        End Set
    End Property
    Private _OrdinalPosition As Integer = 0
    Public Property OrdinalPosition As Integer Implements IDAO.IField.OrdinalPosition
        Get
            Return _OrdinalPosition
        End Get
        Set(value As Integer)
            _OrdinalPosition = value
            _IsModified = True
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents, so assigning through the setter rebinds any Handles-clause handlers to
    ''' the new collection.
    ''' </summary>
    Private WithEvents _Properties As Properties
    Public Property Properties As IProperties Implements IDAO.IField.Properties
        Get
            Return _Properties
        End Get
        Set(value As IProperties)
            ' Needs the concrete Properties type, so another IProperties implementation fails the
            ' conversion at run time. Unlike the other setters, this one does not mark the field
            ' modified.
            _Properties = value
        End Set
    End Property
    Private _Required As Boolean = False
    Public Property Required As Boolean Implements IDAO.IField.Required
        Get
            Return _Required
        End Get
        Set(value As Boolean)
            _Required = value
            _IsModified = True
        End Set
    End Property
    Private _Size As Integer = 0
    Public Property Size As Integer Implements IDAO.IField.Size
        Get
            Return _Size
        End Get
        Set(value As Integer)
            _Size = value
            _IsModified = True
        End Set
    End Property
    Private _SourceField As String = ""
    Public ReadOnly Property SourceField As String Implements IDAO.IField.SourceField
        Get
            Return _SourceField
        End Get
    End Property
    Private _SourceTable As String = ""
    Public ReadOnly Property SourceTable As String Implements IDAO.IField.SourceTable
        Get
            Return _SourceTable
        End Get
    End Property
    ''' <summary>
    ''' dbTypeNotSet is the initial value, which marks a field built with the parameterless
    ''' constructor as still untyped.
    ''' </summary>
    Private _Type As DataTypeEnum = DataTypeEnum.dbTypeNotSet
    Public Property Type As DataTypeEnum Implements IDAO.IField.Type
        Get
            Return _Type
        End Get
        Set(value As DataTypeEnum)
            _Type = value
            _IsModified = True
        End Set
    End Property
    Private _ValidateOnSet As Boolean = False
    Public Property ValidateOnSet As Boolean Implements IDAO.IField.ValidateOnSet
        Get
            Return _ValidateOnSet
        End Get
        Set(value As Boolean)
            _ValidateOnSet = value
            _IsModified = True
        End Set
    End Property
    Private _ValidationRule As String = ""
    Public Property ValidationRule As String Implements IDAO.IField.ValidationRule
        Get
            Return _ValidationRule
        End Get
        Set(value As String)
            _ValidationRule = value
            _IsModified = True
        End Set
    End Property
    Private _ValidationText As String = ""
    Public Property ValidationText As String Implements IDAO.IField.ValidationText
        Get
            Return _ValidationText
        End Get
        Set(value As String)
            _ValidationText = value
            _IsModified = True
        End Set
    End Property
    Private _Value As Object = Nothing
    Public Property Value As Object Implements IDAO.IField.Value
        Get
            Return _Value
        End Get
        Set(value As Object)
            _Value = value
            _IsModified = True
        End Set
    End Property
    ''' <summary>
    ''' Does the same as the Value setter, including raising the dirty flag, and is exposed as a
    ''' method for callers that can't use the property.
    ''' </summary>
    Public Sub SetValueObject(pvoValue As Object) Implements IField.SetValueObject
        _Value = pvoValue
        _IsModified = True
    End Sub
    Public Sub New()
    End Sub
    Public Sub New(pvsName As String, pveType As DataTypeEnum, pviSize As Integer)
        Me.New()
        Try
            ' Goes through the public setters rather than the backing fields, so any logic added
            ' to those setters also runs here.
            Me.Name = pvsName
            Me.Type = pveType
            Me.Size = pviSize
            ' Resetting has to come after the three assignments, because each setter above turns
            ' the flag back on.
            _IsModified = False
        Catch ex As Exception
            ' Inside a constructor GetCurrentMethod().Name returns ".ctor", so the message reads
            ' "Error in .ctor : " followed by the inner message.
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
