' Represents one column of an index as a lightweight DAO.IField. It keeps only a name, caption,
' vertical-caption flag, description, required flag, data type and attribute bits in private
' fields. Every member that would need record data, sizes, validation or a property bag throws
' InvalidOperationException instead. A field can be built by name through the one-argument
' constructor, and IndexFields holds such fields without keys and casts appended ones to this
' class. No member reads another member's state, so the properties may be set in any order.
Imports VB = Microsoft.VisualBasic
Imports DAO = dalnoNex.IDAO

Namespace Any

''' <summary>
''' AutoDual makes the runtime generate a dual class interface, so COM clients reach these members
''' both through IDispatch and by early-bound calls; adding, removing or reordering public members
''' changes that generated interface.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Friend Class IndexField
    Implements DAO.IField

#Region "Data fields"

    ''' <summary>
    ''' Nothing for an Integer is 0, so the attribute bits start cleared; whatever is assigned later
    ''' is stored and returned as given, with no check of which bits are set.
    ''' </summary>
    Private _Attributes As Integer = Nothing

    Private _Caption As String = ""

    Private _CaptionIsVertical As Boolean = False

    ''' <summary>
    ''' No member of this class assigns this field, so DataUpdatable reports False for every
    ''' instance.
    ''' </summary>
    Private _DataUpdatable As Boolean = False

    Private _Description As String = ""

    ''' <summary>
    ''' Starts empty; the one-argument constructor and the Name setter are its only writers, and
    ''' IndexFields finds fields by comparing this value.
    ''' </summary>
    Private _Name As String = ""

    Private _Required As Boolean = False

    ''' <summary>
    ''' Stays dbTypeNotSet until a caller assigns Type; nothing here derives the type from data.
    ''' </summary>
    Private _Type As IDAO.IDAO_Constants.DataTypeEnum = IDAO.IDAO_Constants.DataTypeEnum.dbTypeNotSet

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Leaves every field at its declared default: empty strings, False flags, attribute bits 0 and
    ''' type dbTypeNotSet.
    ''' </summary>
    Sub New()

    End Sub

    Sub New(ByVal pvsName As String)

        ' Me.New() runs first, together with the field initializers, so the name stored on the
        ' next line is not reset to the empty default.
        Me.New()
        Me._Name = pvsName

    End Sub

#End Region

    Public Property AllowZeroLength As Boolean Implements DAO.IField.AllowZeroLength
        Get
            ' Unsupported members throw InvalidOperationException carrying the current method's
            ' name; inside a property that method is the accessor, so this getter's message reads
            ' get_AllowZeroLength and the setter's reads set_AllowZeroLength.
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
        Set(ByVal Value As Boolean)
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Sub AppendChunk(ByVal psSource As Object) Implements DAO.IField.AppendChunk
        ' The argument is ignored and the call always throws, with the message AppendChunk.
        Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' The value is stored verbatim; no bit combination is validated or mirrored into Required or
    ''' any other flag.
    ''' </summary>
    Public Property Attributes As Integer Implements DAO.IField.Attributes
        Get
            Return Me._Attributes
        End Get
        Set(ByVal value As Integer)
            Me._Attributes = value
        End Set
    End Property

    Public Property Caption As String Implements DAO.IField.Caption
        Get
            Return Me._Caption
        End Get
        Set(ByVal value As String)
            Me._Caption = value
        End Set
    End Property

    Public Property CaptionIsVertical As Boolean Implements DAO.IField.CaptionIsVertical
        Get
            Return Me._CaptionIsVertical
        End Get
        Set(ByVal value As Boolean)
            Me._CaptionIsVertical = value
        End Set
    End Property

    ''' <summary>
    ''' Every argument is ignored and no property is created; the call always throws, and Properties
    ''' throws too, so an index field has no property bag.
    ''' </summary>
    Public Function CreateProperty(Optional pvsName As String = Nothing, Optional pveType As DAO.IDAO_Constants.DataTypeEnum = DAO.IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvsValue As String = Nothing, Optional pvbDDL As Boolean = False) As DAO.IProperty Implements DAO.IField.CreateProperty
        Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Function

    ''' <summary>
    ''' Read-only to callers, and no member here changes the backing field.
    ''' </summary>
    Public ReadOnly Property DataUpdatable As Boolean Implements DAO.IField.DataUpdatable
        Get
            Return Me._DataUpdatable
        End Get
    End Property

    Public Property DefaultValue As String Implements DAO.IField.DefaultValue
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
        Set(ByVal Value As String)
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Property Description As String Implements DAO.IField.Description
        Get
            Return Me._Description
        End Get
        Set(ByVal value As String)
            Me._Description = value
        End Set
    End Property

    Public ReadOnly Property FieldSize As Integer Implements DAO.IField.FieldSize
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Private Event Field_Prop_Append(pvoProperty As DAO.IProperty) Implements DAO.IField.Field_Property_Append
    Private Event Field_Prop_Delete(pvsPropertyname As String) Implements DAO.IField.Field_Property_Delete
    Friend Event Field_Rename(ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String) Implements DAO.IField.Field_Rename

    Public Property ForeignName As String Implements DAO.IField.ForeignName
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
        Set(ByVal Value As String)
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    ''' <summary>
    ''' Both the offset and the byte count are ignored; reading it throws with the message
    ''' get_GetChunk.
    ''' </summary>
    Public ReadOnly Property GetChunk(ByVal pvlOffset As Integer, ByVal pvlNumBytes As Integer) As Object Implements DAO.IField.GetChunk
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public ReadOnly Property IsModified As Boolean Implements DAO.IField.IsModified
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    ''' <summary>
    ''' IndexFields.Exists, Item and Delete locate a field by comparing this value, so renaming a
    ''' field changes which lookups find it there.
    ''' </summary>
    Public Property Name As String Implements DAO.IField.Name
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property

    Public Property OrdinalPosition As Integer Implements DAO.IField.OrdinalPosition
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
        Set(ByVal Value As Integer)
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    ''' <summary>
    ''' Both accessors throw, matching CreateProperty, so code that walks every field's Properties
    ''' fails on an index field.
    ''' </summary>
    Public Property Properties As DAO.IProperties Implements DAO.IField.Properties
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
        Set(ByVal Value As DAO.IProperties)
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Property Required As Boolean Implements DAO.IField.Required
        Get
            Return Me._Required
        End Get
        Set(ByVal value As Boolean)
            Me._Required = value
        End Set
    End Property

    Public Property Size As Integer Implements DAO.IField.Size
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
        Set(ByVal Value As Integer)
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public ReadOnly Property SourceField As String Implements DAO.IField.SourceField
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public ReadOnly Property SourceTable As String Implements DAO.IField.SourceTable
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    ''' <summary>
    ''' A plain stored value; it is not checked against Size or FieldSize, both of which throw here.
    ''' </summary>
    Public Property Type As DAO.IDAO_Constants.DataTypeEnum Implements DAO.IField.Type
        Get
            Return Me._Type
        End Get
        Set(ByVal value As DAO.IDAO_Constants.DataTypeEnum)
            Me._Type = value
        End Set
    End Property

    Public Property ValidateOnSet As Boolean Implements DAO.IField.ValidateOnSet
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
        Set(ByVal Value As Boolean)
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Property ValidationRule As String Implements DAO.IField.ValidationRule
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
        Set(ByVal Value As String)
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Property ValidationText As String Implements DAO.IField.ValidationText
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
        Set(ByVal Value As String)
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    ''' <summary>
    ''' Value and SetValueObject both throw, so an index field carries no record data; only the
    ''' descriptive properties above hold state.
    ''' </summary>
    Public Property Value As Object Implements DAO.IField.Value
        Get
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Get
        Set(ByVal Value As Object)
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Set
    End Property

    Public Sub SetValueObject(pvoValue As Object) Implements DAO.IField.SetValueObject
        Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

End Class

End Namespace
