' Keeps one owner's index objects in a 1-based VBA-style collection and exposes them by Name or by
' 0-based position. Item is the default member, so code can write list(0) or list("name"), as the
' copy constructor does. Text lookups scan Name first and fall back to the collection key, while
' integer positions are shifted up by one before they reach the collection. IndexesEnumerator
' reads the same live collection with a cursor that starts before the first element. Failures
' inside Try blocks are rethrown as plain Exceptions prefixed with the member's name.
Option Explicit On

Imports VBA
Imports VBACollectionFactory
Imports System.Reflection

Namespace Any
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class Indexes
    Implements IDAO.IIndexes
    Implements System.Collections.IEnumerable

    Friend Event Index_Append(pvoIndex As IDAO.IIndex) Implements IDAO.IIndexes.Index_Append
    Friend Event Index_Delete(pvoIndex As IDAO.IIndex) Implements IDAO.IIndexes.Index_Delete
    Friend Event Index_Rename(pvoIndex As IDAO.IIndex, pvsOldName As String) Implements IDAO.IIndexes.Index_Rename

    Friend Event Index_Field_Append(pvoField As IDAO.IField, pvoIndex As IDAO.IIndex) Implements IDAO.IIndexes.Index_Field_Append
    Friend Event Index_Field_Delete(pvoField As IDAO.IField, pvoIndex As IDAO.IIndex) Implements IDAO.IIndexes.Index_Field_Delete
    Friend Event Index_Field_Rename(pvoField As IDAO.IField, pvoIndex As IDAO.IIndex, pvsOldName As String, pvsNewName As String) Implements IDAO.IIndexes.Index_Field_Rename

    ''' <summary>
    ''' Filled only through Append and the copy constructor, both of which add without a key, so
    ''' name searches rely on the Name scan in Item, Exists and Delete.
    ''' </summary>
    Private _Items As Collection
    Public Sub Append(pvoIndex As IDAO.IIndex) Implements IDAO.IIndexes.Append
        Try
            _Items.Add(pvoIndex)
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    ReadOnly Property Count As Integer Implements IDAO.IIndexes.Count
        Get
            Count = _Items.Count()
        End Get
    End Property

    Public Sub Delete(pvsName As String) Implements IDAO.IIndexes.Delete
        Try
            ' Removes only the first index whose Name matches and then leaves at once, because the
            ' loop's upper bound was fixed at entry. Entries must be Index instances for the cast.
            ' With no match it removes by collection key, and a failure there comes back wrapped.
            For I As Integer = 1 To _Items.Count
                If CType(_Items.Item(I), Index).Name = pvsName Then _Items.Remove(I) : Exit Sub
            Next
            _Items.Remove(pvsName)
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    Public Function Exists(pvsIndexName As String) As Boolean Implements IDAO.IIndexes.Exists
        Try
            ' This is a linear, exact match on Name, and an empty list returns False.
            For Each loIndex As Index In _Items
                If loIndex.Name = pvsIndexName Then Exists = True : Exit Function
            Next
            Exists = False
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

    Default ReadOnly Property Item(pvoIndex As Object) As IDAO.IIndex Implements IDAO.IIndexes.Item
        Get
            Try
                ' With entries "PK" and "IX1", Item("IX1") returns the second one through the
                ' scan, and Item(1) reads slot 2 and returns the same object. Item(1L) is a Long,
                ' so it returns Nothing.
                If TypeOf pvoIndex Is String Then
                    For Each loIndex As Index In _Items
                        If loIndex.Name = CStr(pvoIndex) Then Return loIndex
                    Next
                    Item = _Items.Item(CStr(pvoIndex))
                ElseIf TypeOf pvoIndex Is Short Or _
                    TypeOf pvoIndex Is Integer Then
                    Item = _Items.Item(CInt(pvoIndex) + 1)
                Else : Item = Nothing
                End If
            Catch ex As Exception
                Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Public Sub Refresh() Implements IDAO.IIndexes.Refresh
        Throw New NotImplementedException(MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' Hands over the private collection itself, so the enumerator sees later Append and Delete
    ''' calls.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator, IDAO.IIndexes.GetEnumerator
        Return New IndexesEnumerator(_Items)
    End Function

    Public Sub New()
        Dim NewCollectionFactory As New CollectionFactory
        _Items = NewCollectionFactory.NewVBACollection
    End Sub

    ''' <summary>
    ''' Takes the concrete Indexes rather than IDAO.IIndexes and reads it through the default Item
    ''' at 0-based positions, which matches the shift in Item. An empty source leaves the copy
    ''' empty.
    ''' </summary>
    Public Sub New(pvoIndexes As Indexes)
        Me.New()
        Try
            For I As Integer = 0 To pvoIndexes.Count - 1
                _Items.Add(pvoIndexes(I))
            Next
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class IndexesEnumerator
    Implements System.Collections.IEnumerator
    Implements System.IDisposable

    ''' <summary>
    ''' -1 means before the first index, and Current reads slot _Position + 1, so Current needs a
    ''' successful MoveNext first.
    ''' </summary>
    Dim _Position As Integer = -1
    Private _Items As Collection
    Public Sub New(pvoIndexesCollection As Collection)
        _Items = pvoIndexesCollection
    End Sub

    ''' <summary>
    ''' After the reference is cleared, MoveNext and Current fail and come back wrapped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Items = Nothing
        GC.Collect()
    End Sub

    ReadOnly Property Current() As Object
        Get
            Try
                ' For three indexes, MoveNext gives positions 0, 1 and 2 (slots 1 to 3) and
                ' returns False at 3. An entry that is not an Index fails this cast and is
                ' rethrown wrapped.
                Current = CType(_Items.Item(_Position + 1), Index)
            Catch ex As Exception
                Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The only member bound to IEnumerator.Current; it forwards to Current so For Each gets the
    ''' same cast Index.
    ''' </summary>
    ReadOnly Property System_Collections_IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Return Me.Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Try : _Position += 1
            Return _Position < _Items.Count
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        ' Only rewinds the cursor, so the next MoveNext starts again at slot 1 of whatever the
        ' collection holds at that time.
        Try : _Position = -1
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
