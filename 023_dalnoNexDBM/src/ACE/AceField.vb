' Wraps one DAO Field from the Access interop library behind the IField interface, so callers work
' against IField rather than DAO. Most properties read and write straight through to the wrapped
' field. Caption, CaptionIsVertical and Description are held only in this object. Each setter that
' succeeds sets a modified flag, and IsModified reports it only when a DAO field was supplied at
' construction. Failures are caught and rethrown as a plain Exception whose message starts with
' the member's name, so callers cannot catch by the original exception type.
Imports dalnoNex
Imports Microsoft.Office.Interop
Imports dalnoNex.IDAO

Namespace ACE
''' <summary>
''' AutoDual exposes a dual class interface to COM, so both early-bound and late-bound COM clients
''' can call these members directly.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class AceField
	Implements IField

	''' <summary>
	''' This is Nothing after the parameterless constructor, and every member that reads it then
	''' fails with a NullReferenceException, which surfaces through that member's wrapped Exception.
	''' </summary>
	Private _Field As Access.Dao.Field
	''' <summary>The wrapped DAO object, for the collections' Append.</summary>
	Friend ReadOnly Property DaoObject As Access.Dao.Field
		Get
			' AceFields.Append casts its argument to AceField and hands this object to the DAO
			' Fields collection, so only fields wrapped by this class can be appended.
			Return _Field
		End Get
	End Property
	''' <summary>
	''' Only the constructor that receives a DAO field sets this, and IsModified depends on it.
	''' </summary>
	Private _IsInitialized As Boolean
	''' <summary>
	''' Each successful setter sets this and nothing in this class clears it, so once it is True it
	''' stays True for the life of this wrapper.
	''' </summary>
	Private _IsModified As Boolean

	''' <summary>
	''' These three values are never written to the DAO field here. AceFields.Item and the
	''' enumerator build a fresh AceField on each read, so values set on one wrapper are not seen
	''' through another.
	''' </summary>
	Private _Caption As String = Nothing 'Field Caption.
	Private _CaptionIsVertical As Boolean = False
	Private _Description As String = Nothing 'Description for help. Usage unknown, but can be used to create comment for query, table design, ...

	'Public Constructors

	Public Sub New()
		MyBase.New()
		_Field = Nothing
		_IsInitialized = False
		_IsModified = False
	End Sub

	''' <summary>
	''' This marks the wrapper as initialized, so later successful setters make IsModified return
	''' True.
	''' </summary>
	Public Sub New(ByRef pField As Access.Dao.Field)	'Used when reading Fields collection.
		Me.New
		Try
			_Field = pField
			_IsInitialized = True
		Catch ex As Exception
			Throw New Exception("Error in New(): " & ex.Message)
		End Try
	End Sub


#Region "Implementation"

#Region "Interface IField"

	Public ReadOnly Property IsModified As Boolean Implements IDAO.IField.IsModified
		Get
			Try
				' Both flags must be True. Example: after New() and Caption = "x", _IsModified is
				' True but _IsInitialized is False, so this returns False. With a DAO field
				' supplied, the same assignment makes it return True.
				Return _IsInitialized And _IsModified
			Catch ex As Exception
				Throw New Exception("Error in IsModified() get: " & ex.Message)
			End Try
		End Get
	End Property

	Public Property AllowZeroLength As Boolean Implements IDAO.IField.AllowZeroLength
		Get
			Try
				Return _Field.AllowZeroLength
			Catch ex As Exception
				Throw New Exception("Error in AllowZeroLength() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As Boolean)
			Try
				_Field.AllowZeroLength = value
				' This is reached only when the DAO assignment did not throw, so a rejected value
				' leaves the flag as it was. Every setter below follows the same order.
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in AllowZeroLength() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Sub AppendChunk(psSource As Object) Implements IDAO.IField.AppendChunk
		' This always throws, so no chunk transfer is offered; GetChunk behaves the same way.
		Throw New NotImplementedException("AppendChunk")
	End Sub

	Public Property Attributes As Integer Implements IDAO.IField.Attributes
		Get
			Try
				Return _Field.Attributes
			Catch ex As Exception
				Throw New Exception("Error in Attributes() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As Integer)
			Try
				_Field.Attributes = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in Attributes() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Property Caption As String Implements IDAO.IField.Caption
		Get
			Try
				Return _Caption
			Catch ex As Exception
				Throw New Exception("Error in Caption() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As String)
			Try
				_Caption = value
				' The flag is set even when the new caption equals the old one.
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in Caption() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Property CaptionIsVertical As Boolean Implements IDAO.IField.CaptionIsVertical
		Get
			Try
				Return _CaptionIsVertical
			Catch ex As Exception
				Throw New Exception("Error in CaptionIsVertical() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As Boolean)
			Try
				_CaptionIsVertical = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in CaptionIsVertical() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Function CreateProperty(Optional pvsName As String = Nothing,
	Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet,
	Optional pvsValue As String = Nothing, Optional pvbDDL As Boolean = False) _
	As IProperty Implements IDAO.IField.CreateProperty
		Try
			' The arguments pass straight to DAO, including the defaults when omitted. The new
			' property is only wrapped, not appended to Properties, and IsModified is unaffected.
			Dim lDaoProperty As Access.Dao.Property = _Field.CreateProperty(pvsName, pveType, pvsValue, pvbDDL)

			Return New AceProperty(lDaoProperty)
		Catch ex As Exception
			Throw New Exception("Error in CreateProperty(): " & ex.Message)
		End Try
	End Function

	Public ReadOnly Property DataUpdatable As Boolean Implements IDaO.IField.DataUpdatable	'Y/N. Usage?
		'This is a run-time only property. See MSDN.
		Get
			Try
				Return _Field.DataUpdatable
			Catch ex As Exception
				Throw New Exception("Error in DataUpdatable() get: " & ex.Message)
			End Try
		End Get
	End Property

	Public Property DefaultValue As String Implements IDAO.IField.DefaultValue
		Get
			Try
				' If DAO returns Nothing here, ToString throws, and the caller sees the wrapped
				' get error instead of a null result.
				Return _Field.DefaultValue.ToString()
			Catch ex As Exception
				Throw New Exception("Error in DefaultValue() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As String)
			Try
				_Field.DefaultValue = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in DefaultValue() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Property Description As String Implements IDAO.IField.Description
		Get
			Try
				Return _Description
			Catch ex As Exception
				Throw New Exception("Error in Description() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As String)
			Try
				_Description = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in Description() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public ReadOnly Property FieldSize As Integer Implements IDAO.IField.FieldSize
		Get
			Try
				Return _Field.FieldSize
			Catch ex As Exception
				Throw New Exception("Error in FieldSize() get: " & ex.Message)
			End Try
		End Get
	End Property

	Public Property ForeignName As String Implements IDAO.IField.ForeignName
		Get
			Try
				Return _Field.ForeignName
			Catch ex As Exception
				Throw New Exception("Error in ForeignName() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As String)
			Try
				_Field.ForeignName = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in ForeignName() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public ReadOnly Property GetChunk(pviOffset As Integer, pviNumBytes As Integer) As Object Implements IDAO.IField.GetChunk
		Get
			Throw New NotImplementedException("GetChunk() get")
		End Get
	End Property

	Friend Event Field_Rename As IDAO.IField.Field_RenameEventHandler Implements IDAO.IField.Field_Rename

	Public Property Name As String Implements IDAO.IField.Name
		'Can use Rename on Fields collection
		Get
			Try
				Return _Field.Name
			Catch ex As Exception
				Throw New Exception("Error in Name() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As String)
			Try
				_Field.Name = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in Name() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Property OrdinalPosition As Integer Implements IDAO.IField.OrdinalPosition 'Unique order of field in table
		'RENAME/DROP column, reopen Table to refresh dbReorder.
		'Delete column, then add column.
		Get
			Try
				Return _Field.OrdinalPosition
			Catch ex As Exception
				Throw New Exception("Error in OrdinalPosition() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As Integer)
			Try
				' CShort narrows to 16 bits. A value of 5 stays 5, but 40000 overflows, and the
				' OverflowException comes back as the wrapped set error before the DAO field is
				' touched.
				_Field.OrdinalPosition = CShort(value)
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in OrdinalPosition() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Property Properties As IProperties Implements IDAO.IField.Properties
		Get
			Try
				' A new AceProperties wrapper is built on every read, so two reads give distinct
				' objects over the same DAO collection.
				Return New AceProperties(_Field.Properties)
			Catch ex As Exception
				Throw New Exception("Error in Properties() get: " & ex.Message)
			End Try
		End Get
		Set(value As IProperties)
			' This always throws, so the properties collection cannot be replaced through this
			' wrapper.
			Throw New NotImplementedException("Properties() set")
		End Set
	End Property

	Friend Event Field_Property_Append As IDAO.IField.Field_Property_AppendEventHandler Implements IDAO.IField.Field_Property_Append
	Friend Event Field_Property_Delete As IDAO.IField.Field_Property_DeleteEventHandler Implements IDAO.IField.Field_Property_Delete

	Public Property Required As Boolean Implements IDAO.IField.Required
		Get
			Try
				Return _Field.Required
			Catch ex As Exception
				Throw New Exception("Error in Required() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As Boolean)
			Try
				_Field.Required = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in Required() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Property Size As Integer Implements IDAO.IField.Size 'Maximum Size of the field.
		Get
			Try
				Return _Field.Size
			Catch ex As Exception
				Throw New Exception("Error in Size() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As Integer)
			Try
				_Field.Size = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in Size() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public ReadOnly Property SourceField As String Implements IDAO.IField.SourceField 'Usage?
		Get
			Try
				Return _Field.SourceField
			Catch ex As Exception
				Throw New Exception("Error in SourceField() get: " & ex.Message)
			End Try
		End Get
	End Property

	Public ReadOnly Property SourceTable As String Implements IDAO.IField.SourceTable	'Usage?
		Get
			Try
				Return _Field.SourceTable
			Catch ex As Exception
				Throw New Exception("Error in SourceTable() get: " & ex.Message)
			End Try
		End Get
	End Property

	Public Property Type As IDAO_Constants.DataTypeEnum Implements IDAO.IField.Type
		Get
			Try
				' The DAO type code is cast to DataTypeEnum without checking that it matches a
				' defined member.
				Return CType(_Field.Type, IDAO_Constants.DataTypeEnum)
			Catch ex As Exception
				Throw New Exception("Error in Type() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As IDAO_Constants.DataTypeEnum )
			Try
				' This is narrowed with CShort as in OrdinalPosition, so an enum value outside the
				' 16-bit range throws before the DAO field changes.
				_Field.Type = CShort(value)
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in Type() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Property ValidateOnSet As Boolean Implements IDAO.IField.ValidateOnSet	'Usage? Not accessible to tables and queries? Or grid only?
		Get
			Try
				Return _Field.ValidateOnSet
			Catch ex As Exception
				Throw New Exception("Error in ValidateOnSet() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As Boolean)
			Try
				_Field.ValidateOnSet = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in ValidateOnSet() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Property ValidationRule As String Implements IDAO.IField.ValidationRule	'Not accessible to Tables or Queries? Or grid only?
		Get
			Try
				Return _Field.ValidationRule
			Catch ex As Exception
				Throw New Exception("Error in ValidationRule() get: " & ex.Message)
			End Try
		End Get
		Set(ByVal value As String)
			Try
				_Field.ValidationRule = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in ValidationRule() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Property ValidationText As String Implements IDAO.IField.ValidationText	'Not accessible to Tables or Queries? Or Grid only?
		Get
			Try
				Return _Field.ValidationText
			Catch ex As Exception
				Throw New Exception("Error in ValidationText() get: " & ex.Message)
			End Try
		End Get
		Set(value As String)
			Try
				_Field.ValidationText = value
				_IsModified = True
			Catch ex As Exception
				Throw New Exception("Error in ValidationText() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Property Value As  Object Implements IDAO.IField.Value
		Get
			Try
				Return _Field.Value
			Catch ex As Exception
				Throw New Exception("Error in Value() get: " & ex.Message)
			End Try

		End Get
		Set(value As  Object)
			Try
				' Assigning Nothing is ignored: the field keeps its value and IsModified is not
				' set. SetValueObject is the way to pass Nothing through.
				If value Is Nothing Then
				Else
					_Field.Value = value
					_IsModified = True
				End If
			Catch ex As Exception
				Throw New Exception("Error in Value() set: " & ex.Message)
			End Try
		End Set
	End Property

	Public Sub SetValueObject(pvoValue As Object) Implements IDAO.IField.SetValueObject
		' Unlike the Value setter, this assigns whatever it receives, Nothing included. It has no
		' Try block, so a DAO error reaches the caller unwrapped.
		_Field.Value = pvoValue
		_IsModified = True
	End Sub

#End Region

#End Region

End Class
End Namespace
