' Keeps the fields of a query definition in a VBA.Collection, without keys and in append order.
' Callers reach a field either by Name, found by a linear scan, or by a 0-based index shifted to
' the collection's 1-based positions; Delete and Exists scan the same way. The copy constructor
' fills the new collection from another IFields, and GetEnumerator hands the live collection to
' AnyQuerydefFieldsEnumerator. Each failure is rethrown as a plain Exception whose message starts
' with "Error in" and the member name.
Imports System.Runtime.InteropServices
Imports dalnoNex.IDAO
Imports belleLiaLib

Namespace Any
<ClassInterface(ClassInterfaceType.AutoDual)> Friend Class AnyQuerydefFields
    Implements IFields, IEnumerable

    Public Sub New()
        ' Every constructor runs this first, so _Items holds a collection from the factory before
        ' any other member is used.
        Dim CollFact As New VBACollectionFactory.CollectionFactory

        _Items = CollFact.NewVBACollection
    End Sub
    '------------------------------------------------------------------------------------------
    Public Sub New(pvoFields As IFields)
        Me.New
        Try
            ' Copies by 0-based index through the source's Item, so for Count = 3 it asks for
            ' items 0, 1 and 2. The returned objects are added as they are, without keys.
            For i = 0 To pvoFields.Count - 1
                _Items.Add(pvoFields.Item(i))
            Next
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)

        End Try

    End Sub
    '------------------------------------------------------------------------------------
    Friend Event Field_Property_Append(pvoFieldProperty As IProperty) Implements IFields.Field_Property_Append
    '------------------------------------------------------------------------------------
    Friend Event Field_Property_Delete(pvsName As String) Implements IFields.Field_Property_Delete
    '------------------------------------------------------------------------------------
    Private WithEvents _Items As VBA.Collection
    '------------------------------------------------------------------------------------
    Public Property Items As VBA.Collection Implements IFields.Items
        Get
            Return _Items
        End Get
        Set(value As VBA.Collection)
            _Items = value
        End Set
    End Property
    '------------------------------------------------------------------------------------
    Friend Event Field_Append As IFields.Field_AppendEventHandler
	'------------------------------------------------------------------------------------
	Friend Event Field_Rename As IFields.Field_RenameEventHandler
    '------------------------------------------------------------------------------------
    Public Sub Append(pvoField As IField) Implements IFields.Append
        Try
            ' DirectCast accepts only AnyQuerydefField objects; any other IField raises
            ' InvalidCastException, which is rewrapped below. No key is given and names are not
            ' checked, so two fields may share a Name.
            Me._Items.Add(DirectCast(pvoField, AnyQuerydefField))
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)

        End Try
    End Sub
    '------------------------------------------------------------------------------------
    Public ReadOnly Property Count As Integer Implements IFields.Count
        Get
            Return _Items.Count
        End Get
    End Property
    '------------------------------------------------------------------------------------
    Friend Event Field_Delete As IFields.Field_DeleteEventHandler
    '------------------------------------------------------------------------------------
    Public Sub Delete(pvsName As String) Implements IFields.Delete
        Try
            ' Items have no keys, so the first item whose Name matches is removed by its
            ' 1-based position. With no match, Remove is given the string and throws.
            For i As Integer = 1 To _Items.Count
                If DirectCast(_Items.Item(i), AnyQuerydefField).Name = pvsName Then
                    _Items.Remove(i)
                    Exit Sub
                End If
            Next
            _Items.Remove(pvsName)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
        End Try
    End Sub
    '----------------------------------------------------------------------------------
    Public ReadOnly Property Exists(pvsFieldName As String) As Boolean Implements IFields.Exists
        Get
            Try
                ' The typed loop casts each item to AnyQuerydefField and returns True at the first
                ' name match; an empty collection gives False.
                For Each Field As AnyQuerydefField In _Items
                    If Field.Name = pvsFieldName Then
                        Return True
                    End If
                Next

                Return False

            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try

        End Get
    End Property
    '----------------------------------------------------------------------------------
    Public ReadOnly Property Item(pvoIndex As Object) As IField Implements IFields.Item
        Get
            Try
                ' A String index is matched by Name first. With no match, the keyed lookup on the
                ' collection is tried, and since items are added without keys it throws, which
                ' surfaces as the wrapped exception.
                If TypeOf (pvoIndex) Is String Then
                    For Each Field As AnyQuerydefField In _Items
                        If Field.Name = CStr(pvoIndex) Then
                            Return Field
                        End If
                    Next
                    Return DirectCast(_Items.Item(CStr(pvoIndex)), AnyQuerydefField)
                ElseIf TypeOf (pvoIndex) Is Short Or TypeOf (pvoIndex) Is Integer Then
                    ' Short and Integer indices are 0-based: index 0 reads collection item 1, and
                    ' index Count raises an error. Other index types, including Long, return
                    ' Nothing instead of throwing.
                    Return DirectCast(_Items.Item(CInt(pvoIndex) + 1), AnyQuerydefField)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Get

    End Property
    '------------------------------------------------------------------------------------
    Public Sub Refresh() Implements IFields.Refresh
        ' Throws NotImplementedException instead of the wrapped Exception used elsewhere.
        Throw New NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub
    '------------------------------------------------------------------------------------
    Public Function GetEnumerator() As IEnumerator Implements IFields.GetEnumerator, IEnumerable.GetEnumerator
        ' The enumerator gets this same collection object, so appends or deletes made during a For
        ' Each change what it sees next.
        Return New AnyQuerydefFieldsEnumerator(Items)
    End Function

End Class
End Namespace
