' Holds the definition of one table behind the ITabledef interface: its name, connection string,
' source table name, attributes, validation rule and text, and its fields, indexes and properties
' collections, which callers assign through setters. The Create methods build a standalone Field,
' Index or Property from their arguments and only return it, so the caller must append it to the
' matching collection. The collection setters cast the incoming interface value to the concrete
' type stored in the backing field. Every ITabledef event is declared here, but no code in this
' class raises any of them.
Option Explicit On
Option Strict On

Imports dalnoNex.IDAO.IDAO_Constants
Imports dalnoNex.IDAO
Namespace Any
''' <summary>
''' AutoDual makes COM interop generate a dual interface from the class's public members, so the
''' members are reachable both early-bound and through late-bound dispatch.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Friend Class AnyTable
   Implements ITabledef

#Region "Fields"
   ''' <summary>
   ''' Kept as a plain integer; this class never interprets or checks individual attribute bits.
   ''' </summary>
   Private _Attributes As Integer = 0
   Private _Connect As String = ""
   ''' <summary>
   ''' No code in this class writes this field, so DateCreated always returns Nothing.
   ''' </summary>
   Private _DateCreated As Object = Nothing
   ''' <summary>
   ''' Held as the concrete AnyTabledefFields type and Nothing until the Fields setter runs, so
   ''' reading Fields on a fresh table yields Nothing.
   ''' </summary>
   Private _Fields As AnyTabledefFields = Nothing
   Private _Indexes As Indexes = Nothing
   ''' <summary>
   ''' Like _DateCreated, never assigned here, so LastUpdated stays Nothing.
   ''' </summary>
   Private _LastUpdated As Object = Nothing
   Private _Name As String = ""
   Private _Properties As Properties = Nothing
   ''' <summary>
   ''' Never assigned in this class, so RecordCount reports 0 whatever the collections hold.
   ''' </summary>
   Private _RecordCount As Integer = 0
   Private _SourceTableName As String = ""
   ''' <summary>
   ''' Never assigned in this class, so Updatable reports False.
   ''' </summary>
   Private _Updatable As Boolean = False
   Private _ValidationRule As String = ""
   Private _ValidationText As String = ""

#End Region

#Region "Methods"
   ''' <summary>
   ''' Builds a Field from name, type and size, with -1 as the size when none is given, and does not
   ''' touch _Fields.
   ''' </summary>
   Public Function CreateField(Optional pvsName As String = vbNullString,
                               Optional pveType As DataTypeEnum = DataTypeEnum.dbTypeNotSet,
                               Optional pvlSize As Integer = -1) As IField Implements ITabledef.CreateField
      Try
         CreateField = New Field(pvsName, pveType, pvlSize)
      Catch ex As Exception
         ' GetCurrentMethod.Name yields "CreateField", so a constructor failure reaches the caller
         ' as a plain Exception with a message such as "Error in CreateField:" plus the inner
         ' message.
         Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & ":" & ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Returns a new Index carrying only the name; it is not added to _Indexes.
   ''' </summary>
   Public Function CreateIndex(Optional pvsName As String = vbNullString) As IIndex Implements ITabledef.CreateIndex
      Try
         CreateIndex = New Index(pvsName)
      Catch ex As Exception
         Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & ":" & ex.Message)
      End Try

   End Function

   Public Function CreateProperty(Optional pvsName As String = vbNullString,
                                  Optional pveType As DataTypeEnum = DataTypeEnum.dbTypeNotSet,
                                  Optional pvoValue As Object = Nothing,
                                  Optional pvbDDL As Boolean = False) As IProperty Implements ITabledef.CreateProperty
      Try
         ' The value is passed as text: 42 becomes "42" and Nothing stays Nothing. The constructor
         ' takes the DDL flag before the value, unlike this method's parameter order.
         CreateProperty = New [Property](pvsName, pveType, pvbDDL, If(pvoValue Is Nothing, Nothing, pvoValue.ToString))
      Catch ex As Exception
         Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & ":" & ex.Message)
      End Try
   End Function

   ''' <summary>
   ''' Every call throws NotImplementedException whose message is "OpenRecordset".
   ''' </summary>
   Public Function OpenRecordset(Optional pveType As RecordsetTypeEnum = RecordsetTypeEnum.dbNotSet,
                                 Optional pveOptions As RecordsetOptionEnum = RecordsetOptionEnum.dbNotSet) As IRecordset Implements ITabledef.OpenRecordset
      Throw New NotImplementedException(Reflection.MethodBase.GetCurrentMethod.Name)
   End Function
#End Region

#Region "Properties"
   Public Property Attributes As Integer Implements ITabledef.Attributes
      Get
         Return _Attributes
      End Get
      Set(value As Integer)
         _Attributes = value
      End Set
   End Property

   Public Property Connect As String Implements ITabledef.Connect
      Get
         Return _Connect
      End Get
      Set(value As String)
         _Connect = value
      End Set
   End Property

   Public ReadOnly Property DateCreated As Object Implements ITabledef.DateCreated
      Get
         Return _DateCreated
      End Get
   End Property

   ''' <summary>
   ''' Events from here to Table_Property_Delete exist to satisfy ITabledef; nothing in this class
   ''' raises them, so handlers attached to them do not fire from this class.
   ''' </summary>
   Public Event Table_Field_Append(pvsTable As String, pvsField As String) Implements ITabledef.Table_Field_Append
   Public Event Table_Field_Delete(pvsTable As String, pvsField As String) Implements ITabledef.Table_Field_Delete
   Friend Event Table_Field_Rename(pvsTable As String, pvsOldName As String, pvsNewName As String) Implements ITabledef.Table_Field_Rename
   Event Table_Field_Property_Append(pvsTable As String, pvsField As String, pvsProperty As String) Implements ITabledef.Table_Field_Property_Append
   Event Table_Field_Property_Delete(pvsTable As String, pvsField As String, pvsProperty As String) Implements ITabledef.Table_Field_Property_Delete
   Public Property Fields As IFields Implements ITabledef.Fields
      Get
         Return _Fields
      End Get
      Set(value As IFields)
         ' CType lets Nothing through, but any IFields implementation other than AnyTabledefFields
         ' throws InvalidCastException.
         _Fields = CType(value, AnyTabledefFields)
      End Set
   End Property

   Public Event Table_Index_Append(pvsTable As String, pvsIndex As String) Implements ITabledef.Table_Index_Append
   Public Event Table_Index_Delete(pvsTable As String, pvsIndex As String) Implements ITabledef.Table_Index_Delete
   Friend Event Table_Index_Rename(pvsTable As String, pvsOldName As String, pvsNewName As String) Implements ITabledef.Table_Index_Rename
   Public Event Table_Index_Field_Append(pvsTable As String, pvsIndex As String, pvsField As String) Implements ITabledef.Table_Index_Field_Append
   Public Event Table_Index_Field_Delete(pvsTable As String, pvsIndex As String, pvsField As String) Implements ITabledef.Table_Index_Field_Delete
   Public Event Table_Index_Field_Rename(pvsTable As String, pvsIndex As String, pvsOldName As String, pvsNewName As String) Implements ITabledef.Table_Index_Field_Rename
   Public Property Indexes As IIndexes Implements ITabledef.Indexes
      Get
         Return _Indexes
      End Get
      Set(value As IIndexes)
         ' Same rule as Fields: only an Indexes instance or Nothing is accepted.
         _Indexes = CType(value, Indexes)
      End Set
   End Property

   Public ReadOnly Property LastUpdated As Object Implements ITabledef.LastUpdated
      Get
         Return _LastUpdated
      End Get
   End Property
   Public Event Table_Rename(pvsOldName As String, pvsNewName As String) Implements ITabledef.Table_Rename
   ''' <summary>
   ''' Assigning a new name only overwrites _Name; Table_Rename is not raised.
   ''' </summary>
   Public Property Name As String Implements ITabledef.Name
      Get
         Return _Name
      End Get
      Set(value As String)
         _Name = value
      End Set
   End Property


   Event Table_Property_Append(pvsTable As String, pvsProperty As String) Implements ITabledef.Table_Property_Append
   Event Table_Property_Delete(pvsTable As String, pvsProperty As String) Implements ITabledef.Table_Property_Delete
   Public Property Properties As IProperties Implements ITabledef.Properties
      Get
         Return _Properties
      End Get
      Set(value As IProperties)
         ' Only a Properties instance or Nothing is accepted; another IProperties implementation
         ' throws InvalidCastException.
         _Properties = CType(value, Properties)
      End Set
   End Property

   Public ReadOnly Property RecordCount As Integer Implements ITabledef.RecordCount
      Get
         Return _RecordCount
      End Get
   End Property

   Public Property SourceTableName As String Implements ITabledef.SourceTableName
      Get
         Return _SourceTableName
      End Get
      Set(value As String)
         _SourceTableName = value
      End Set
   End Property

   Public ReadOnly Property Updatable As Boolean Implements ITabledef.Updatable
      Get
         Return _Updatable
      End Get
   End Property

   ''' <summary>
   ''' Stored as given; this class never evaluates the rule or ValidationText against any data.
   ''' </summary>
   Public Property ValidationRule As String Implements ITabledef.ValidationRule
      Get
         Return _ValidationRule
      End Get
      Set(value As String)
         _ValidationRule = value
      End Set
   End Property

   Public Property ValidationText As String Implements ITabledef.ValidationText
      Get
         Return _ValidationText
      End Get
      Set(value As String)
         _ValidationText = value
      End Set
   End Property
#End Region

End Class
End Namespace
