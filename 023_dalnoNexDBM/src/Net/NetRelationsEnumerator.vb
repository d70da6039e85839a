' Walks a VBA collection of relations for For Each, translating the .NET zero-based cursor to the
' collection's one-based indexes.
Imports dalnoNex.DBM.belleLiaShared
Imports dalnoNex.IDAO
Imports VBACollectionFactory

Namespace Net
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
    Class NetRelationsEnumerator
        Implements System.Collections.IEnumerator
        Implements IDisposable
        ''' <summary>
        ''' Zero-based cursor where -1 means before the first item, so Current must not be read
        ''' until MoveNext has returned True.
        ''' </summary>
        Dim _Position As Integer = -1
        Dim _Items As VBA.Collection

        ''' <summary>
        ''' With no collection given, an empty one is built, so the first MoveNext returns False.
        ''' </summary>
        Public Sub New()
            Dim loCollectionFactory As New VBACollectionFactory.CollectionFactory
            _Items = loCollectionFactory.NewVBACollection
        End Sub

        Public Sub New(ByVal pvoCollection As VBA.Collection)
            _Items = pvoCollection
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Finalize()
        End Sub

        Public ReadOnly Property Current As Object Implements IEnumerator.Current
            Get
                Try
                    ' The cursor is shifted by one for the one-based collection: after the first
                    ' MoveNext, _Position is 0 and item 1 is returned.
                    Return CType(_Items.Item(_Position + 1), IRelation)
                Catch ex As Exception
                    Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Try
                _Position = _Position + 1
                ' Advances first, then checks. With three items, positions 0, 1 and 2 return True,
                ' and the fourth call, at position 3, returns False.
                Return _Position < _Items.Count
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            Try
                _Position = -1
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub
    End Class
End Namespace
