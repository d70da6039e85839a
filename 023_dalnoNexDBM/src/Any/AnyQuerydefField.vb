' Holds the descriptive settings of one query-definition field. Name, caption, type, size, ordinal
' position, description, required flag and validation text sit in auto-properties with fixed
' defaults and are read back unchanged. Members that would touch record data, track changes or add
' properties throw InvalidOperationException on every call, so callers may only set and read the
' stored settings. AnyQuerydefFields keeps these objects and finds them by their Name.
Imports System.Runtime.InteropServices
Imports dalnoNex.IDAO
Imports belleLiaLib

Namespace Any
''' <summary>
''' COM-visible through a generated dual interface. Being Friend, it can only be created inside this
''' assembly, and AnyQuerydefFields.Append accepts no other IField type.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> Friend Class AnyQuerydefField
	Implements IField

	Public Property AllowZeroLength As Boolean = False Implements IField.AllowZeroLength
	'---------------------------------------------------------------------------------------
	Public Sub AppendChunk(psSource) Implements IField.AppendChunk
        '---------------------------------------------------------------------------------------
        Throw New InvalidOperationException("AnyQuerydefField.AppendChunk()")

    End Sub
    '------------------------------------------------------------------------------------
    Public Property Attributes As Integer = 0 Implements IField.Attributes
    '------------------------------------------------------------------------------------
    Public Property Caption As String = "" Implements IField.Caption
    '------------------------------------------------------------------------------------
    Public Property CaptionIsVertical As Boolean = False Implements IField.CaptionIsVertical
    '------------------------------------------------------------------------------------
    Public Function CreateProperty(Optional pvsName As String = vbNullString, Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvsValue As String = vbNullString, Optional pvbDDL As Boolean = False) As IProperty Implements IField.CreateProperty

        ' Throws on each call, so no property can be added through the field itself; Properties
        ' can only be filled by assigning it from outside.
        Throw New InvalidOperationException("AnyQuerydefField.CreateProperty()")

    End Function
    '------------------------------------------------------------------------------------
    Public ReadOnly Property DataUpdatable As Boolean = False Implements IField.DataUpdatable
    '------------------------------------------------------------------------------------
    Public Property DefaultValue As String Implements IField.DefaultValue
        Get
            ' _DefaultValue is an untyped Object that starts as Nothing. Convert.ToString turns
            ' Nothing into an empty string, so a field whose default was never set reads back as
            ' "" rather than Nothing.
            Return Convert.ToString(_DefaultValue)
        End Get
        Set(value As String)
            _DefaultValue = value
        End Set
    End Property
    ''' <summary>
    ''' Declared without a type, so it is Object; the getter turns it back into a String.
    ''' </summary>
    Private _DefaultValue = Nothing
    '------------------------------------------------------------------------------------
    Public Property Description As String = "" Implements IField.Description
    '------------------------------------------------------------------------------------
    Public ReadOnly Property FieldSize As Integer Implements IField.FieldSize
        Get
            ' No size is computed for query fields, so reading FieldSize throws, while the
            ' separate Size property stores a plain value starting at 0.
            Throw New InvalidOperationException("AnyQuerydefField.FieldSize()")
        End Get

    End Property
    '------------------------------------------------------------------------------------
    Public Event Field_Prop_Append(pvoProperty As IProperty) Implements IField.Field_Property_Append
    '------------------------------------------------------------------------------------
    Public Event Field_Prop_Delete(pvsName As String) Implements IField.Field_Property_Delete
    '------------------------------------------------------------------------------------
    Friend Event Field_Rename As IField.Field_RenameEventHandler
    '------------------------------------------------------------------------------------
    Public Property ForeignName As String Implements IField.ForeignName
        Get
            ' ForeignName has no storage in this class; reading and writing both throw.
            Throw New InvalidOperationException("AnyQuerydefField.ForeignName()")
        End Get
        Set(value As String)
            Throw New InvalidOperationException("AnyQuerydefField.ForeignName()")
        End Set
    End Property
    '------------------------------------------------------------------------------------
    Public ReadOnly Property GetChunk(pvlOffset As Integer, pvlNumBytes As Integer) As Object Implements IField.GetChunk
        Get
            Throw New InvalidOperationException("AnyQuerydefField.GetChunk()")
        End Get
    End Property
    '------------------------------------------------------------------------------------
    Public ReadOnly Property IsModified As Boolean Implements IField.IsModified
        Get
            ' Changes are not tracked, so IsModified throws rather than reporting False.
            Throw New InvalidOperationException("AnyQuerydefField.IsModified()")
        End Get

    End Property
    '------------------------------------------------------------------------------------
    Public Property Name As String = "" Implements IField.Name
    '------------------------------------------------------------------------------------
    Public Property OrdinalPosition As Integer = 0 Implements IField.OrdinalPosition
    '------------------------------------------------------------------------------------
    Public Property Properties As IProperties Implements IField.Properties
        Get
            ' Returns whatever was last assigned. It stays Nothing until a caller sets it, since
            ' the class creates no collection of its own.
            Return _Properties
        End Get
        Set(value As IProperties)
            _Properties = value
        End Set
    End Property
    Private _Properties As Properties
    '------------------------------------------------------------------------------------
    Public Property Required As Boolean = False Implements IField.Required
    '------------------------------------------------------------------------------------
    Public Property Size As Integer = 0 Implements IField.Size
    '------------------------------------------------------------------------------------
    Public ReadOnly Property SourceField As String = "" Implements IField.SourceField
    '------------------------------------------------------------------------------------
    Public ReadOnly Property SourceTable As String = "" Implements IField.SourceTable
    '------------------------------------------------------------------------------------
    Public Property Type As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet Implements IField.Type
    '------------------------------------------------------------------------------------
    Public Property ValidateOnSet As Boolean Implements IField.ValidateOnSet
        Get
            ' Both accessors throw. ValidationRule and ValidationText are stored as text but never
            ' applied by this class.
            Throw New InvalidOperationException("AnyQuerydefField.ValidateOnSet()")
        End Get
        Set(value As Boolean)
            Throw New InvalidOperationException("AnyQuerydefField.ValidateOnSet()")
        End Set
    End Property
    '------------------------------------------------------------------------------------
    Public Property ValidationRule As String = "" Implements IField.ValidationRule
    '------------------------------------------------------------------------------------
    Public Property ValidationText As String = "" Implements IField.ValidationText
    '------------------------------------------------------------------------------------
    Public Property Value As Object Implements IField.Value
        Get
            ' The field carries no record value, so getting or setting Value throws.
            Throw New InvalidOperationException("AnyQuerydefField.Value()")
        End Get
        Set(value As Object)

            Throw New InvalidOperationException("AnyQuerydefField.Value()")

        End Set
    End Property
    '-----------------------------------------------------------------------------------
	Public Sub SetValueObject(pvoValue As Object) Implements IField.SetValueObject
		' Unlike the other members, the message comes from reflection and is just the method name,
		' SetValueObject, with no class prefix.
		Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod().Name)
	End Sub

End Class
End Namespace
