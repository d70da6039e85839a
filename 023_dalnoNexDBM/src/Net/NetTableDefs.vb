' Keeps table definitions in a collection keyed by table name and passes each table's change
' events on to this collection's own subscribers. Append stores a table under its name, then
' subscribes this collection to the table's fourteen change events. Each private eh handler
' re-raises the matching event here and then calls Application.DoEvents. Delete unsubscribes those
' handlers and removes the key. A table rename moves the item to its new key so later name lookups
' and deletes still find it. Items are read back by name, by zero-based position, or by
' enumeration, and most members rewrap failures with the failing method's name.
Imports System.Runtime.InteropServices

Namespace Net

''' <summary>
''' AutoDual has COM generate a dual interface from this class's public members, so COM clients can
''' call them both early-bound and late-bound.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Friend Class NetTableDefs
    Implements dalnoNex.IDAO.ITabledefs

    Implements IEnumerable

    ''' <summary>
    ''' VBA.Collection compares string keys without regard to case and numbers positions from one;
    ''' ehTableRename, _Append and Item all rely on both behaviours.
    ''' </summary>
    Private _Items As VBA.Collection = New VBACollectionFactory.CollectionFactory().NewVBACollection()
    Friend Event Table_Append(ByVal TableDef As dalnoNex.IDAO.ITabledef) Implements dalnoNex.IDAO.ITabledefs.Table_Append
    Friend Event Table_Rename(ByVal pvsOldTableName As String, ByVal pvsNewTableName As String) Implements dalnoNex.IDAO.ITabledefs.Table_Rename
    ''' <summary>
    ''' Keeps the collection key in step with a table's name, so Item(name) and Delete(name) work
    ''' with the new name after a rename.
    ''' </summary>
    Private Sub ehTableRename(ByVal pvsOldTableName As String, ByVal pvsNewTableName As String)
        Try
            ' Keys compare without case, so a case-only rename such as "Orders" to "ORDERS" would
            ' collide with its own old key on Add; the move is skipped and the item stays under
            ' the old key, which still matches.
            If UCase(pvsOldTableName) <> UCase(pvsNewTableName) Then
                ' Adds the same object under the new key with the After argument set to the old
                ' key, then removes the old key. For example, renaming the second of three tables
                ' keeps it second when enumerated. If the new name is already a key, Add throws
                ' and Table_Rename is not raised.
                _Items.Add(_Items.Item(pvsOldTableName), pvsNewTableName, , pvsOldTableName)
                _Items.Remove(pvsOldTableName)
            End If
            ' Raised for case-only renames too, so subscribers hear about every rename even when
            ' the key did not move.
            RaiseEvent Table_Rename(pvsOldTableName, pvsNewTableName)
            Application.DoEvents()
        Catch ex As Exception
            ' Only the message text is carried over; the original exception is not attached as
            ' InnerException, unlike in Item.
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Field_Append(ByVal pvsTableName As String, ByVal pvoField As dalnoNex.IDAO.IField) Implements dalnoNex.IDAO.ITabledefs.Table_Field_Append
    ''' <summary>
    ''' Follows the same pattern as the other eh handlers: the table's event is passed on unchanged.
    ''' An exception thrown by a subscriber returns through RaiseEvent, is rewrapped here and
    ''' reaches the table code that raised the event.
    ''' </summary>
    Private Sub ehTableFieldAppend(ByVal pvsTableName As String, ByVal pvoField As dalnoNex.IDAO.IField)
        Try
            RaiseEvent Table_Field_Append(pvsTableName, pvoField)
            ' DoEvents processes pending window messages before control returns to the raising
            ' table, so other event-driven code may run at this point.
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Field_Delete(ByVal pvsTableName As String, ByVal pvsName As String) Implements dalnoNex.IDAO.ITabledefs.Table_Field_Delete
    Private Sub ehTableFieldDelete(ByVal pvsTableName As String, ByVal pvsName As String)
        Try
            RaiseEvent Table_Field_Delete(pvsTableName, pvsName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Field_Rename(ByVal pvsTableName As String, ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String) Implements dalnoNex.IDAO.ITabledefs.Table_Field_Rename
    ''' <summary>
    ''' Passes on the table name plus the old and new field names as received; this collection keeps
    ''' no field state of its own.
    ''' </summary>
    Private Sub ehTableFieldRename(ByVal pvsTableName As String, ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String)
        Try
            RaiseEvent Table_Field_Rename(pvsTableName, pvsOldFieldName, pvsNewFieldName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Field_Property_Append(ByVal pvsTableName As String, ByVal pvsFieldName As String, ByVal pvoProperty As dalnoNex.IDAO.IProperty) Implements dalnoNex.IDAO.ITabledefs.Table_Field_Property_Append
    ''' <summary>
    ''' The property object itself is handed to subscribers, so they see the same instance the table
    ''' appended.
    ''' </summary>
    Private Sub ehTableFieldPropertyAppend(ByVal pvsTableName As String, ByVal pvsFieldName As String, ByVal pvoProperty As dalnoNex.IDAO.IProperty)
        Try
            RaiseEvent Table_Field_Property_Append(pvsTableName, pvsFieldName, pvoProperty)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Field_Property_Delete(ByVal pvsTableName As String, ByVal pvsFieldName As String, ByVal pvsPropertyName As String) Implements dalnoNex.IDAO.ITabledefs.Table_Field_Property_Delete
    Private Sub ehTableFieldPropertyDelete(ByVal pvsTableName As String, ByVal pvsFieldName As String, ByVal pvsPropertyName As String)
        Try
            RaiseEvent Table_Field_Property_Delete(pvsTableName, pvsFieldName, pvsPropertyName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Append(ByVal pvsTableName As String, ByVal pvoIndex As dalnoNex.IDAO.IIndex) Implements dalnoNex.IDAO.ITabledefs.Table_Index_Append
    ''' <summary>
    ''' Passes on index appends; this collection and its subscribers are reached only for tables
    ''' added through Append, since _Append attaches no handlers.
    ''' </summary>
    Private Sub ehTableIndexAppend(ByVal pvsTableName As String, ByVal pvoIndex As dalnoNex.IDAO.IIndex)
        Try
            RaiseEvent Table_Index_Append(pvsTableName, pvoIndex)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Delete(ByVal pvsTableName As String, ByVal pvsName As String) Implements dalnoNex.IDAO.ITabledefs.Table_Index_Delete
    Private Sub ehTableIndexDelete(ByVal pvsTableName As String, ByVal pvsName As String)
        Try
            RaiseEvent Table_Index_Delete(pvsTableName, pvsName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Rename(ByVal pvsTableName As String, ByVal pvsOldIndexName As String, ByVal pvsNewIndexName As String) Implements dalnoNex.IDAO.ITabledefs.Table_Index_Rename
    ''' <summary>
    ''' Index renames do not touch _Items, because the collection is keyed only by table name.
    ''' </summary>
    Private Sub ehTableIndexRename(ByVal pvsTableName As String, ByVal pvsOldIndexName As String, ByVal pvsNewIndexName As String)
        Try
            RaiseEvent Table_Index_Rename(pvsTableName, pvsOldIndexName, pvsNewIndexName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Property_Append(ByVal pvsTableName As String, ByVal pvoProperty As dalnoNex.IDAO.IProperty) Implements dalnoNex.IDAO.ITabledefs.Table_Property_Append
    Private Sub ehTablePropertyAppend(ByVal pvsTableName As String, ByVal pvoProperty As dalnoNex.IDAO.IProperty)
        Try
            RaiseEvent Table_Property_Append(pvsTableName, pvoProperty)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Property_Delete(ByVal pvsTableName As String, ByVal pvsPropertyName As String) Implements dalnoNex.IDAO.ITabledefs.Table_Property_Delete
    Private Sub ehTablePropertyDelete(ByVal pvsTableName As String, ByVal pvsPropertyName As String)
        Try
            RaiseEvent Table_Property_Delete(pvsTableName, pvsPropertyName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Field_Append(ByVal pvsTableName As String, ByVal pvsIndexName As String, ByVal pvoField As dalnoNex.IDAO.IField) Implements dalnoNex.IDAO.ITabledefs.Table_Index_Field_Append
    ''' <summary>
    ''' The field passed here is the one appended to the named index, not to the table's own field
    ''' list.
    ''' </summary>
    Private Sub ehTableIndexFieldAppend(ByVal pvsTableName As String, ByVal pvsIndexName As String, ByVal pvoField As dalnoNex.IDAO.IField)
        Try
            RaiseEvent Table_Index_Field_Append(pvsTableName, pvsIndexName, pvoField)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Field_Delete(ByVal pvsTableName As String, ByVal pvsIndexName As String, ByVal pvsFieldName As String) Implements dalnoNex.IDAO.ITabledefs.Table_Index_Field_Delete
    Private Sub ehTableIndexFieldDelete(ByVal pvsTableName As String, ByVal pvsIndexName As String, ByVal pvsFieldName As String)
        Try
            RaiseEvent Table_Index_Field_Delete(pvsTableName, pvsIndexName, pvsFieldName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Table_Index_Field_Rename(ByVal pvsTableName As String, ByVal pvsIndexName As String, ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String) Implements dalnoNex.IDAO.ITabledefs.Table_Index_Field_Rename
    ''' <summary>
    ''' Carries four names so subscribers can find the index field without querying the table.
    ''' </summary>
    Private Sub ehTableIndexFieldRename(ByVal pvsTableName As String, ByVal pvsIndexName As String, ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String)
        Try
            RaiseEvent Table_Index_Field_Rename(pvsTableName, pvsIndexName, pvsOldFieldName, pvsNewFieldName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Public entry point: stores the table, wires all fourteen relays, then announces the
    ''' addition.
    ''' </summary>
    Public Sub Append(ByVal proTableDef As dalnoNex.IDAO.ITabledef) Implements dalnoNex.IDAO.ITabledefs.Append
        'Add additional events.
        Try
            ' Handlers are attached only after the item is added. If _Append throws, for example on
            ' a duplicate name, no handlers are attached to the table.
            _Append(proTableDef)
            ' The cast only works for NetTableDef instances; _Append has already made the same
            ' cast, so any other ITabledef fails there before anything is stored.
            AddHandler CType(proTableDef, NetTableDef).Table_Field_Append, AddressOf ehTableFieldAppend
            AddHandler CType(proTableDef, NetTableDef).Table_Field_Delete, AddressOf ehTableFieldDelete
            AddHandler CType(proTableDef, NetTableDef).Table_Field_Rename, AddressOf ehTableFieldRename
            AddHandler CType(proTableDef, NetTableDef).Table_Field_Property_Append, AddressOf ehTableFieldPropertyAppend
            AddHandler CType(proTableDef, NetTableDef).Table_Field_Property_Delete, AddressOf ehTableFieldPropertyDelete
            AddHandler CType(proTableDef, NetTableDef).Table_Index_Append, AddressOf ehTableIndexAppend
            AddHandler CType(proTableDef, NetTableDef).Table_Index_Delete, AddressOf ehTableIndexDelete
            AddHandler CType(proTableDef, NetTableDef).Table_Index_Rename, AddressOf ehTableIndexRename
            AddHandler CType(proTableDef, NetTableDef).Table_Property_Append, AddressOf ehTablePropertyAppend
            AddHandler CType(proTableDef, NetTableDef).Table_Property_Delete, AddressOf ehTablePropertyDelete
            AddHandler CType(proTableDef, NetTableDef).Table_Index_Field_Append, AddressOf ehTableIndexFieldAppend
            AddHandler CType(proTableDef, NetTableDef).Table_Index_Field_Delete, AddressOf ehTableIndexFieldDelete
            AddHandler CType(proTableDef, NetTableDef).Table_Index_Field_Rename, AddressOf ehTableIndexFieldRename
            AddHandler CType(proTableDef, NetTableDef).Table_Rename, AddressOf ehTableRename
            ' Table_Append is raised last, so a subscriber that reads this collection during the
            ' event already finds the new table in it.
            RaiseEvent Table_Append(CType(proTableDef, NetTableDef))
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the table without attaching handlers and without raising Table_Append. Tables added
    ''' this way are listed and countable, but their change events do not reach this collection.
    ''' </summary>
    Friend Sub _Append(ByVal proTableDef As dalnoNex.IDAO.ITabledef)
        Try
            ' The key is the table's Name at the time of adding. A second table whose name differs
            ' only in case, such as "Orders" then "ORDERS", makes Add throw.
            _Items.Add(CType(proTableDef, NetTableDef), proTableDef.Name)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Public ReadOnly Property Count As Integer Implements dalnoNex.IDAO.ITabledefs.Count
        Get
            ' Counts stored tables, whichever of Append or _Append added them.
            Return _Items.Count()
        End Get
    End Property
    Friend Event Table_Delete(ByVal pvsName As String) Implements dalnoNex.IDAO.ITabledefs.Table_Delete
    ''' <summary>
    ''' Deleting by name. The collection key decides which item is removed, and that key is the
    ''' table's current name, moved by ehTableRename when the table is renamed.
    ''' </summary>
    Public Sub Delete(ByVal pvsName As String) Implements dalnoNex.IDAO.ITabledefs.Delete
        Try
            Dim lNetTableDef As NetTableDef
            ' A failed lookup or unsubscribe is ignored here. RemoveHandler for a handler that was
            ' never attached, as with tables added through _Append, does nothing.
            Try
                lNetTableDef = _Items.Item(pvsName)
                RemoveHandler lNetTableDef.Table_Field_Append, AddressOf ehTableFieldAppend
                RemoveHandler lNetTableDef.Table_Field_Delete, AddressOf ehTableFieldDelete
                RemoveHandler lNetTableDef.Table_Field_Rename, AddressOf ehTableFieldRename
                RemoveHandler lNetTableDef.Table_Field_Property_Append, AddressOf ehTableFieldPropertyAppend
                RemoveHandler lNetTableDef.Table_Field_Property_Delete, AddressOf ehTableFieldPropertyDelete
                RemoveHandler lNetTableDef.Table_Index_Append, AddressOf ehTableIndexAppend
                RemoveHandler lNetTableDef.Table_Index_Delete, AddressOf ehTableIndexDelete
                RemoveHandler lNetTableDef.Table_Index_Rename, AddressOf ehTableIndexRename
                RemoveHandler lNetTableDef.Table_Property_Append, AddressOf ehTablePropertyAppend
                RemoveHandler lNetTableDef.Table_Property_Delete, AddressOf ehTablePropertyDelete
                RemoveHandler lNetTableDef.Table_Index_Field_Append, AddressOf ehTableIndexFieldAppend
                RemoveHandler lNetTableDef.Table_Index_Field_Delete, AddressOf ehTableIndexFieldDelete
                RemoveHandler lNetTableDef.Table_Index_Field_Rename, AddressOf ehTableIndexFieldRename
                RemoveHandler lNetTableDef.Table_Rename, AddressOf ehTableRename
            Catch ex1 As Exception
            End Try
            ' Remove throws for a name that is not a key, so a missing table ends in the wrapped
            ' exception and Table_Delete is not raised.
            _Items.Remove(pvsName)
            ' Subscribers receive the name as the caller passed it, which may differ in case from
            ' the stored name.
            RaiseEvent Table_Delete(pvsName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Scans every table and compares each one's current Name property in upper case instead of
    ''' using a key lookup. For example, Exists("orders") is True for a table named "Orders". An
    ''' empty collection returns False.
    ''' </summary>
    Public Function Exists(ByVal pvsName As String) As Boolean Implements dalnoNex.IDAO.ITabledefs.Exists
        Try
            Dim lsName As String = UCase(pvsName)
            Dim lNetTableDef As NetTableDef
            ' For Each over the VBA.Collection yields the stored NetTableDef objects in their
            ' collection order.
            For Each lNetTableDef In _Items
                If UCase(lNetTableDef.Name) = lsName Then
                    Return True
                End If
            Next lNetTableDef
            Return False
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function
    Public Function GetEnumerator() As IEnumerator Implements dalnoNex.IDAO.ITabledefs.GetEnumerator
        Try
            ' Each call builds a new enumerator over the same _Items, so separate loops do not
            ' share a position.
            Return New NetTabledefEnumerator(_Items)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function
    Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        ' Lets .NET For Each and other IEnumerable users go through the same enumerator as
        ' ITabledefs callers.
        Return GetEnumerator()
    End Function
    ''' <summary>
    ''' Default indexer: a string selects by key, and an Int16 or Integer selects by zero-based
    ''' position.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal pvoIndex As Object) As dalnoNex.IDAO.ITabledef
        Get
            Try
                If TypeOf pvoIndex Is String Then
                    ' Key lookup without regard to case; an unknown name makes the collection
                    ' throw, and that error is rewrapped below.
                    Item = _Items.Item(CStr(pvoIndex))
                ElseIf TypeOf pvoIndex Is Int16 Or TypeOf pvoIndex Is Integer Then
                    ' Converts the zero-based index to the collection's one-based position:
                    ' Item(0) returns _Items.Item(1), the first table, and Item(Count) is out of
                    ' range and throws.
                    Item = _Items.Item(CInt(pvoIndex) + 1)
                Else
                    ' Any other index type, including Long, Byte or Double, returns Nothing rather
                    ' than raising an error.
                    Item = Nothing
                End If
            Catch ex As Exception
                ' Unlike the other members, this wrapper keeps the original exception as
                ' InnerException.
                Throw New ApplicationException("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message, ex)
            End Try
        End Get
    End Property
    Public Sub Refresh() Implements dalnoNex.IDAO.ITabledefs.Refresh
        Throw New NotImplementedException("CNetTableDefs.Refresh")
    End Sub
End Class
End Namespace
