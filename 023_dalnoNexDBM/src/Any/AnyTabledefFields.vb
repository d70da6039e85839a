' Keeps a table definition's fields in a VBA Collection and exposes them through IFields, with
' zero-based indexes outside and the Collection's one-based positions inside. Append and Delete
' raise events after they change the contents. Name lookups scan the stored fields instead of
' relying on Collection keys. Enumeration hands the same Collection object to
' AnyTabledefFieldsEnumerator, so changing the fields or replacing Items affects enumerators
' created afterward or still running. Caught failures are rethrown as plain Exceptions prefixed
' with the member name.
Option Explicit On
Imports VBA
Imports System.Runtime.InteropServices
Imports dalnoNex.IDAO
Imports dalnoNex.IDAO.IDAO_Constants

Namespace Any
<ClassInterface(ClassInterfaceType.AutoDual)> _
Friend Class AnyTabledefFields
    Implements IFields, IEnumerable


    Friend Event Field_Append(pvoField As IField) Implements IFields.Field_Append
    Friend Event Field_Rename() Implements IFields.Field_Rename
    Friend Event Field_Property_Append(pvoProperty As IProperty) Implements IFields.Field_Property_Append
    Friend Event Field_Property_Delete(pvoProperty As IProperty) Implements IFields.Field_Property_Delete

    Public Sub Append(pvoField As IField) Implements IFields.Append
        Try
            ' Fields are added without a key; Item(String), Delete and Exists find them by their
            ' current Name. A field that is not an AnyTabledefField fails the cast.
            _Items.Add(CType(pvoField, AnyTabledefField))
            ' The event fires only after the add succeeds, so a failed cast raises nothing.
            RaiseEvent Field_Append(pvoField)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub


    Public ReadOnly Property Count As Integer Implements IFields.Count
        Get
            Return _Items.Count
        End Get
    End Property


    Friend Event Field_Delete(pvsName As String) Implements IFields.Field_Delete
    Public Sub Delete(pvsName As String) Implements IFields.Delete
        Try
            ' Removes the first field whose Name matches; with no match, Remove is given the
            ' string, raises, and the error is rethrown.
            For I As Integer = 1 To _Items.Count
                ' The loop ends right after Remove, so the positions that shift after the removed
                ' item are never visited.
                If CType(_Items.Item(I), AnyTabledefField).Name = pvsName Then
                    _Items.Remove(I)
                    RaiseEvent Field_Delete(pvsName)
                    Exit Sub
                End If
            Next
            _Items.Remove(pvsName)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub


    Public ReadOnly Property Exists(pvsFieldName As String) As Boolean Implements IFields.Exists
        Get
            Try
                Dim I As AnyTabledefField
                ' A linear scan by current Name, so an empty collection returns False. A stored
                ' item that is not an AnyTabledefField fails the loop's cast, and that error is
                ' rethrown.
                For Each I In _Items
                    If I.Name = pvsFieldName Then Return True
                Next
                Return False
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' This is the backing store for every member. The Items setter replaces it wholesale, and
    ''' enumerators created later read the new collection.
    ''' </summary>
    Private WithEvents _Items As Collection
    Public Property Items As Collection
        Get
            Return _Items
        End Get
        Set(value As Collection)
            _Items = value
        End Set
    End Property


    Public ReadOnly Property Item(pvoIndex As Object) As IField Implements IFields.Item
        Get
            Try
                ' Strings are looked up by current Name first, then fall back to the Collection's
                ' key lookup; a failure there becomes the rethrown error.
                If TypeOf pvoIndex Is String Then
                    For Each lvoField As AnyTabledefField In _Items
                        If lvoField.Name = CType(pvoIndex, String) Then Return lvoField
                    Next
                    Return CType(_Items.Item(CType(pvoIndex, String)), AnyTabledefField)
                ElseIf TypeOf pvoIndex Is Short Or TypeOf pvoIndex Is Integer Then
                    Return CType(_Items.Item(CType(pvoIndex, Integer) + 1), AnyTabledefField)
                End If
                Return Nothing
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property


    Public Sub Refresh() Implements IFields.Refresh
        Throw New NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub


    Public Function GetEnumerator() As IEnumerator Implements IFields.GetEnumerator, IEnumerable.GetEnumerator
        Return New AnyTabledefFieldsEnumerator(Me.Items)
    End Function


    ''' <summary>
    ''' Both constructors pass through here, so _Items exists before anything is added to it.
    ''' </summary>
    Public Sub New()
        Dim lvoVBCFactory As New VBACollectionFactory.CollectionFactory
        _Items = lvoVBCFactory.NewVBACollection()
    End Sub


    Public Sub New(pvoFields As IFields)
        Me.New()
        Try
            Dim I As Integer
            ' Copies by zero-based index through the source's Item, in source order. An empty
            ' source leaves an empty collection, and copied fields raise no Field_Append event.
            For I = 0 To pvoFields.Count - 1
                _Items.Add(pvoFields.Item(I))
            Next
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

End Class


<ClassInterface(ClassInterfaceType.AutoDual)> _
Friend Class AnyTabledefFieldsEnumerator
    Implements IEnumerator, IDisposable

    ''' <summary>
    ''' Keeps a reference to the caller's Collection rather than a copy, so additions or removals
    ''' during enumeration change what MoveNext and Current see.
    ''' </summary>
    Sub New(ByVal pvoFieldsCollection As Collection)
        _Items = pvoFieldsCollection
    End Sub


    ''' <summary>
    ''' After Dispose the collection reference is gone, so later MoveNext or Current calls fail with
    ''' a rethrown error.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Items = Nothing
        GC.Collect()
    End Sub


    Public ReadOnly Property Current As Object Implements IEnumerator.Current
        Get
            Try
                ' The zero-based position maps to the Collection's one-based positions: position 0
                ' reads item 1. Reading Current before the first MoveNext asks for item 0, which
                ' fails.
                Return CType(_Items.Item(_Position + 1), AnyTabledefField)
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property


    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        Try
            ' Starting from -1, the first call moves to 0 and returns True only if at least one
            ' item exists. With three items the calls return True, True, True, then False at
            ' position 3.
            _Position += 1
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

    ''' <summary>
    ''' -1 means before the first item; Reset returns here.
    ''' </summary>
    Private _Position As Integer = -1
    Private _Items As Collection
End Class
End Namespace
