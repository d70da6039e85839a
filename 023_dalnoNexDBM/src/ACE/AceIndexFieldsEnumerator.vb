' Steps through a DAO index's fields by position for For Each loops over AceIndexFields. MoveNext
' advances the cursor and Current wraps the DAO field at that cursor in a new AceField, so Current
' is valid only after a MoveNext that returned True.
Imports dalnoNex.Utils
Imports AccessDao = Microsoft.Office.Interop.Access.Dao

Namespace ACE
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class AceIndexFieldsEnumerator
        Implements IEnumerator
        Implements IDisposable

        ''' <summary>
        ''' -1 means "before the first field"; MoveNext must run once before Current, otherwise the
        ''' lookup at -1 fails and is rethrown.
        ''' </summary>
        Private _Position As Integer = -1
        Private _Items As AccessDao.IndexFields

        Public Sub New(poFieldsCollection As AccessDao.IndexFields)
            Try
                _Items = poFieldsCollection
            Catch ex As Exception
                Throw New Exception("Error in New(): " & ex.Message)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            'nothing here to dispose
            Me.Finalize()
        End Sub

        Public ReadOnly Property Current As Object Implements IEnumerator.Current
            Get
                Dim oField As AccessDao.Field
                Try
                    ' The DAO collection is zero-based, so the position is used directly
                    ' for the lookup, and position 0 reads item 0.
                    oField = _Items(_Position)
                    Return New AceField(oField) 'field object
                Catch ex As Exception
                    Throw New Exception("Error in Current() get: " & ex.Message)
                End Try
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Try
                _Position += 1
                ' Count is read on every call, so fields added or removed during the loop change
                ' where it stops. With two fields the calls return True at 0, True at 1 and False
                ' at 2.
                Return (_Position < _Items.Count)
            Catch ex As Exception
                Throw New Exception("Error in MoveNext(): " & ex.Message)
            End Try
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            Try
                _Position = -1
            Catch ex As Exception
                Throw New Exception("Error in Reset(): " & ex.Message)
            End Try
        End Sub

    End Class
End Namespace
