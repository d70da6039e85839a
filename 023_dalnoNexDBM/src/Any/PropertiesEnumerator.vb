' Provides For Each over a Properties collection, using a 0-based cursor over the 1-based VBA
' Collection it was handed and casting each item to the Property class. MoveNext advances the
' cursor and reports whether it is still below Count. Current reads position cursor + 1, so
' reading it before the first MoveNext asks for item 0 and fails with a wrapped exception.
Imports VBA_Collection = VBA.Collection

Namespace Any

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Friend Class PropertiesEnumerator

    Implements System.Collections.IEnumerator, System.IDisposable

#Region "Data fields"

    ''' <summary>
    ''' Reset puts the cursor back here; with an empty collection the first MoveNext compares 0 &lt;
    ''' 0 and returns False.
    ''' </summary>
    Private _Position As Integer = -1
    Private _Items As VBA_Collection

#End Region

#Region "Constructors"

    Public Sub New(poPropertiesCollection As VBA_Collection)
        Me._Items = poPropertiesCollection
    End Sub

#End Region

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Drops the collection reference and forces a full garbage collection; afterwards the
        ' enumerator cannot be used, since MoveNext would fail on the missing collection.
        Me._Items = Nothing
        GC.Collect()
    End Sub

    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get

            Try

                Return DirectCast(Me._Items.Item(Me._Position + 1), [Property])

            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext

        Try

            Me._Position += 1

            Return (Me._Position < Me._Items.Count)

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset

        Try

            Me._Position = -1

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

End Class

End Namespace
