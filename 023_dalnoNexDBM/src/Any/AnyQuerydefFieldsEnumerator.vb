' Steps through the field collection of AnyQuerydefFields for For Each. It keeps a 0-based
' position and turns it into the collection's 1-based item index on each read.
Imports System.Runtime.InteropServices
Imports dalnoNex.IDAO

Namespace Any
<ClassInterface(ClassInterfaceType.AutoDual)> Class AnyQuerydefFieldsEnumerator
    Implements IEnumerator, IDisposable

    ''' <summary>
    ''' -1 means before the first item, so MoveNext must be called before Current is read.
    ''' </summary>
    Private _Position As Integer = -1
    '------------------------------------------------------------------------------------
    Private _Items As VBA.Collection
    Public Sub New(pvoFieldsCollection As VBA.Collection)
        Try
            _Items = pvoFieldsCollection
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
        End Try

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Drops the reference to the shared collection and forces a full garbage collection; later
        ' calls on this enumerator fail.
        _Items = Nothing
        GC.Collect()
    End Sub
    '------------------------------------------------------------------------------------
    Public ReadOnly Property Current As Object Implements IEnumerator.Current
        Get
            Try
                ' Turns the 0-based position into the 1-based index: after the first MoveNext
                ' _Position is 0, so item 1 is returned.
                Return DirectCast(_Items.Item(_Position + 1), AnyQuerydefField)
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try

        End Get
    End Property
    '------------------------------------------------------------------------------------
    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        Try
            _Position += 1

            ' Count is read on each call, so with 2 items the calls return True, True, then False
            ' once _Position reaches 2.
            Return _Position < _Items.Count

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
        End Try
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        Try
            _Position = -1
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
