' Describes a field inside a relation, where only naming and display settings are kept. Name,
' ForeignName, Caption, CaptionIsVertical and Description are stored in auto-properties, and
' DataUpdatable is fixed at False. Other IField members, such as type, size, value, validation and
' properties, throw InvalidOperationException on both get and set, so code that walks these fields
' must stay with the stored settings. The name can be given at construction.
Imports System.Runtime.InteropServices
Imports dalnoNex.IDAO

Namespace Any

''' <summary>
''' COM-visible through a generated dual interface; being Friend, it can only be created inside this
''' assembly.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> Friend Class RelationField
    Implements IDAO.IField


    Public Property AllowZeroLength As Boolean Implements IDAO.IField.AllowZeroLength
        Get
            ' Throw messages use the prefix AnyRelationField, not the class name RelationField, so
            ' a caught message names AnyRelationField.
            Throw New InvalidOperationException("AnyRelationField.AllowZeroLength()")
        End Get
        Set(value As Boolean)
            Throw New InvalidOperationException("AnyRelationField.AllowZeroLength()")
        End Set
    End Property

    ''' <summary>
    ''' Chunk writes are refused, since no data is held.
    ''' </summary>
    Public Sub AppendChunk(psSource As Object) Implements IDAO.IField.AppendChunk
        Throw New InvalidOperationException("AnyRelationField.AppendChunk()")
    End Sub

    ''' <summary>
    ''' Attributes is not kept for relation fields, so both accessors throw, whereas
    ''' AnyQuerydefField stores a value starting at 0.
    ''' </summary>
    Public Property Attributes As Integer Implements IDAO.IField.Attributes
        Get
            Throw New InvalidOperationException("AnyRelationField.Attributes()")
        End Get
        Set(value As Integer)
            Throw New InvalidOperationException("AnyRelationField.Attributes()")
        End Set
    End Property

    ''' <summary>
    ''' One of the few members with storage; callers read the empty-string default until something
    ''' is assigned.
    ''' </summary>
    Public Property Caption As String = "" Implements IDAO.IField.Caption
    '-----------------------------------------------------------------------------------------------------------------
    Public Property CaptionIsVertical As Boolean = False Implements IDAO.IField.CaptionIsVertical
    '------------------------------------------------------------------------------------------------------------------
    Public Function CreateProperty(Optional pvsName As String = vbNullString, Optional pveType As IDAO.IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvsValue As String = vbNullString, Optional pvbDDL As Boolean = False) As IDAO.IProperty Implements IDAO.IField.CreateProperty

        ' Throws, so no extra property can be attached to a relation field.
        Throw New InvalidOperationException("AnyRelationField.CreateProperty()")

    End Function
    '------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property DataUpdatable As Boolean = False Implements IDAO.IField.DataUpdatable
    '-------------------------------------------------------------------------------------------------------------------
    Public Property DefaultValue As String Implements IDAO.IField.DefaultValue
        Get
            ' Default values do not apply here; get and set both throw.
            Throw New InvalidOperationException("AnyRelationField.DefaultValue()")
        End Get
        Set(value As String)
            Throw New InvalidOperationException("AnyRelationField.DefaultValue()")
        End Set
    End Property
    '---------------------------------------------------------------------------------------------------------------------
    Public Property Description As String = "" Implements IDAO.IField.Description
    '-------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property FieldSize As Integer Implements IDAO.IField.FieldSize
        Get
            ' FieldSize throws, and so does Size further down, so no width can be read from a
            ' relation field.
            Throw New InvalidOperationException("AnyRelationField.FieldSize()")
        End Get
    End Property
    '---------------------------------------------------------------------------------------------------------------
    Public Property ForeignName As String = "" Implements IDAO.IField.ForeignName
    '----------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property GetChunk(pvlOffset As Integer, pvlNumBytes As Integer) As Object Implements IDAO.IField.GetChunk
        Get
            Throw New InvalidOperationException("AnyRelationField.GetChunk()")
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property IsModified As Boolean Implements IDAO.IField.IsModified
        Get
            ' Changes are not tracked, so asking whether the field was modified throws.
            Throw New InvalidOperationException("AnyRelationField.IsModified()")
        End Get
    End Property
    '-------------------------------------------------------------------------------------------------------------------
    Public Property Name As String = "" Implements IDAO.IField.Name
    '--------------------------------------------------------------------------------------------------------------------
    Public Property OrdinalPosition As Integer Implements IDAO.IField.OrdinalPosition
        Get
            ' No position within the relation is kept; both accessors throw.
            Throw New InvalidOperationException("AnyRelationField.OrdinalPosition()")
        End Get
        Set(value As Integer)
            Throw New InvalidOperationException("AnyRelationField.OrdinalPosition()")
        End Set
    End Property
    '---------------------------------------------------------------------------------------------------------------------
    Public Event Field_Prop_Append(pvoProperty As IDAO.IProperty) Implements IDAO.IField.Field_Property_Append
    '---------------------------------------------------------------------------------------------------------------------
    Public Event Field_Prop_Delete(pvsName As String) Implements IDAO.IField.Field_Property_Delete
    '---------------------------------------------------------------------------------------------------------------------
    Friend Event Field_Rename As IDAO.IField.Field_RenameEventHandler
    '----------------------------------------------------------------------------------------------------------

	Public Property Properties As IDAO.IProperties Implements IDAO.IField.Properties
		Get
			' No property collection is kept, so even reading Properties throws instead of
			' returning Nothing.
			Throw New InvalidOperationException("AnyRelationField.Properties()")
		End Get
		Set(value As IProperties)
			Throw New InvalidOperationException("AnyRelationField.Properties()")
		End Set
	End Property
	'-------------------------------------------------------------------------------------------------------------------

	Public Property Required As Boolean Implements IDAO.IField.Required
		Get
			' Required, Size, SourceField, SourceTable and Type all throw, so no column definition
			' can be read from a relation field.
			Throw New InvalidOperationException("AnyRelationField.Required()")
		End Get
		Set(value As Boolean)
			Throw New InvalidOperationException("AnyRelationField.Required()")
		End Set
	End Property
	'--------------------------------------------------------------------------------------------------------------------
	Public Property Size As Integer Implements IDAO.IField.Size
		Get
			Throw New InvalidOperationException("AnyRelationField.Size()")
		End Get
		Set(value As Integer)
			Throw New InvalidOperationException("AnyRelationField.Size()")
		End Set
	End Property
	'------------------------------------------------------------------------------------------------------------------------
	Public ReadOnly Property SourceField As String Implements IDAO.IField.SourceField
		Get
			Throw New InvalidOperationException("AnyRelationField.SourceField()")
		End Get
	End Property
	'-----------------------------------------------------------------------------------------------------------------------
	Public ReadOnly Property SourceTable As String Implements IDAO.IField.SourceTable
		Get
			Throw New InvalidOperationException("AnyRelationField.SourceTable()")
		End Get
	End Property
	'------------------------------------------------------------------------------------------------------------------------
	Public Property Type As IDAO.IDAO_Constants.DataTypeEnum Implements IDAO.IField.Type
		Get
			' The data type is not available either, so callers cannot branch on Type for these
			' fields.
			Throw New InvalidOperationException("AnyRelationField.Type()")
		End Get
		Set(value As IDAO_Constants.DataTypeEnum)
			Throw New InvalidOperationException("AnyRelationField.Type()")
		End Set
	End Property
	'------------------------------------------------------------------------------------------------------------------------
	Public Property ValidateOnSet As Boolean Implements IDAO.IField.ValidateOnSet
		Get
			' Unlike AnyQuerydefField, none of the validation settings can be stored:
			' ValidateOnSet, ValidationRule and ValidationText all throw.
			Throw New InvalidOperationException("AnyRelationField.ValidateOnSet()")
		End Get
		Set(value As Boolean)
			Throw New InvalidOperationException("AnyRelationField.ValidateOnSet()")
		End Set
	End Property
	'------------------------------------------------------------------------------------------------------------------------
	Public Property ValidationRule As String Implements IDAO.IField.ValidationRule
		Get
			Throw New InvalidOperationException("AnyRelationField.ValidationRule()")
		End Get
		Set(value As String)
			Throw New InvalidOperationException("AnyRelationField.ValidationRule()")
		End Set
	End Property
	'------------------------------------------------------------------------------------------------------------------------
	Public Property ValidationText As String Implements IDAO.IField.ValidationText
		Get
			Throw New InvalidOperationException("AnyRelationField.ValidationText()")
		End Get
		Set(value As String)
			Throw New InvalidOperationException("AnyRelationField.ValidationText()")
		End Set
	End Property
	'------------------------------------------------------------------------------------------------------------------------
	Public Property Value As Object Implements IDAO.IField.Value
		Get
			' No value is held, so reading or writing Value throws, as SetValueObject does below
			' with only its method name as the message.
			Throw New InvalidOperationException("AnyRelationField.Value()")
		End Get
		Set(value As Object)
			Throw New InvalidOperationException("AnyRelationField.Value()")
		End Set
	End Property
	'------------------------------------------------------------------------------------------------------------------------
    Public Sub SetValueObject(pvoValue As Object) Implements IField.SetValueObject
        Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    ''' <summary>
    ''' Leaves every stored setting at its default, empty strings and False.
    ''' </summary>
    Public Sub New()

    End Sub
	Public Sub New(pvsName As String)
		' Runs the parameterless constructor first, then writes the auto-property's backing field,
		' so Name returns pvsName. A Nothing argument leaves Name as Nothing rather than "".
		Me.New
		_Name = pvsName
	End Sub


End Class
End Namespace
