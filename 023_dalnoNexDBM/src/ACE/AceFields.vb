' Wraps a DAO Fields collection behind IFields and forwards Append, Count, Delete, Item and
' Refresh to it. Each Field it returns is wrapped in a new AceField. GetEnumerator hands the same
' DAO collection to AceFieldsEnumerator, so both .NET and COM clients can iterate it. Errors from
' the collection are rethrown as a plain Exception named after the member.
Imports System.Collections
Imports dalnoNex

Imports Microsoft.Office.Interop
Imports dalnoNex.IDAO

Namespace ACE
''' <summary>
''' Wraps a DAO Fields collection behind IFields. Exists and Items are not supported and
''' throw NotImplementedException.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class AceFields
	Implements IFields

	Private _Fields As Access.Dao.Fields

	Public Sub New()
		MyBase.New()
		_Fields = Nothing
	End Sub

	Public Sub New(ByRef pFields As Access.Dao.Fields)	'Used when reading Fields collection.
		Me.New
		Try
			_Fields = pFields
		Catch ex As Exception
			Throw New Exception("Error in New(field): " & ex.Message)
		End Try
	End Sub

#Region "Implementation"
#Region "Interface IFields"

	Friend Event Field_Append As IDAO.IFields.Field_AppendEventHandler Implements IDAO.IFields.Field_Append

	Public Sub Append(pvoField As IField) Implements IFields.Append
		Try
			' The cast accepts only AceField; any other IField implementation raises
			' InvalidCastException, which is rethrown as the Append error. The DAO field
			' underneath the wrapper is what gets appended.
			_Fields.Append(CType(pvoField, AceField).DaoObject)
		Catch ex As Exception
			Throw New Exception("Error in Append(): " & ex.Message)
		End Try
	End Sub

	Public ReadOnly Property Count As Integer Implements IFields.Count
		Get
			Try
				Return _Fields.Count
			Catch ex As Exception
				Throw New Exception("Error in Count() get: " & ex.Message)
			End Try
		End Get
	End Property

	Friend Event Field_Delete As IDAO.IFields.Field_DeleteEventHandler Implements IDAO.IFields.Field_Delete

	Public Sub Delete(pvsName As String) Implements IFields.Delete
		Try
			' This removes the field by name directly from the DAO collection; an unknown name
			' surfaces as the Delete error.
			_Fields.Delete(pvsName)
		Catch ex As Exception
			Throw New Exception("Error in Delete(): " & ex.Message)
		End Try
	End Sub

	Public ReadOnly Property Exists(pvsFieldName As String) As Boolean Implements IFields.Exists
		Get
			Throw New NotImplementedException("Exists() get")
		End Get
	End Property

	Default Public ReadOnly Property Item(pvoIndex As Object) As IField Implements IFields.Item
		Get
			Try
				' pvoIndex goes to DAO unchanged, so it can be a name or an ordinal, whichever DAO
				' accepts. Each call returns a new wrapper, so modified flags and local captions
				' are not shared between reads.
				Dim ltable As Access.Dao.Field = _Fields.Item(pvoIndex)
				Return New AceField(ltable)
			Catch ex As Exception
				Throw New Exception("Error in Item() get: " & ex.Message)
			End Try
		End Get
	End Property

	Friend Event Field_Property_Append As IDAO.IFields.Field_Property_AppendEventHandler Implements IDAO.IFields.Field_Property_Append
	Friend Event Field_Property_Delete As IDAO.IFields.Field_Property_DeleteEventHandler Implements IDAO.IFields.Field_Property_Delete

	Friend Event Field_Rename As IDAO.IFields.Field_RenameEventHandler Implements IDAO.IFields.Field_Rename


	Public Property Items As VBA.Collection Implements IFields.Items
		Get
			Throw New NotImplementedException("Items() get")
		End Get
		Set(pvcItems As VBA.Collection)
			Throw New NotImplementedException("Items() set")
		End Set
	End Property

	Public Sub Refresh() Implements IFields.Refresh
		Try
			_Fields.Refresh()
		Catch ex As Exception
			Throw New Exception("Error in Refresh(): " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' DispId -4 marks the standard new-enumerator member. The custom marshaler turns the returned
	''' IEnumerator into an IEnumVARIANT, which lets COM clients such as VBA use For Each on this
	''' collection.
	''' </summary>
	<System.Runtime.InteropServices.DispId(-4)> _
	Public Function GetEnumerator() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler,CustomMarshalers,Version=2.0.0.0, Culture=Neutral, PublicKeyToken=b03f5f7f11d50a3a")> IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

		Try
			Return New AceFieldsEnumerator(_Fields)
		Catch ex As Exception
			Throw New Exception("Error in GetEnumerator(): " & ex.Message)
		End Try
	End Function

#End Region

#End Region

End Class
End Namespace
