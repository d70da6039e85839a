' OleFields keeps Field objects in a VBA.Collection keyed by field name, and each appended IField
' is wrapped in a new OleField before it is stored. Item finds an entry by name key or by
' zero-based position, while Exists scans every entry and compares names without regard to case.
' GetEnumerator passes the same collection to OleFieldsEnumerator, whose position starts at -1,
' moves forward in MoveNext and reads item position+1 in Current. Most members rethrow failures as
' a plain Exception whose message is prefixed with the method name.
Option Explicit On

Imports System.Collections.Generic

Namespace Ole

    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class OleFields
        Implements dalnoNex.IDAO.IFields, System.Collections.IEnumerable


#Region "Property Declarations"

        ''' <summary>
        ''' Each enumerator from GetEnumerator gets this same collection object, so an Append or
        ''' Delete made during a loop changes what that loop sees.
        ''' </summary>
        Private _Items As VBA.Collection
#End Region

#Region "Events Declaration"

        Friend Event Field_Append As dalnoNex.IDAO.IFields.Field_AppendEventHandler Implements dalnoNex.IDAO.IFields.Field_Append

        Friend Event Field_Rename As dalnoNex.IDAO.IFields.Field_RenameEventHandler Implements dalnoNex.IDAO.IFields.Field_Rename

        Friend Event Field_Property_Append As dalnoNex.IDAO.IFields.Field_Property_AppendEventHandler Implements dalnoNex.IDAO.IFields.Field_Property_Append

        Friend Event Field_Property_Delete As dalnoNex.IDAO.IFields.Field_Property_DeleteEventHandler Implements dalnoNex.IDAO.IFields.Field_Property_Delete

        Friend Event Field_Delete As dalnoNex.IDAO.IFields.Field_DeleteEventHandler Implements dalnoNex.IDAO.IFields.Field_Delete
#End Region

#Region "Property Implementations"

        ''' <summary>
        ''' Setting Items replaces the collection used by every other member, but enumerators made
        ''' before the change keep the collection they were given.
        ''' </summary>
        Public Property Items() As VBA.Collection
            Get
                Return _Items
            End Get
            Set(ByVal value As VBA.Collection)
                _Items = value
            End Set
        End Property

#End Region

#Region "Method Implementations"

        '''	<param name="Field">A Field object to append to the Fields collection.</param>
        Public Overloads Sub Append(ByVal pvoField As dalnoNex.IDAO.IField) Implements dalnoNex.IDAO.IFields.Append
            Try
                ' The collection stores the OleField built from pvoField, not pvoField itself, and
                ' uses its Name as the key. A name that is already present makes Add raise an
                ' error, which is rethrown below.
                Dim loNetField As OleField = New OleField(pvoField)
                _Items.Add(loNetField, loNetField.Name)

            Catch ex As Exception
                ' Only the message is kept, because the caught exception is not attached as an
                ' inner exception.
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Sub

        '''	<returns>The number of Field objects in a collection.</returns>
        Public ReadOnly Property Count() As Integer Implements dalnoNex.IDAO.IFields.Count
            Get
                Try
                    Return _Items.Count
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        '''	<param name="Name">Name of a Field object to delete.</param>
        Public Sub Delete(ByVal pvsName As String) Implements dalnoNex.IDAO.IFields.Delete
            Try
                ' Removal is by key, so a name that is not in the collection makes Remove raise an
                ' error, and that error is wrapped here.
                _Items.Remove(pvsName)
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Sub


        '''	<param name="FieldName">Name of an item in the Fields collection.</param>
        '''	<returns>A Boolean value indicating the existence of a Field object.</returns>
        Public ReadOnly Property Exists(ByVal pvsFieldName As String) As Boolean Implements dalnoNex.IDAO.IFields.Exists
            Get
                Try
                    ' Each item is cast to OleField, so a collection set through Items with other
                    ' object types fails here with a cast error.
                    For Each loField As OleField In _Items
                        ' UCase on both sides makes the match case-insensitive, so "CustID"
                        ' matches "CUSTID".
                        If UCase(loField.Name) = UCase(pvsFieldName) Then
                            Return True
                        End If
                    Next
                    Return False
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
                End Try

            End Get
        End Property

        '''	<param name="Index">An object variable for an existing Field, or the name or ordinal number of a Field object.</param>
        '''	<returns>A Field object.</returns>
        Default Public ReadOnly Property Item(ByVal pvoIndex As Object) As dalnoNex.IDAO.IField Implements dalnoNex.IDAO.IFields.Item
            Get
                Try
                    ' A missing name key makes the collection raise an error, which the Catch
                    ' rethrows instead of returning Nothing.
                    If (TypeOf pvoIndex Is String) Then
                        Return _Items.Item(CType(pvoIndex, String))
                    ElseIf (TypeOf pvoIndex Is Short Or TypeOf pvoIndex Is Integer) Then
                        ' Callers use zero-based positions and the collection is one-based, so
                        ' index 0 reads item 1 and index 2 reads item 3.
                        Return _Items.Item(CType(pvoIndex, Integer) + 1)
                    End If
                    ' Any other index type, such as Long or a Field object, ends here and returns
                    ' Nothing.
                    Return Nothing
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        Public Sub Refresh() Implements dalnoNex.IDAO.IFields.Refresh
            ' Refresh always throws NotImplementedException.
            If (True) Then Throw New NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Sub

#End Region


        Public Overloads Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator, dalnoNex.IDAO.IFields.GetEnumerator
            Try
                Return New OleFieldsEnumerator(_Items)
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Function

        Public Sub New()
            Dim factory As VBACollectionFactory.CollectionFactory = New VBACollectionFactory.CollectionFactoryClass
            _Items = factory.NewVBACollection
        End Sub


    End Class


    ''' <summary>
    ''' Class OleFieldsEnumerator
    ''' Helper class to allow for iteration of DAO Fields collections
    ''' </summary>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class OleFieldsEnumerator
        Implements System.Collections.IEnumerator, System.IDisposable

        'Position is -1 since MoveNext is called at the beginning of each
        'loop of For/Each.  This allows for accessing the collection by
        'indices directly.
        Private _Position As Integer = -1
        Private _Items As VBA.Collection


        Public Sub New(ByVal pvoFieldsCollection As VBA.Collection)
            MyBase.New()
            _Items = pvoFieldsCollection
        End Sub

        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' Dispose only calls Finalize, and _Items still refers to the collection afterwards.
            Finalize()
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Try
                    ' Current reads item _Position + 1 because the collection is one-based: after
                    ' the first MoveNext _Position is 0, so item 1 is returned. If Current is read
                    ' before MoveNext, it asks for item 0, and the resulting error is wrapped.
                    Return CType(_Items.Item(_Position + 1), OleField)
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            Try
                _Position = _Position + 1
                ' Count is read again on every call. With 3 items, MoveNext returns True at
                ' positions 0, 1 and 2 and False at 3. Removing items during the loop ends it
                ' sooner.
                Return _Position < _Items.Count
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            Try
                ' Going back to -1 means the next MoveNext lands on position 0 again, which is
                ' item 1.
                _Position = -1
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Sub


    End Class

End Namespace
