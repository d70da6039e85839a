' Keeps an ordered set of fields in a VBA collection keyed by field name, and passes change
' notifications from each field up to whoever listens to this set. Append wraps the incoming field
' in a new NetField, subscribes to its property-append, property-delete and rename events, stores
' it, then raises Field_Append; Delete unsubscribes and removes it again. Each forwarded event is
' followed by a DoEvents call. NetFieldsEnumerator walks the same collection object by position,
' so it sees changes made during enumeration. Every member rethrows failures as a plain Exception
' with the method name put in front of the message.
Imports System.Collections.Generic
Imports System.Linq

Namespace Net
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class NetFields
    Implements IDAO.IFields, System.Collections.IEnumerable
    'attributes
    Private WithEvents _Items As VBA.Collection

    'properties
    Public Property Items As VBA.Collection
        Get
            Return Me._Items
        End Get
        Set(value As VBA.Collection)
            Me._Items = value
        End Set
    End Property

    'methods
    'construction
    Public Sub New()
        ' The collection comes from the factory rather than New, so every instance starts with its
        ' own empty collection.
        Dim loFactory As VBACollectionFactory.CollectionFactory = New VBACollectionFactory.CollectionFactoryClass
        Me._Items = loFactory.NewVBACollection()
    End Sub
    'events
    Friend Event Field_Property_Append(ByVal psFieldName As String, ByVal pvoProperty As dalnoNex.IDAO.IProperty) Implements dalnoNex.IDAO.IFields.Field_Property_Append
    ''' <summary>
    ''' Forwards a property-append from one contained field. The cast fails for any property that is
    ''' not a NetProperty, and that failure surfaces as the wrapped exception.
    ''' </summary>
    Private Sub ehFieldPropertyAppend(ByVal pvsFieldName As String, ByVal pvoProperty As dalnoNex.IDAO.IProperty)
        Try
            RaiseEvent Field_Property_Append(pvsFieldName, CType(pvoProperty, NetProperty))
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            ' The original exception type is lost here; only its message survives, behind a prefix
            ' such as "Error in ehFieldPropertyAppend : ".
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    Friend Event Field_Property_Delete(ByVal pvsFieldName As String, ByVal pvsPropertyName As String) Implements dalnoNex.IDAO.IFields.Field_Property_Delete
    Private Sub ehFieldPropertyDelete(ByVal pvsFieldName As String, ByVal pvsPropertyName As String)
        Try
            RaiseEvent Field_Property_Delete(pvsFieldName, pvsPropertyName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Friend Event Field_Append(ByVal pvoField As dalnoNex.IDAO.IField) Implements dalnoNex.IDAO.IFields.Field_Append
    Friend Event Field_Rename(ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String) Implements dalnoNex.IDAO.IFields.Field_Rename
    ''' <summary>
    ''' Stores the field under its current name. A name already in the collection makes Add throw,
    ''' so duplicate names are rejected with a wrapped exception.
    ''' </summary>
    Friend Sub _Append(ByVal pvoField As IDAO.IField)
        Try
            Me._Items.Add(Item:=CType(pvoField, NetField), Key:=pvoField.Name)
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Private Sub ehFieldRename(ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String)
        Try
            ' The collection matches keys without regard to case. For a change of case only, such
            ' as "id" to "ID", the key is left as it is; re-adding it would collide with the old
            ' key.
            If UCase(pvsOldFieldName) <> UCase(pvsNewFieldName) Then
                ' Inserting the new key right after the old one keeps the order. With A,B,C and B
                ' renamed to X, the add gives A,B,X,C and the removal leaves A,X,C.
                _Items.Add(_Items.Item(pvsOldFieldName), pvsNewFieldName, , pvsOldFieldName)
                _Items.Remove(pvsOldFieldName)
            End If
            ' Listeners are told about the rename even when only the case changed and the key was
            ' kept.
            RaiseEvent Field_Rename(pvsOldFieldName, pvsNewFieldName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Public Sub Append(ByVal pvoField As dalnoNex.IDAO.IField) Implements dalnoNex.IDAO.IFields.Append
        Try
            ' The caller's object is wrapped, and only the wrapper is stored and listened to. The
            ' Field_Append event below still carries the caller's original object.
            Dim loField As New NetField(pvoField)
            AddHandler loField.Field_Property_Append, AddressOf Me.ehFieldPropertyAppend
            AddHandler loField.Field_Property_Delete, AddressOf Me.ehFieldPropertyDelete
            AddHandler loField.Field_Rename, AddressOf Me.ehFieldRename
            Me._Append(loField)
            RaiseEvent Field_Append(pvoField)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    Public ReadOnly Property Count() As Integer Implements dalnoNex.IDAO.IFields.Count
        Get
            Try
                Return Me._Items.Count
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Friend Event Field_Delete(ByVal pvsFieldName As String) Implements dalnoNex.IDAO.IFields.Field_Delete
    Public Sub Delete(ByVal pvsName As String) Implements dalnoNex.IDAO.IFields.Delete
        Try
            Dim loField As NetField
            Try
                ' Failures while looking up the field or detaching its handlers are ignored. The
                ' removal below then decides success, and it throws for an unknown name.
                loField = CType(Me._Items.Item(pvsName), NetField)
                RemoveHandler loField.Field_Property_Append, AddressOf Me.ehFieldPropertyAppend
                RemoveHandler loField.Field_Property_Delete, AddressOf Me.ehFieldPropertyDelete
                RemoveHandler loField.Field_Rename, AddressOf Me.ehFieldRename
            Catch ex As Exception
            End Try
            Me._Items.Remove(pvsName)
            RaiseEvent Field_Delete(pvsName)
            System.Windows.Forms.Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Scans every field and compares the upper-cased names, so a missing name returns False
    ''' instead of throwing as a key lookup would.
    ''' </summary>
    Public ReadOnly Property Exists(ByVal pvsFieldName As String) As Boolean
        Get
            Try
                Dim lsFieldName As String = UCase(pvsFieldName)
                For Each loField As NetField In Me._Items
                    If UCase(loField.Name) = lsFieldName Then Return True
                Next
                Return False
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property
    Public ReadOnly Property Item(ByVal pvoIndex As Object) As dalnoNex.IDAO.IField Implements dalnoNex.IDAO.IFields.Item
        Get
            Try
                ' A string index is a key lookup by name. A Short or Integer is a zero-based
                ' position turned into the collection's one-based one, so 0 reads item 1. Any
                ' other index type, including Long, returns Nothing.
                If TypeOf pvoIndex Is String Then Return CType(Me._Items.Item(CStr(pvoIndex)), IDAO.IField)
                If TypeOf pvoIndex Is Short Or TypeOf pvoIndex Is Integer Then Return CType(Me._Items.Item(CInt(pvoIndex) + 1), IDAO.IField)
                Return Nothing
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property
    Public Sub Refresh() Implements dalnoNex.IDAO.IFields.Refresh
        Throw New NotImplementedException(Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub
    ''' <summary>
    ''' Hands the enumerator the live collection, not a copy.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator, dalnoNex.IDAO.IFields.GetEnumerator
        Try
            Return New NetFieldsEnumerator(Me._Items)
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function
End Class

<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class NetFieldsEnumerator
    Implements IEnumerator, IDisposable
    'attributes
    Private _Position As Integer = -1
    Private _Items As VBA.Collection

    'methods
    'construction
    Public Sub New(ByVal pvoFieldsCollection As VBA.Collection)
        Me._Items = pvoFieldsCollection
    End Sub
    'destruction
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Finalize()
    End Sub

    Public ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            Try
                ' Positions are zero-based and the collection is one-based. Calling Current before
                ' the first MoveNext asks for item 0, which throws.
                Return CType(Me._Items.Item(Me._Position + 1), IDAO.IField)
            Catch ex As Exception
                Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Try
            Me._Position += 1
            ' With 2 items, MoveNext returns True at positions 0 and 1 and False at 2. Count is
            ' read on every call, so items added during the walk are reached.
            Return Me._Position < Me._Items.Count
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        Try
            Me._Position = -1
        Catch ex As Exception
            Throw New Exception("Error in " & Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
