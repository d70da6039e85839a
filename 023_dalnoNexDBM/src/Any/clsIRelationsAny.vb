' Keeps IRelation objects, each cast to Relation, in a VBA.Collection behind IRelations. It raises
' Relation_Append after an addition and Relation_Delete after a removal, and each event is
' followed by Application.DoEvents. Lookups by name scan the entries, since none are stored under
' a key. Numeric lookups are zero-based over the collection's one-based positions.
' AnyRelationsEnumerator reads the same collection this object holds, so adding or removing
' relations during enumeration shifts what it returns. Errors are rethrown as a plain Exception
' prefixed with the method name.
Imports System.Collections.ObjectModel
Imports dalnoNex.IDAO
Imports System.Collections

Namespace Any
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class Relations
        Implements dalnoNex.IDAO.IRelations

#Region "Events"
        Friend Event Relation_Rename(ByVal Relation As dalnoNex.IDAO.IRelation, ByVal OldName As String, ByVal NewName As String) Implements dalnoNex.IDAO.IRelations.Relation_Rename
        Friend Event Relation_Field_Append(ByVal Relation As dalnoNex.IDAO.IRelation, ByVal Field As dalnoNex.IDAO.IField) Implements dalnoNex.IDAO.IRelations.Relation_Field_Append
        Friend Event Relation_Field_Delete(ByVal Relation As dalnoNex.IDAO.IRelation, ByVal Name As String) Implements dalnoNex.IDAO.IRelations.Relation_Field_Delete
        Friend Event Relation_Field_Rename(ByVal Relation As dalnoNex.IDAO.IRelation, ByVal OldName As String, ByVal NewName As String) Implements dalnoNex.IDAO.IRelations.Relation_Field_Rename
#End Region

#Region "Private Members"

        ''' <summary>
        ''' Only Append and Delete change this collection, since this class has no setter for it,
        ''' and entries never carry keys.
        ''' </summary>
        Private _Items As VBA.Collection

#End Region

#Region "Friend Methods"
        ''' <summary>
        ''' Of the events declared here, only these two are raised: Relation_Append after a relation
        ''' is added and Relation_Delete after one is removed.
        ''' </summary>
        Friend Event Relation_Append(ByVal Relation As dalnoNex.IDAO.IRelation) Implements dalnoNex.IDAO.IRelations.Relation_Append
        Friend Event Relation_Delete(ByVal TableName As String, ByVal Name As String) Implements dalnoNex.IDAO.IRelations.Relation_Delete

#End Region

        Public Sub Append(ByVal pvoRelation As dalnoNex.IDAO.IRelation) Implements dalnoNex.IDAO.IRelations.Append
            Try
                ' If the argument is not a Relation, the cast fails before anything is added, so
                ' no event fires.
                _Items.Add(CType(pvoRelation, Relation))
                ' The event fires after the add, so handlers already see the new relation through
                ' Count and Item. If a handler throws, the error is rethrown but the relation
                ' stays added.
                RaiseEvent Relation_Append(pvoRelation)
                ' Processes pending window messages before returning, so UI work queued by the
                ' handlers runs before the caller continues.
                System.Windows.Forms.Application.DoEvents()

            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub

        Public ReadOnly Property Count() As Integer Implements dalnoNex.IDAO.IRelations.Count
            Get
                Return _Items.Count()
            End Get
        End Property

        Public Sub Delete(ByVal pvsRelationName As String) Implements dalnoNex.IDAO.IRelations.Delete
            ' An unknown name fails and leaves the collection unchanged. Every error, a handler's
            ' after removal too, is rethrown as in Append.
            Try
                ' Entries have no keys, so the relation is found by its Name and removed by its
                ' position. The table name is read before removal because the entry is gone
                ' afterwards and the event needs it.
                Dim loPosition As Object = pvsRelationName
                For I As Integer = 1 To _Items.Count
                    If CType(_Items.Item(I), Relation).Name = pvsRelationName Then loPosition = I : Exit For
                Next
                ' With no name match, loPosition still holds the name, and this keyed lookup
                ' raises before Remove runs. That is how an unknown name changes nothing.
                Dim voIRelation As dalnoNex.IDAO.IRelation = _Items.Item(loPosition)
                Dim vsTable As String = voIRelation.Table
                _Items.Remove(loPosition)
                ' Handlers receive the removed relation's table and name, and by then Exists and
                ' Item no longer find it.
                RaiseEvent Relation_Delete(vsTable, pvsRelationName)
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub

        Public Function Exists(ByVal pvsRelationName As String) As Boolean Implements dalnoNex.IDAO.IRelations.Exists
            Try
                ' Each entry is read as Relation, and an empty collection returns False.
                For Each oRelation As Relation In _Items
                    If oRelation.Name = pvsRelationName Then Return True
                Next
                Return False
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Function

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements dalnoNex.IDAO.IRelations.GetEnumerator
            Try
                ' The enumerator keeps a reference to this same collection, so an Append or Delete
                ' during a For Each changes what later MoveNext and Current calls return.
                Return New AnyRelationsEnumerator(_Items)
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try

        End Function

        Default Public ReadOnly Property Item(ByVal pvoIndex As Object) As dalnoNex.IDAO.IRelation Implements dalnoNex.IDAO.IRelations.Item
            Get
                Try
                    ' A String is matched against each relation's Name and an Int16 or Integer is
                    ' a zero-based position. Any other type, Long included, returns Nothing.
                    If TypeOf pvoIndex Is String Then
                        For Each oRelation As Relation In _Items
                            If oRelation.Name = CStr(pvoIndex) Then Return oRelation
                        Next
                        ' This is reached only when no Name matched. Append stores no keys, so
                        ' this lookup raises and the error is rethrown.
                        Return CType(_Items.Item(CStr(pvoIndex)), Relation)
                    ElseIf TypeOf pvoIndex Is Int16 Or TypeOf pvoIndex Is Integer Then
                        ' Example: with four relations, Item(0) returns entry 1 and Item(3)
                        ' returns entry 4, while Item(4) raises.
                        Return CType(_Items.Item(CInt(pvoIndex) + 1), Relation)
                    Else
                        Return Nothing
                    End If

                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
                End Try

            End Get
        End Property

        Public Sub Refresh() Implements dalnoNex.IDAO.IRelations.Refresh
            ' Every call throws a NotImplementedException carrying the method name.
            Throw New NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Sub

        Public Sub New()
            Dim voCF As New VBACollectionFactory.CollectionFactory
            ' Every other member relies on this collection having been created.
            _Items = voCF.NewVBACollection
        End Sub

    End Class

    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class AnyRelationsEnumerator
        Implements IEnumerator, IDisposable

        ''' <summary>
        ''' A value of -1 means before the first relation, and Reset returns here.
        ''' </summary>
        Private _Position As Integer = -1
        Private _Items As VBA.Collection

        Sub New(ByVal pvoRelationsCollection As VBA.Collection)
            _Items = pvoRelationsCollection
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Drops the collection reference and forces a garbage collection, so later MoveNext or
            ' Current calls fail.
            _Items = Nothing
            GC.Collect()
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Try
                    ' Adds one to the zero-based position because VBA.Collection entries start at
                    ' 1.
                    Return CType(_Items.Item(_Position + 1), Relation)
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Try
                _Position += 1
                ' Increments and then compares: with two relations, the calls return True, True
                ' and then False at position 2. Reading Current after a False result raises.
                Return _Position < _Items.Count
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            Try
                _Position = -1
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub
    End Class
End Namespace
