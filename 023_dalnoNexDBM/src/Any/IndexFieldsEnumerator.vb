' Walks an IndexFields collection for For Each, keeping a 0-based cursor over the 1-based VBA
' Collection it was handed. MoveNext advances the cursor and Current reads the item at cursor + 1,
' cast to IndexField. Current is valid only after a MoveNext that returned True.
Imports VBA_Collection = VBA.Collection

Namespace Any

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Friend Class IndexFieldsEnumerator : Implements System.Collections.IEnumerator, System.IDisposable

#Region "Data fields"

    ''' <summary>
    ''' -1 means before the first item. With two items, MoveNext gives 0 (True, Current reads item
    ''' 1), then 1 (True, item 2), then 2 (False).
    ''' </summary>
    Private _Position As Integer = -1
    Private _Items As VBA_Collection

#End Region

#Region "Constructors"

    Public Sub New(pvoFieldsCollection As VBA_Collection)
        Me._Items = pvoFieldsCollection
    End Sub

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        ' After the reference is cleared, MoveNext and Current fail and are rethrown wrapped;
        ' GC.Collect forces a full collection on every Dispose.
        Me._Items = Nothing
        GC.Collect()
    End Sub

    Public ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get

            Try

                Return DirectCast(DirectCast(Me._Items, VBA.Collection).Item(Me._Position + 1), IndexField)

            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext

        Try

            Me._Position += 1

            Return (Me._Position < Me._Items.Count)

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

    Public Sub Reset() Implements IEnumerator.Reset

        Try

            Me._Position = -1

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

End Class

End Namespace
