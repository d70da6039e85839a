' Keeps a name-keyed collection of NetRelation objects behind the IDAO.IRelations interface and
' relays their change notifications to whoever listens on the collection. Append stores a
' relation, hooks its rename and field events to private handlers that re-raise them, and raises
' Relation_Append. Delete unhooks those same handlers before removal and then raises
' Relation_Delete. The underscored _Append and _Delete only change storage, with no hooks or
' events. Each raise is followed by Application.DoEvents, and failures are rethrown as a plain
' Exception whose message begins with the method name.
Imports dalnoNex.DBM.belleLiaShared
Imports dalnoNex.IDAO
Imports VBACollectionFactory
Namespace Net

    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
    Friend Class NetRelations
        Implements IDAO.IRelations
        Implements System.Collections.IEnumerable

        ''' <summary>
        ''' VBA collection keyed by relation name. Its indexes run from 1 and its key lookups ignore
        ''' case, which Item and the enumerator both account for.
        ''' </summary>
        Dim _Items As VBA.Collection

#Region " Events "
        Friend Event Relation_Append(ByVal pvoRelation As IDAO.IRelation) Implements IRelations.Relation_Append
        Friend Event Relation_Delete(ByVal pvsOldRelationName As String, ByVal pvsNewRelationName As String) Implements IRelations.Relation_Delete
        Friend Event Relation_Rename(pvsOldRelationName As String, pvsNewRelationName As String) Implements IRelations.Relation_Rename
        ''' <summary>
        ''' Forwards a rename raised by a child NetRelation to this collection's listeners, then
        ''' lets the message loop run so UI handlers can update. Append attaches this handler and
        ''' Delete detaches it.
        ''' </summary>
        Private Sub ehRelationRename(ByVal pvsOldRelationName As String, ByVal pvsNewRelationName As String)
            Try
                RaiseEvent Relation_Rename(pvsOldRelationName, pvsNewRelationName)
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                ' Wraps any failure, including one thrown by a listener, in a plain Exception
                ' whose message names this method and carries the original text.
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub
        Friend Event Relation_Field_Append(pvsRelationName As String, pvoField As IDAO.IField) Implements IRelations.Relation_Field_Append
        ''' <summary>
        ''' Same relay pattern as the rename handler, for fields added to a child relation.
        ''' </summary>
        Private Sub ehRelationFieldAppend(pvsRelationName As String, pvoField As IDAO.IField)
            Try
                RaiseEvent Relation_Field_Append(pvsRelationName, pvoField)
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub
        Friend Event Relation_Field_Delete(pvsRelationName As String, pvsFieldName As String) Implements IRelations.Relation_Field_Delete
        Private Sub ehRelationFieldDelete(pvsRelationName As String, pvsFieldName As String)
            Try
                RaiseEvent Relation_Field_Delete(pvsRelationName, pvsFieldName)
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub
        Friend Event Relation_Field_Rename(pvsRelationName As String, pvsOldName As String, pvsNewName As String) Implements IRelations.Relation_Field_Rename
        Private Sub ehRelationFieldRename(pvsRelationName As String, pvsOldName As String, pvsNewName As String)
            Try
                RaiseEvent Relation_Field_Rename(pvsRelationName, pvsOldName, pvsNewName)
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub
#End Region

#Region " Methods "

#Region "IRelations Methods "
        Public Sub Append(pvoRelation As IDAO.IRelation) Implements IDAO.IRelations.Append

            Try
                ' Only NetRelation instances are accepted; any other IRelation fails the cast in
                ' _Append before anything is stored. Rename and field events are hooked only after
                ' storing, so a relation that is rejected as a duplicate keeps no handlers.
                _Append(pvoRelation)

                ' These handlers are instance methods of this collection, so each stored relation
                ' keeps a reference back to it until Delete removes them.
                AddHandler CType(pvoRelation, NetRelation).Relation_Rename, AddressOf ehRelationRename
                AddHandler CType(pvoRelation, NetRelation).Relation_Field_Append, AddressOf ehRelationFieldAppend
                AddHandler CType(pvoRelation, NetRelation).Relation_Field_Delete, AddressOf ehRelationFieldDelete
                AddHandler CType(pvoRelation, NetRelation).Relation_Field_Rename, AddressOf ehRelationFieldRename

                RaiseEvent Relation_Append(pvoRelation)
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Stores without hooking events or raising Relation_Append. The key is the relation's Name
        ''' at the time of adding. A second relation whose name matches an existing key, ignoring
        ''' case, makes the collection raise an error, which surfaces as this method's wrapped
        ''' Exception.
        ''' </summary>
        Friend Sub _Append(pvoRelation As IRelation)
            Try
                _Items.Add(CType(pvoRelation, NetRelation), pvoRelation.Name)
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub

        Public ReadOnly Property Count As Integer Implements IDAO.IRelations.Count
            Get
                Return _Items.Count
            End Get
        End Property

        Public Sub Delete(pvsRelationName As String) Implements IDAO.IRelations.Delete
            Try
                Dim loNetRelation As NetRelation
                Dim lsTableName As String

                ' Looking up first means an unknown name fails here, before any handler is removed
                ' or any event is raised. The table name is read now because the relation can no
                ' longer be reached through this collection after _Delete.
                loNetRelation = _Items(pvsRelationName.ToString)
                lsTableName = loNetRelation.Table

                RemoveHandler loNetRelation.Relation_Rename, AddressOf ehRelationRename
                RemoveHandler loNetRelation.Relation_Field_Append, AddressOf ehRelationFieldAppend
                RemoveHandler loNetRelation.Relation_Field_Delete, AddressOf ehRelationFieldDelete
                RemoveHandler loNetRelation.Relation_Field_Rename, AddressOf ehRelationFieldRename

                _Delete(pvsRelationName)

                ' Listeners receive the relation's Table value as the first argument and the
                ' deleted relation's name as the second.
                RaiseEvent Relation_Delete(lsTableName, pvsRelationName)
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Removes by key only. No handlers are detached and no event is raised, so a relation
        ''' added through Append and removed here stays hooked to this collection.
        ''' </summary>
        Friend Sub _Delete(pvsRelationName As String)
            Try
                _Items.Remove(pvsRelationName)
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Linear scan comparing upper-cased names, so "Orders" and "ORDERS" match. An empty
        ''' collection returns False.
        ''' </summary>
        Public Function Exists(pvsName As String) As Boolean Implements IDAO.IRelations.Exists
            Try
                For Each loItem As NetRelation In _Items
                    If UCase(loItem.Name) = UCase(pvsName) Then Return True
                Next
                Return False
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Function

        Default Public ReadOnly Property Item(pvoIndex As Object) As IRelation Implements IRelations.Item
            Get
                Try
                    ' A String is used as the collection key. Int16 or Int32 is taken as a
                    ' zero-based position and shifted by one, so Item(0) returns the first stored
                    ' relation and Item(Count - 1) the last. Any other index type, such as Long,
                    ' returns Nothing instead of failing.
                    If TypeOf pvoIndex Is String Then
                        Return _Items(CStr(pvoIndex))
                    ElseIf TypeOf pvoIndex Is Int16 Or TypeOf pvoIndex Is Int32 Then
                        Return _Items(CInt(pvoIndex) + 1)
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        Public Sub Refresh() Implements IRelations.Refresh
            Throw New NotImplementedException(Reflection.MethodBase.GetCurrentMethod.Name)
        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator, IRelations.GetEnumerator
            Try
                ' The enumerator gets this collection object itself, not a copy, so relations
                ' added or removed during a For Each change what it sees.
                Return New NetRelationsEnumerator(_Items)
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Function

#End Region

#End Region

#Region " Constructors "
        ''' <summary>
        ''' The backing collection is created through the factory, so the class never builds a
        ''' VBA.Collection directly.
        ''' </summary>
        Public Sub New()
            Dim loCollectionFactory As New VBACollectionFactory.CollectionFactory
            _Items = loCollectionFactory.NewVBACollection
        End Sub

#End Region
    End Class
End Namespace
