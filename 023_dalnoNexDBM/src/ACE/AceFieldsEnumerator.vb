' Walks a DAO Fields collection by ordinal position for AceFields.GetEnumerator and hands out a
' new AceField wrapper for each element. The position starts before the first item, so MoveNext
' must be called before Current is read. Reset returns the position to the start.
Imports System.Collections

Imports dalnoNex
Imports Microsoft.Office.Interop
Imports dalnoNex.IDAO

Namespace ACE
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class AceFieldsEnumerator
	Implements IEnumerator
	Implements IDisposable

	''' <summary>
	''' A value of -1 means the position is before the first item.
	''' </summary>
	Private _Position As Integer = -1
	Private _Items As Access.Dao.Fields

	Public Sub New(ByVal poFieldsCollection As Microsoft.Office.Interop.Access.Dao.Fields)
		Try
			_Items = poFieldsCollection
		Catch ex As Exception
			Throw New Exception("Error in New(): " & ex.Message)
		End Try
	End Sub

	Public Sub Dispose() Implements System.IDisposable.Dispose
		Me.Finalize()
	End Sub

	Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
		Get
			Try
				' Before the first MoveNext, or after MoveNext returns False, this index is out of
				' range, and the DAO error comes back as the wrapped Current error.
				Dim ltable As Access.Dao.Field = _Items(_Position)
				Return New AceField(ltable)
			Catch ex As Exception
				Throw New Exception("Error in Current() get: " & ex.Message)
			End Try
		End Get
	End Property

	Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
		Try
			_Position = _Position + 1
			' Count is read on every call. Example with 3 fields: successive calls move to 0, 1
			' and 2 and return True, then move to 3 and return False.
			Return _Position < _Items.Count
		Catch ex As Exception
			Throw New Exception("Error in MoveNext(): " & ex.Message)
		End Try
	End Function


	Public Sub Reset() Implements System.Collections.IEnumerator.Reset
		Try
			_Position = -1
		Catch ex As Exception
			Throw New Exception("Error in Reset(): " & ex.Message)
		End Try
	End Sub

End Class
End Namespace
