' Keeps a relation's fields in a VBA.Collection behind IFields. Callers use zero-based positions,
' and the collection's positions start at 1. Fields are found by scanning for a matching Name,
' because Append and the copying constructor store entries without keys. The parameterless
' constructor creates the collection, and the copying constructor calls it first, so the other
' members find _Items set unless the Items setter replaces it. GetEnumerator passes that same
' collection to AnyRelationFieldsEnumerator, which walks it from a start of -1. Most members
' rethrow failures as a plain Exception that names the method and carries the original message.
Option Explicit On
Imports dalnoNex.IDAO
Imports System.Collections.ObjectModel
Imports System.Collections
Imports VBA

Namespace Any

    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class RelationFields
        Implements IFields, System.Collections.IEnumerable

#Region "Events"
        Friend Event Field_Property_Append(ByVal Field As IField, ByVal PropertyText As String, ByVal PropertyValue As Object) Implements IFields.Field_Property_Append
        Friend Event Field_Property_Delete(ByVal Field As IField, ByVal PropertyText As String) Implements IFields.Field_Property_Delete
#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Backing store for every member. VBA.Collection positions run from 1, so each member that
        ''' takes or keeps a zero-based position adds one before reading.
        ''' </summary>
        Private WithEvents _Items As VBA.Collection

        ''' <summary>
        ''' Replacing the collection through the setter changes what Count, Item, Exists, Delete and
        ''' later enumerators see. An enumerator that already exists keeps the collection it was
        ''' given.
        ''' </summary>
        Public Property Items As VBA.Collection
            Get
                Return _Items
            End Get
            Set(value As VBA.Collection)
                _Items = value
            End Set
        End Property
#End Region

#Region "Friend Methods"

        ''' <summary>
        ''' The argument must be a RelationField; otherwise the cast fails, nothing is added and the
        ''' error comes back wrapped. Entries go to the end without a key, so a new field's
        ''' zero-based position equals the old Count.
        ''' </summary>
        Public Sub Append(ByVal pvoField As IField) Implements IFields.Append
            Try
                _Items.Add(CType(pvoField, RelationField))
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try

        End Sub

        Public ReadOnly Property Count() As Integer Implements IFields.Count
            Get
                Return _Items.Count()
            End Get
        End Property

        Friend Event Field_Append(ByVal Name As String, ByVal Type As Object, ByVal Size As Integer) Implements IFields.Field_Append
        Friend Event Field_Rename(ByVal OldName As String, ByVal NewName As String) Implements IFields.Field_Rename
        Friend Event Field_Delete(ByVal Fields As Object, ByVal Name As String) Implements IFields.Field_Delete

#End Region

        Public Sub Delete(pvsName As String) Implements IFields.Delete
            Try
                ' The first entry whose Name matches is removed by its position; with no match,
                ' Remove is given the name as a key and raises.
                Dim loPosition As Object = pvsName
                ' The loop runs from 1 to Count because the collection is one-based. An empty
                ' collection skips the loop and goes straight to the keyed Remove.
                For intField As Integer = 1 To _Items.Count
                    If CType(_Items.Item(intField), IField).Name = pvsName Then loPosition = intField : Exit For
                Next
                _Items.Remove(loPosition)
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Sub

        Public ReadOnly Property Exists(pvsFieldName As String) As Boolean Implements IFields.Exists
            Get
                ' Stops at the first entry whose Name equals the argument and returns False for an
                ' empty collection. Each entry is read as IField during the scan.
                Try
                    For Each oField As IField In _Items
                        If oField.Name = pvsFieldName Then Return True
                    Next
                    Return False
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
                End Try
            End Get
        End Property


        Default Public ReadOnly Property Item(pvoIndex As Object) As IField Implements IFields.Item
            Get
                Try
                    ' A String is matched against each entry's Name and an Int16 or Integer is a
                    ' zero-based position. Any other type, Long included, returns Nothing instead
                    ' of throwing.
                    If TypeOf pvoIndex Is String Then
                        For Each oField As IField In _Items
                            If oField.Name = CStr(pvoIndex) Then Return oField
                        Next
                        ' This is reached only when no Name matched, and the string is then tried
                        ' as a collection key. Entries stored by Append or the copying constructor
                        ' have no key, so for them this raises and the error is rethrown.
                        Return CType(_Items.Item(CStr(pvoIndex)), RelationField)
                    ElseIf TypeOf pvoIndex Is Int16 Or TypeOf pvoIndex Is Integer Then
                        ' Example: Item(0) reads collection entry 1 and Item(2) reads entry 3.
                        ' Item(Count) or a negative index raises.
                        Return CType(_Items.Item(CInt(pvoIndex) + 1), RelationField)
                    Else
                        Return Nothing
                    End If
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        Public Sub Refresh() Implements IFields.Refresh
            ' Every call throws an InvalidOperationException carrying the method name.
            Throw New InvalidOperationException(System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IFields.GetEnumerator, IEnumerable.GetEnumerator
            ' The enumerator receives the live collection, not a snapshot.
            Return New AnyRelationFieldsEnumerator(Items)
        End Function

        Public Sub New()
            Dim voCF As New VBACollectionFactory.CollectionFactory
            _Items = voCF.NewVBACollection
        End Sub

        Public Sub New(ByVal pvoFields As IFields)
            ' Must run first so that _Items exists before the copy loop.
            Me.New()
            Try
                ' Reads the source by zero-based Integer index, 0 to Count - 1, which
                ' RelationFields.Item maps to positions 1 to Count. Entries are added as given,
                ' and Item and the enumerator's Current later cast them to RelationField.
                For intField As Integer = 0 To pvoFields.Count - 1
                    _Items.Add(pvoFields.Item(intField))
                Next
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try

        End Sub

    End Class

    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class AnyRelationFieldsEnumerator
        Implements IEnumerator, IDisposable

        ''' <summary>
        ''' A value of -1 means before the first entry, so MoveNext must be called once before
        ''' Current is valid.
        ''' </summary>
        Private _Position As Integer = -1
        Private _Items As VBA.Collection

        Public Sub New(ByVal pvoFieldsCollection As VBA.Collection)
            _Items = pvoFieldsCollection
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' After Dispose the collection reference is gone, so MoveNext and Current fail with a
            ' wrapped exception.
            _Items = Nothing
            GC.Collect()
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Try
                    ' The zero-based position maps to one-based entries: with three fields,
                    ' positions 0, 1 and 2 read entries 1, 2 and 3.
                    Return CType(_Items.Item(_Position + 1), RelationField)
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Try
                _Position += 1
                ' Advances first and then tests. With three entries, the fourth call moves to 3
                ' and returns False because 3 < 3 fails. Count is read on each call, so a removal
                ' during enumeration ends it sooner.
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
