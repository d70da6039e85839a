' A cursor over a DAO table's indexes, used by AceIndexes.GetEnumerator, that yields a new
' AceIndex wrapper for the index at the current position.
Imports AccessDao = Microsoft.Office.Interop.Access.Dao

Namespace ACE
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class AceIndexesEnumerator
        Implements IEnumerator
        Implements IDisposable

        Private _Position As Integer = -1
        Private _Items As AccessDao.Indexes

        Public Sub New(poIndexes As AccessDao.Indexes)
            _Items = poIndexes
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            'nothing to dispose here
            Me.Finalize()
        End Sub

        Public ReadOnly Property Current As Object Implements IEnumerator.Current
            Get
                ' There is no Try here, so reading Current before the first MoveNext, at position
                ' -1, surfaces DAO's own error rather than an "Error in ..." message.
                Dim oIndex As AccessDao.Index = _Items(_Position)
                Return New AceIndex(oIndex)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            _Position += 1
            ' Starting from -1, the first call tests position 0, so an empty collection returns
            ' False at once.
            Return (_Position < _Items.Count)
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            _Position = -1
        End Sub

    End Class

End Namespace
