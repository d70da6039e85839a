Option Explicit On

Imports System.Collections.Generic
Imports dalnoNex.IDAO.IDAO_Constants
Imports System.Runtime.InteropServices

Namespace Net
''' <summary>
''' Holds a table's indexes in a VBA.Collection keyed by index name, and passes on each member
''' index's events as its own, so owners subscribe only here.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class NetIndexes
    Implements IDAO.IIndexes, System.Collections.IEnumerable
    ''' <summary>
    ''' VBA.Collection is 1-based and matches keys without regard to case, so two indexes whose
    ''' names differ only in case cannot both be stored.
    ''' </summary>
    Private _Items As VBA.Collection

    Public Sub New()
        Dim l_oFactory As VBACollectionFactory.CollectionFactory = New VBACollectionFactory.CollectionFactory()
        _Items = l_oFactory.NewVBACollection()
    End Sub

#Region "IIndex_Field: Events"

    ''' <summary>
    ''' Fires when an IField is appended to a new IIndex, within the collection of IIndexes
    ''' </summary>
    ''' <param name="pvsIndexName">Name of the index the IField is being added to</param>
    ''' <param name="pvoField">The IField being added</param>
    ''' <remarks></remarks>
    Friend Event Index_Field_Append(ByVal pvsIndexName As String, ByVal pvoField As IDAO.IField) Implements IDAO.IIndexes.Index_Field_Append
    Private Sub ehIndexFieldAppend(ByVal pvsIndexName As String, ByVal pvoField As IDAO.IField)
        Try
            ' A handler runs synchronously here. Any exception it throws reaches the caller as a
            ' plain Exception whose message starts with this method's name.
            RaiseEvent Index_Field_Append(pvsIndexName, pvoField)
            ' DoEvents lets pending window messages run before returning, so UI code can re-enter
            ' this collection while the event is still being handled.
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fires when an IField is deleted from a new IIndex, within the collection of IIndexes
    ''' </summary>
    ''' <param name="pvsIndexName">Name of the index the IField is being deleted from</param>
    ''' <param name="pvsFieldName">The name of the IField being removed</param>
    ''' <remarks></remarks>
    Friend Event Index_Field_Delete(ByVal pvsIndexName As String, ByVal pvsFieldName As String) Implements IDAO.IIndexes.Index_Field_Delete
    Private Sub ehIndexFieldDelete(ByVal pvsIndexName As String, ByVal pvsFieldName As String)
        Try
            RaiseEvent Index_Field_Delete(pvsIndexName, pvsFieldName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

#End Region

#Region "IIndex"

    ''' <summary>
    ''' Fires when an IIndex and is appended to a new ITableDefs or ITableDef's IIndexes collection
    ''' </summary>
    ''' <param name="pvoIndex">The IIndex being appended</param>
    ''' <remarks></remarks>
    Friend Event Index_Append(ByVal pvoIndex As IDAO.IIndex) Implements IDAO.IIndexes.Index_Append
    Friend Event Index_Delete(ByVal pvsName As String) Implements IDAO.IIndexes.Index_Delete
    Friend Event Index_Rename(ByVal pvsOldIndexName As String, ByVal pvsNewIndexName As String) Implements IDAO.IIndexes.Index_Rename
    Private Sub ehIndexRename(ByVal pvsOldIndexName As String, ByVal pvsNewIndexName As String)
        Try
            If UCase(pvsOldIndexName) <> UCase(pvsNewIndexName) Then
                _Items.Add(_Items.Item(pvsOldIndexName), pvsNewIndexName, , pvsOldIndexName)
                _Items.Remove(pvsOldIndexName)
            End If
            RaiseEvent Index_Rename(pvsOldIndexName, pvsNewIndexName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    Friend Event Index_Field_Rename(ByVal pvsIndexName As String, ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String) Implements IDAO.IIndexes.Index_Field_Rename
    Private Sub ehIndexFieldRename(ByVal pvsIndexName As String, ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String)
        Try
            RaiseEvent Index_Field_Rename(pvsIndexName, pvsOldFieldName, pvsNewFieldName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Adds an index, relays its events, then raises Index_Append. The argument must be a NetIndex,
    ''' or the cast fails before anything is stored.
    ''' </summary>
    Public Sub Append(ByVal PvoIndex As dalnoNex.IDAO.IIndex) Implements IDAO.IIndexes.Append
        Try
            ' Handlers are attached only after storing. If a duplicate name makes the add fail,
            ' no handlers are attached and Index_Append is not raised.
            _Append(PvoIndex)
            With CType(PvoIndex, NetIndex)
                AddHandler .Index_Field_Append, AddressOf ehIndexFieldAppend
                AddHandler .Index_Field_Delete, AddressOf ehIndexFieldDelete
                AddHandler .Index_Rename, AddressOf ehIndexRename
                AddHandler .Index_Field_Rename, AddressOf ehIndexFieldRename
            End With
            RaiseEvent Index_Append(CType(PvoIndex, NetIndex))
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the appending of a new Index, prefixed with an undercore (_), to a collection of belleLia Software CNetIndexes
    ''' </summary>
    ''' <param name="PvoIndex">The belleLia Software IIndex to add to the collection of belleLia Software CNetIndexes</param>
    ''' <remarks></remarks>
    Friend Sub _Append(ByVal PvoIndex As dalnoNex.IDAO.IIndex)
        Try
            ' The key is the index name at this moment; ehIndexRename moves the index to its new
            ' name when it is renamed.
            _Items.Add(PvoIndex, PvoIndex.Name)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of elements in a collection of IIndexes
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer Implements IDAO.IIndexes.Count
        Get
            Try
                Return _Items.Count()
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Raise the Index_Delete event to remove an Index from a collection of belleLia Software CNetIndexes
    ''' </summary>
    ''' <param name="pvsName">The Name of the belleLia Software CNetIndex to remove.</param>
    ''' <remarks></remarks>
    ''' <exclude/>
    Public Sub Delete(ByVal pvsName As String) Implements IDAO.IIndexes.Delete
        Try
            ' Unhooking is best effort and all errors here are ignored. A missing name is still
            ' reported, because _Delete below fails on it and Index_Delete is then not raised.
            Try
                With CType(_Items.Item(pvsName), NetIndex)
                    RemoveHandler .Index_Field_Append, AddressOf ehIndexFieldAppend
                    RemoveHandler .Index_Field_Delete, AddressOf ehIndexFieldDelete
                    RemoveHandler .Index_Rename, AddressOf ehIndexRename
                    RemoveHandler .Index_Field_Rename, AddressOf ehIndexFieldRename
                End With
            Catch ex As Exception
            End Try
            ' Removal goes by key, so the name is matched without regard to case.
            _Delete(pvsName)
            RaiseEvent Index_Delete(pvsName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the deletion of a belleLia Software CNetIndex in a collection of belleLia Software CNetIndexes
    ''' </summary>
    ''' <param name="pvsName">The Name of the belleLia Software CNetIndex to delete</param>
    ''' <remarks></remarks>
    Friend Sub _Delete(ByVal pvsName As String)
        Try
            _Items.Remove(pvsName)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Determines whether a given IIndex exists within a collection of IIndexes.
    ''' </summary>
    ''' <param name="pvsIndexName">Name of the IIndex</param>
    ''' <returns>A boolean value: True if the item exists and False if it does not</returns>
    ''' <remarks></remarks>
    Public Function Exists(ByVal pvsIndexName As String) As Boolean Implements IDAO.IIndexes.Exists
        Dim l_sName As String
        Try
            ' Both sides are upper-cased so the match ignores case, as key lookup does. The scan
            ' reads each index's current Name rather than its key, taking one pass over all items.
            l_sName = UCase(pvsIndexName)
            ' Every stored item must be a NetIndex, or the loop's cast throws.
            For Each l_oIdx As NetIndex In _Items
                If UCase(l_oIdx.Name) = l_sName Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

    Public ReadOnly Property Item(ByVal pvoIndex As Object) As IDAO.IIndex Implements IDAO.IIndexes.Item
        Get
            Try
                ' A String is looked up as a key, and a missing key throws. A Short or Integer is
                ' a zero-based position. Any other type, Long included, returns Nothing.
                If TypeOf pvoIndex Is String Then
                    Return CType(_Items.Item(CType(pvoIndex, String)), dalnoNex.IDAO.IIndex)
                ElseIf TypeOf pvoIndex Is Short Or TypeOf pvoIndex Is Integer Then
                    ' Adds 1 for VBA.Collection's 1-based indexing. For example, Item(0) returns
                    ' the first index and Item(Count - 1) the last.
                    Return CType(_Items.Item(CType(pvoIndex, Integer) + 1), dalnoNex.IDAO.IIndex)
                End If
                Return Nothing
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Public Sub Refresh() Implements IDAO.IIndexes.Refresh

    End Sub

    ''' <summary>
    ''' The enumerator reads the live collection rather than a snapshot, so appending or deleting
    ''' during a For Each shifts the positions it visits.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IDAO.IIndexes.GetEnumerator, System.Collections.IEnumerable.GetEnumerator
        Try
            Return New NetIndexesEnumerator(_Items)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

End Class

''' <summary>
''' Iterator Class for belleLia Software CNetIndexes
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class NetIndexesEnumerator
    Implements System.Collections.IEnumerator, System.IDisposable
    ''' <summary>
    ''' -1 marks the position before the first item, so MoveNext must be called before Current.
    ''' </summary>
    Private _Position As Integer = -1
    Private _Items As VBA.Collection

    Public Sub New(ByVal poIndexesCollection As VBA.Collection)
        _Items = poIndexesCollection
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Finalize()
    End Sub

    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Try
                ' Turns the zero-based position into VBA.Collection's 1-based index, so position 0
                ' reads item 1.
                Return CType(_Items.Item(_Position + 1), dalnoNex.IDAO.IIndex)
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Try
            _Position += 1
            ' Count is read on every call, so items removed during enumeration end the loop early
            ' rather than overrunning.
            Return _Position < _Items.Count()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        Try
            _Position = -1
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
