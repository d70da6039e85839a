' Keeps an ordered list of field objects in a 1-based VBA-style collection, while callers use
' 0-based integer positions; Item and the copy constructor shift positions to match. Text lookups
' first scan each field's Name and only then try the collection's own key lookup. FieldsEnumerator
' walks the same collection object the class holds, so appends and deletes made during a loop show
' up in its Count check. Failures inside the Try blocks are rethrown as plain Exceptions whose
' message starts with the failing member's name, so callers lose the original exception type.
Option Explicit On

Imports VBA
Imports VBACollectionFactory
Imports System.Reflection

Namespace Any
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class Fields
    Implements IDAO.IFields
    Implements System.Collections.IEnumerable

    Friend Event Field_Property_Append(pvoProperty As IDAO.IProperty, pvsFieldName As String) Implements IDAO.IFields.Field_Property_Append
    Friend Event Field_Property_Delete(pvoProperty As IDAO.IProperty, pvsFieldName As String) Implements IDAO.IFields.Field_Property_Delete

    ''' <summary>
    ''' Backing list shared with every enumerator that GetEnumerator returns; the Items setter swaps
    ''' in another collection outright, and enumerators already handed out keep the old one.
    ''' </summary>
    Private WithEvents _Items As Collection
    Public Property Items As Collection
        Get
            Items = _Items
        End Get
        Set(value As Collection)
            _Items = value
        End Set
    End Property

    'file fields init
    Public Sub New()
        Dim NewCollectionFactory As New CollectionFactory
        _Items = NewCollectionFactory.NewVBACollection
    End Sub

    ''' <summary>
    ''' Reads the source through its own Item at positions 0 to Count - 1, so it relies on the
    ''' source following the same 0-based contract; a source with Count 0 leaves the new list empty.
    ''' </summary>
    Public Sub New(pvoFields As IDAO.IFields)
        Me.New()
        Try
            For I As Integer = 0 To pvoFields.Count - 1
                _Items.Add(pvoFields.Item(I))
            Next
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    Friend Event Field_Append(pvoField As IDAO.IField) Implements IDAO.IFields.Field_Append
    Friend Event Field_Rename As IDAO.IFields.Field_RenameEventHandler Implements IDAO.IFields.Field_Rename
    Public Sub Append(pvoField As IDAO.IField) Implements IDAO.IFields.Append
        Try
            ' Stored without a key, so later lookups by name depend on the Name scan rather than
            ' on the collection key.
            _Items.Add(pvoField)
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    ReadOnly Property Count As Integer Implements IDAO.IFields.Count
        Get
            Count = _Items.Count()
        End Get
    End Property

    Friend Event Field_Delete(pvsName As String) Implements IDAO.IFields.Field_Delete
    Public Sub Delete(pvsName As String) Implements IDAO.IFields.Delete
        Try
            ' The loop's upper bound is fixed when the loop starts, so it exits right after the
            ' first removal, and only the first field with a matching Name is removed. Each entry
            ' is cast to [Field], so an IField of another class makes the call fail. With no match
            ' it removes by collection key instead, and a failure there comes back wrapped.
            For I As Integer = 1 To _Items.Count
                If CType(_Items.Item(I), [Field]).Name = pvsName Then _Items.Remove(I) : Exit Sub
            Next
            _Items.Remove(pvsName)
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    ReadOnly Property Exists(pvsFieldName As String) As Boolean Implements IDAO.IFields.Exists
        Get
            Try
                ' Exact Name comparison over each entry in order; an empty list gives False, and
                ' entries must be [Field] instances for the loop's cast to succeed.
                For Each loField As [Field] In _Items
                    If loField.Name = pvsFieldName Then Exists = True : Exit Property
                Next
                Exists = False
            Catch ex As Exception
                Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    ReadOnly Property Item(pvoIndex As Object) As IDAO.IField Implements IDAO.IFields.Item
        Get
            Try
                ' Text selects by Name, with the first match winning and a key lookup as fallback.
                ' A Short or Integer is a 0-based position: Item(0) reads collection slot 1 and
                ' Item(2) reads slot 3. Any other argument, such as a Long like CLng(0) or
                ' Nothing, returns Nothing instead of throwing.
                If TypeOf pvoIndex Is String Then
                    For Each loField As [Field] In _Items
                        If loField.Name = CStr(pvoIndex) Then Item = loField : Exit Property
                    Next
                    Item = CType(_Items.Item(CStr(pvoIndex)), [Field])
                ElseIf TypeOf pvoIndex Is Short Or _
                    TypeOf pvoIndex Is Integer Then
                    Item = CType(_Items.Item(CInt(pvoIndex) + 1), [Field])
                Else : Item = Nothing
                End If
            Catch ex As Exception
                ' Inside a property getter the reported method name is the accessor's, so the
                ' message reads get_Item.
                Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Public Sub Refresh() Implements IDAO.IFields.Refresh
        Throw New NotImplementedException(MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' Passes the collection currently held in Items, so the enumerator sees changes made while it
    ''' is in use.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator, IDAO.IFields.GetEnumerator
        Return New FieldsEnumerator(Me.Items)
    End Function
End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class FieldsEnumerator
    Implements System.Collections.IEnumerator
    Implements System.IDisposable

    ''' <summary>
    ''' -1 means before the first element, so MoveNext must run before Current is read; at -1
    ''' Current would ask for collection slot 0.
    ''' </summary>
    Dim _Position As Integer = -1
    Private _Items As Collection
    Public Sub New(pvoFieldsCollection As Collection)
        _Items = pvoFieldsCollection
    End Sub

    ''' <summary>
    ''' Once the reference is cleared, later MoveNext or Current calls fail and come back wrapped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Items = Nothing
        GC.Collect()
    End Sub

    ReadOnly Property Current() As Object
        Get
            Try
                ' Turns the 0-based cursor into the collection's 1-based slot. With two fields,
                ' the first two MoveNext calls give positions 0 and 1, which read slots 1 and 2.
                Current = CType(_Items.Item(_Position + 1), [Field])
            Catch ex As Exception
                Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' This is the only member bound to IEnumerator.Current, and it forwards to Current so For Each
    ''' receives the same cast [Field].
    ''' </summary>
    ReadOnly Property System_Collections_IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Return Me.Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        ' Advances first and then tests, so the first call moves to position 0; on an empty list
        ' it returns False at once.
        Try : _Position += 1
            Return _Position < _Items.Count
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        Try : _Position = -1
        Catch ex As Exception
            Throw New Exception("Error in " & MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
