' Keeps a database's table definitions in a VBA Collection keyed by table name and exposes them
' through the ITabledefs interface, with lookup by name or zero-based position. Append, Delete,
' Item and Exists all work on the single collection that the constructor creates. GetEnumerator
' hands that same collection to OleTabledefEnumerator, which walks it by position. Every member
' catches failures and rethrows them as a plain Exception whose message starts with the member's
' name.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports dalnoNex.IDAO
Imports VBA

Namespace Ole
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class OleTableDefs
        Implements ITabledefs
        Implements System.Collections.IEnumerable

        ''' <summary>
        ''' Created in the constructor, so every member can assume it is set. It is passed by
        ''' reference to each enumerator, so an enumerator sees adds and deletes made while it is in
        ''' use.
        ''' </summary>
        Private _Items As VBA.Collection
        Friend Event Table_Append(ByVal pvoTableDef As ITabledef) Implements ITabledefs.Table_Append
        Friend Event Table_Delete(ByVal pvsName As String) Implements ITabledefs.Table_Delete
        Friend Event Table_Rename(ByVal pvoTableDef As ITabledef, ByVal pvsOldName As String) Implements ITabledefs.Table_Rename
        Friend Event Table_Field_Append(ByVal pvoTableDef As ITabledef, ByVal pvoFieldDef As dalnoNex.IDAO.ITable_Field) Implements ITabledefs.Table_Field_Append
        Friend Event Table_Field_Delete(ByVal pvoTableDef As ITabledef, ByVal pvsName As String) Implements ITabledefs.Table_Field_Delete
        Friend Event Table_Field_Rename(ByVal pvoTableDef As ITabledef, ByVal pvoFieldDef As dalnoNex.IDAO.ITable_Field, ByVal pvsOldName As String) Implements ITabledefs.Table_Field_Rename
        Friend Event Table_Field_Property_Append(ByVal pvoTableDef As ITabledef, ByVal pvoFieldDef As dalnoNex.IDAO.ITable_Field, ByVal pvoPropertyDef As dalnoNex.IDAO.IProperty) Implements ITabledefs.Table_Field_Property_Append
        Friend Event Table_Field_Property_Delete(ByVal pvoTableDef As ITabledef, ByVal pvoFieldDef As dalnoNex.IDAO.ITable_Field, ByVal pvsName As String) Implements ITabledefs.Table_Field_Property_Delete
        Friend Event Table_Index_Append(ByVal pvoTableDef As ITabledef, ByVal pvoIndexDef As dalnoNex.IDAO.ITable_Index) Implements ITabledefs.Table_Index_Append
        Friend Event Table_Index_Delete(ByVal pvoTableDef As ITabledef, ByVal pvsName As String) Implements ITabledefs.Table_Index_Delete
        Friend Event Table_Index_Rename(ByVal pvoTableDef As ITabledef, ByVal pvoIndexDef As dalnoNex.IDAO.ITable_Index, ByVal pvsOldName As String) Implements ITabledefs.Table_Index_Rename
        Friend Event Table_Index_Field_Append(ByVal pvoTableDef As ITabledef, ByVal pvoIndexDef As dalnoNex.IDAO.ITable_Index, ByVal pvoField As dalnoNex.IDAO.ITable_Index_Field) Implements ITabledefs.Table_Index_Field_Append
        Friend Event Table_Index_Field_Delete(ByVal pvoTableDef As ITabledef, ByVal pvoIndexDef As dalnoNex.IDAO.ITable_Index, ByVal pvsName As String) Implements ITabledefs.Table_Index_Field_Delete
        Friend Event Table_Index_Field_Rename(ByVal pvoTableDef As ITabledef, ByVal pvoIndexDef As dalnoNex.IDAO.ITable_Index, ByVal pvoFieldDef As ITable_Index_Field, ByVal pvsOldName As String) Implements ITabledefs.Table_Index_Field_Rename
        Friend Event Table_Property_Append(ByVal pvoTableDef As ITabledef, ByVal pvoProperty As dalnoNex.IDAO.IProperty) Implements ITabledefs.Table_Property_Append
        Friend Event Table_Property_Delete(ByVal pvoTableDef As ITabledef, ByVal pvsName As String) Implements ITabledefs.Table_Property_Delete

        ''' <summary>
        ''' The CType cast means only OleTableDef objects can be stored; any other ITabledef throws
        ''' InvalidCastException. The name becomes the collection key, and VBA Collection keys are
        ''' case-insensitive, so a second table whose name differs only in case raises a
        ''' duplicate-key error.
        ''' </summary>
        Public Sub Append(ByVal proTableDef As dalnoNex.IDAO.ITabledef) Implements dalnoNex.IDAO.ITabledefs.Append
            Try

                _Items.Add(CType(proTableDef, OleTableDef), proTableDef.Name)

            Catch ex As Exception

                ' Only the original message is carried over; the caught exception is not attached
                ' as InnerException, so its type and stack trace are lost to callers.
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name + " : " & ex.Message)

            End Try

        End Sub

        ''' <summary>
        ''' VBA's Collection.Count is already an integer; CInt only states the interface's return
        ''' type.
        ''' </summary>
        Public ReadOnly Property Count() As Integer Implements dalnoNex.IDAO.ITabledefs.Count
            Get
                Return CInt(_Items.Count)
            End Get
        End Property

        ''' <summary>
        ''' Removes by key, ignoring case. An unknown name raises a collection error, which reaches
        ''' the caller as "Error in Delete : ...".
        ''' </summary>
        Public Sub Delete(ByVal pvsName As String) Implements dalnoNex.IDAO.ITabledefs.Delete
            Try

                _Items.Remove(pvsName)

            Catch ex As Exception

                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name + " : " & ex.Message)

            End Try
        End Sub

        ''' <summary>
        ''' Scans every entry instead of probing the key, so a missing name returns False rather
        ''' than raising. The UCase comparison makes "Orders" match "ORDERS". An empty collection
        ''' returns False straight away.
        ''' </summary>
        Public Function Exists(ByVal pvsName As String) As Boolean Implements dalnoNex.IDAO.ITabledefs.Exists
            Dim loTabledef As OleTableDef


            Try

                For Each loTabledef In _Items
                    If UCase(loTabledef.Name) = UCase(pvsName) Then
                        Return True
                    End If
                Next
                Return False

            Catch ex As Exception

                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name + " : " & ex.Message)

            End Try

        End Function

        ''' <summary>
        ''' Each call returns a fresh enumerator positioned before the first item. It shares the
        ''' live collection rather than a snapshot.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements dalnoNex.IDAO.ITabledefs.GetEnumerator, System.Collections.IEnumerable.GetEnumerator
            Try
                Return New OleTabledefEnumerator(_Items)

            Catch ex As Exception

                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name + " : " & ex.Message)

            End Try
        End Function

        Public ReadOnly Property Item(ByVal pvoIndex As Object) As dalnoNex.IDAO.ITabledef Implements dalnoNex.IDAO.ITabledefs.Item
            Get
                Try
                    ' Select Case True runs the first Case whose TypeOf test holds, which picks
                    ' lookup by key or by position.
                    Select Case True
                        Case TypeOf pvoIndex Is String
                            Return CType(_Items.Item(CStr(pvoIndex)), dalnoNex.IDAO.ITabledef)
                        Case TypeOf pvoIndex Is Short, TypeOf pvoIndex Is Integer
                            ' Positions are zero-based for callers, but VBA Collection indexes
                            ' start at 1. Index 0 therefore reads item 1, and index Count-1 reads
                            ' the last item.
                            Return CType(_Items.Item(CInt(pvoIndex) + 1), dalnoNex.IDAO.ITabledef)
                        ' Long, Byte, Double and other argument types return Nothing instead of
                        ' throwing, even when the value is a valid position.
                        Case Else
                            Return Nothing
                    End Select
                Catch ex As Exception

                    ' The reported name is the getter's method name, get_Item.
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name + " : " & ex.Message)

                End Try
            End Get
        End Property

        Public Sub Refresh() Implements dalnoNex.IDAO.ITabledefs.Refresh
            Throw New System.NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Sub

        Public Sub New()
            ' All other members rely on _Items existing, so it is built here through the factory
            ' instead of on first use.
            Dim loFactory As New VBACollectionFactory.CollectionFactoryClass
            _Items = loFactory.NewVBACollection()

        End Sub
    End Class

    ''' <summary>
    ''' Forward-only enumerator over a VBA Collection. It keeps a zero-based cursor and converts it
    ''' to VBA's 1-based index when reading.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class OleTabledefEnumerator
        Implements System.Collections.IEnumerator
        Implements System.IDisposable

        ''' <summary>
        ''' A value of -1 means the cursor sits before the first item, so Current is only meaningful
        ''' after MoveNext has returned True.
        ''' </summary>
        Private _Position As Integer = -1

        Private _Items As VBA.Collection


        ''' <summary>
        ''' Gives the enumerator its own empty collection, so the first MoveNext returns False.
        ''' </summary>
        Public Sub New()
            Dim loFactory As New VBACollectionFactory.CollectionFactoryClass
            _Items = loFactory.NewVBACollection
        End Sub
        Public Sub New(ByVal pvoVBACollection As VBA.Collection)
            ' Stores the caller's collection reference; no copy is made.
            _Items = pvoVBACollection
        End Sub

        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' After Dispose, MoveNext and Current fail on the cleared reference and throw the
            ' wrapped exception.
            _Items = Nothing
            System.GC.Collect()
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Try
                    ' With _Position 0 this reads item 1. Calling Current before MoveNext reads
                    ' index 0, which the collection rejects, and the error is rethrown.
                    Return CType(_Items.Item(_Position + 1), OleTableDef)
                Catch ex As Exception

                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name + " : " & ex.Message)

                End Try
            End Get
        End Property

        ''' <summary>
        ''' Advances first and then tests. With two items, the calls yield True (position 0), True
        ''' (position 1), then False (position 2).
        ''' </summary>
        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            Try
                _Position = _Position + 1
                Return (_Position < _Items.Count)
            Catch ex As Exception

                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name + " : " & ex.Message)

            End Try
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            Try

                ' Returns the cursor to its starting state, so enumeration can begin again from
                ' item 1.
                _Position = -1

            Catch ex As Exception

                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name + " : " & ex.Message)

            End Try
        End Sub


    End Class
End Namespace
