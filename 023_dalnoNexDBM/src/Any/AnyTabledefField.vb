' Describes one column of a table definition behind IField. Its descriptive values, such as name,
' type, size, ordinal position, caption, default value and the required and validation settings,
' are plain stored values read and written through matching properties. The value- and data-access
' members, including Value, GetChunk, AppendChunk, IsModified, FieldSize and ValidateOnSet, throw
' InvalidOperationException on every call. Callers can therefore only read and write the stored
' definition. The IField events are declared but never raised in this class, and the source and
' updatability values are never assigned, so they keep their initial values.
Option Explicit On
Option Strict On

Imports dalnoNex.IDAO.IDAO_Constants
Imports dalnoNex.IDAO

Namespace Any
''' <summary>
''' AutoDual exposes the public members through a generated dual COM interface, as AnyTable does.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Friend Class AnyTabledefField
   Implements IField

#Region "Fields"
   Private _AllowZeroLength As Boolean = False     'Should this should be implemented in belleLia's version?
   Private _Attributes As Integer = 0              'This should be delivered by AnyDAL and processed by
   Private _Caption As String = ""                 ' these properties
   Private _CaptionIsVertical As Boolean = False
   Private _DataUpdatable As Boolean = False
   Private _DefaultValue As Object = ""    'Windows Default appears to not be implemented in Microsoft ACE
   Private _Description As String = ""
   Private _Name As String = ""
   Private _OrdinalPosition As Integer = 0         ' Nothing more than an automatic serial number
   ''' <summary>
   ''' No initializer, so Properties returns Nothing until a collection is assigned.
   ''' </summary>
   Private _Properties As Properties
   Private _Required As Boolean = False
   ''' <summary>
   ''' Stored without any check against Type; zero or negative sizes are accepted.
   ''' </summary>
   Private _Size As Integer = 0
   Private _SourceField As String = ""
   Private _SourceTable As String = ""
   ''' <summary>
   ''' Stays dbTypeNotSet until the Type setter runs; nothing here derives it from Size or
   ''' DefaultValue.
   ''' </summary>
   Private _Type As IDAO_Constants.DataTypeEnum = DataTypeEnum.dbTypeNotSet
   Private _ValidationRule As String = ""          ' Not (yet) implemented in belleLia
   Private _ValidationText As String = ""
#End Region

#Region "Methods"
   ''' <summary>
   ''' Throws InvalidOperationException on every call, whatever psSource holds.
   ''' </summary>
   Public Sub AppendChunk(psSource As Object) Implements IField.AppendChunk
      Throw New InvalidOperationException("AnyTabledefField.AppendChunk()")
   End Sub

   ''' <summary>
   ''' Unlike AnyTable.CreateProperty, this builds nothing and throws InvalidOperationException for
   ''' any arguments.
   ''' </summary>
   Public Function CreateProperty(Optional pvsName As String = Nothing, Optional pveType As DataTypeEnum = DataTypeEnum.dbTypeNotSet, Optional pvsValue As String = Nothing, Optional pvbDDL As Boolean = False) As IProperty Implements IField.CreateProperty
      Throw New InvalidOperationException("AnyTabledefField.CreateProperty()")
   End Function

   ''' <summary>
   ''' Not part of IField, since it has no Implements clause. It throws with the message
   ''' "SetValueObject".
   ''' </summary>
   Public Sub SetValueObject(pvoValue As Object)
      Throw New InvalidOperationException(Reflection.MethodBase.GetCurrentMethod().Name)
   End Sub
#End Region

#Region "Properties"
   Public Property AllowZeroLength As Boolean Implements IField.AllowZeroLength
      Get
         Return _AllowZeroLength
      End Get
      Set(value As Boolean)
         _AllowZeroLength = value
      End Set
   End Property

   Public Property Attributes As Integer Implements IField.Attributes
      Get
         Return _Attributes
      End Get
      Set(value As Integer)
         _Attributes = value
      End Set
   End Property

   Public Property Caption As String Implements IField.Caption
      Get
         Return _Caption
      End Get
      Set(value As String)
         _Caption = value
      End Set
   End Property

   Public Property CaptionIsVertical As Boolean Implements IField.CaptionIsVertical
      Get
         Return _CaptionIsVertical
      End Get
      Set(value As Boolean)
         _CaptionIsVertical = value
      End Set
   End Property

   ''' <summary>
   ''' _DataUpdatable is never assigned in this class, so this always returns False.
   ''' </summary>
   Public ReadOnly Property DataUpdatable As Boolean Implements IField.DataUpdatable
      Get
         Return _DataUpdatable
      End Get
   End Property

   Public Property DefaultValue As String Implements IField.DefaultValue
      Get
         ' Read through CStr, so a stored Nothing is returned as Nothing. The initial empty
         ' string keeps a new column readable as an empty default.
         Return CStr(_DefaultValue)
      End Get
      Set(value As String)
         ' This setter is the only writer of _DefaultValue, so the field only ever holds a String
         ' or Nothing, and the CStr in the getter never meets another type.
         _DefaultValue = value
      End Set
   End Property

   Public Property Description As String Implements IField.Description
      Get
         Return _Description
      End Get
      Set(value As String)
         _Description = value
      End Set
   End Property

   ''' <summary>
   ''' Throws on every read. Use Size for the stored column length.
   ''' </summary>
   Public ReadOnly Property FieldSize As Integer Implements IField.FieldSize
      Get
         Throw New InvalidOperationException("AnyTabledefField.FieldSize()")
      End Get
   End Property

   ''' <summary>
   ''' Private events only satisfy IField, and only this class could raise them. Like Field_Rename,
   ''' none is raised here.
   ''' </summary>
   Private Event Field_Prop_Append As IField.Field_Property_AppendEventHandler Implements IField.Field_Property_Append
   Private Event Field_Prop_Delete As IField.Field_Property_DeleteEventHandler Implements IField.Field_Property_Delete
   Friend Event Field_Rename(ByVal pvsOldName As String, ByVal pvsNewName As String) Implements IField.Field_Rename
   Public Property ForeignName As String Implements IField.ForeignName
      Get
         Throw New InvalidOperationException("AnyTabledefField.ForeignName()")
      End Get
      Set(value As String)
         Throw New InvalidOperationException("AnyTabledefField.ForeignName()")
      End Set
   End Property

   ''' <summary>
   ''' The offset and byte count are ignored; every read throws InvalidOperationException.
   ''' </summary>
   Public ReadOnly Property GetChunk(pvlOffset As Integer, pvlNumBytes As Integer) As Object Implements IField.GetChunk
      Get
         Throw New InvalidOperationException("AnyTabledefField.GetChunk()")
      End Get
   End Property

   Public ReadOnly Property IsModified As Boolean Implements IField.IsModified
      Get
         Throw New InvalidOperationException("AnyTabledefField.IsModified()")
      End Get
   End Property

   Public Property Name As String Implements IField.Name
      Get
         Return _Name
      End Get
      Set(value As String)
         _Name = value
      End Set
   End Property

   ''' <summary>
   ''' Stored as given: setting it neither reorders other columns nor checks for a duplicate
   ''' position.
   ''' </summary>
   Public Property OrdinalPosition As Integer Implements IField.OrdinalPosition
      Get
         Return _OrdinalPosition
      End Get
      Set(value As Integer)
         _OrdinalPosition = value
      End Set
   End Property

   Public Property Properties As IProperties Implements IField.Properties
      Get
         Return _Properties
      End Get
      Set(value As IProperties)
         ' Nothing passes through CType, while an IProperties implementation other than Properties
         ' throws InvalidCastException.
         _Properties = CType(value, Properties)
      End Set
   End Property

   Public Property Required As Boolean Implements IField.Required
      Get
         Return _Required
      End Get
      Set(value As Boolean)
         _Required = value
      End Set
   End Property

   Public Property Size As Integer Implements IField.Size
      Get
         Return _Size
      End Get
      Set(value As Integer)
         _Size = value
      End Set
   End Property

   ''' <summary>
   ''' Never assigned in this class, so this always returns the empty string.
   ''' </summary>
   Public ReadOnly Property SourceField As String Implements IField.SourceField
      Get
         Return _SourceField
      End Get
   End Property

   ''' <summary>
   ''' Never assigned in this class, so this always returns the empty string.
   ''' </summary>
   Public ReadOnly Property SourceTable As String Implements IField.SourceTable
      Get
         Return _SourceTable
      End Get
   End Property

   Public Property Type As DataTypeEnum Implements IField.Type
      Get
         Return _Type
      End Get
      Set(value As DataTypeEnum)
         _Type = value
      End Set
   End Property

   ''' <summary>
   ''' Both reading and writing throw InvalidOperationException.
   ''' </summary>
   Public Property ValidateOnSet As Boolean Implements IField.ValidateOnSet
      Get
         Throw New InvalidOperationException("AnyTabledefField.ValidateOnSet()")
      End Get
      Set(value As Boolean)
         Throw New InvalidOperationException("AnyTabledefField.ValidateOnSet()")
      End Set
   End Property

   ''' <summary>
   ''' Kept only as text; this class never applies the rule or shows ValidationText.
   ''' </summary>
   Public Property ValidationRule As String Implements IField.ValidationRule
      Get
         Return _ValidationRule
      End Get
      Set(value As String)
         _ValidationRule = value
      End Set
   End Property

   Public Property ValidationText As String Implements IField.ValidationText
      Get
         Return _ValidationText
      End Get
      Set(value As String)
         _ValidationText = value
      End Set
   End Property

   ''' <summary>
   ''' Both get and set throw InvalidOperationException, so this column holds no row value.
   ''' </summary>
   Public Property Value As Object Implements IField.Value
      Get
         Throw New InvalidOperationException("AnyTabledefField.Value()")
      End Get
      Set(value As Object)
         Throw New InvalidOperationException("AnyTabledefField.Value()")
      End Set
   End Property

#End Region

End Class
End Namespace
