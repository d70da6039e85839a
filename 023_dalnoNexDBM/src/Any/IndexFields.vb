Imports System.Collections
Imports VB = Microsoft.VisualBasic
Imports DAO = dalnoNex.IDAO
Imports VBA_Collection = VBA.Collection
Imports System.Windows.Forms

Namespace Any

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Friend Class IndexFields
    Implements DAO.IFields
    Implements System.Collections.IEnumerable

#Region "Data fields"

    ''' <summary>
    ''' The collection comes from VBACollectionFactory, and items are added without keys, so
    ''' positions 1 to Count and the fields' own Name values are the only ways to reach them.
    ''' </summary>
    Private WithEvents _Items As VBA_Collection = New VBACollectionFactory.CollectionFactory().NewVBACollection()

#End Region

#Region "Constructors"

    Public Sub New()

    End Sub

    Public Sub New(ByVal pvoFields As Fields)

        Me.New()

        Try

            ' Copies pvoFields.Item(0) through Item(Count-1) in order; a Fields with Count 0
            ' leaves this collection empty. These items skip the IndexField cast that Append
            ' applies.
            For X = 0 To pvoFields.Count - 1

                Me._Items.Add(pvoFields.Item(X))

            Next

        Catch ex As Exception
            ' Inside a constructor the method name is .ctor, so any failure during the copy
            ' surfaces as an Exception whose message begins "Error in .ctor : ".
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The setter swaps in another collection object wholesale: later Append, Delete, lookups and
    ''' new enumerators use it, while enumerators already created keep the old one.
    ''' </summary>
    Public Property Items As VBA_Collection
        Get
            Return _Items
        End Get
        Set(value As VBA_Collection)
            _Items = value
        End Set
    End Property

#End Region

    Private Sub ehField_Rename(ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String)

        Try

            ' Forwards the same old and new names to this collection's own Field_Rename listeners,
            ' then pumps pending window messages.
            RaiseEvent Field_Rename(pvsOldFieldName, pvsNewFieldName)

            Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try

    End Sub

    Public Sub Append(pvoField As DAO.IField) Implements DAO.IFields.Append

        Try

            ' DirectCast needs an IndexField instance; any other IField implementation raises
            ' InvalidCastException, which is wrapped below, leaving the collection unchanged and
            ' no event raised.
            Me._Items.Add(DirectCast(pvoField, IndexField))

            ' Raised only after the add succeeded; DoEvents then processes queued window messages
            ' on this thread, so form handlers can run before Append returns.
            RaiseEvent Field_Append(pvoField)

            Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try

    End Sub

    Public ReadOnly Property Count As Integer Implements DAO.IFields.Count
        Get
            Return Me._Items.Count
        End Get
    End Property

    Friend Event Field_Append(pvoField As DAO.IField) Implements DAO.IFields.Field_Append
    Friend Event Field_Delete(ByVal pvsName As String) Implements DAO.IFields.Field_Delete
    Friend Event Field_Property_Append(pvoProperty As DAO.IProperty) Implements DAO.IFields.Field_Property_Append
    Friend Event Field_Property_Delete(pvsPropertyname As String) Implements DAO.IFields.Field_Property_Delete
    Friend Event Field_Rename(ByVal pvsOldFieldName As String, ByVal pvsNewFieldName As String) Implements DAO.IFields.Field_Rename

    Public Sub Delete(ByVal pvsName As String) Implements DAO.IFields.Delete

        Try

            ' Items have no keys, so the first field whose Name matches is removed by its
            ' position. With no match, Remove is given the name as a key and raises, and the event
            ' below is not raised.
            Dim loPosition As Object = pvsName
            For I As Integer = 1 To Me._Items.Count
                If DirectCast(Me._Items.Item(I), DAO.IField).Name = pvsName Then loPosition = I : Exit For
            Next
            Me._Items.Remove(loPosition)

            RaiseEvent Field_Delete(pvsName)

            Windows.Forms.Application.DoEvents()

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try

    End Sub

    Public ReadOnly Property Exists(ByVal pvsFieldName As String) As Boolean Implements DAO.IFields.Exists
        Get

            Try

                ' Scans in insertion order and stops at the first Name equal to pvsFieldName; an
                ' empty collection gives False.
                For Each oField As DAO.IField In Me._Items
                    If oField.Name = pvsFieldName Then
                        Return True
                    End If
                Next

                Return False

            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Public ReadOnly Property Item(ByVal pvoIndex As Object) As DAO.IField Implements DAO.IFields.Item
        Get
            Try
                ' A string is matched against each field's Name. Int16 or Int32 positions are
                ' zero-based and shifted by one, so 0 reads VBA item 1. Any other index type, such
                ' as Long, returns Nothing instead of failing.
                If TypeOf pvoIndex Is String Then
                    For Each oField As DAO.IField In Me._Items
                        If oField.Name = CStr(pvoIndex) Then Return oField
                    Next
                    ' Reached only when no Name matched: the string is then tried as a collection
                    ' key, which fails for items added here without keys, so an unknown name ends
                    ' in a wrapped exception rather than Nothing.
                    Return DirectCast(Me._Items.Item(CStr(pvoIndex)), IndexField)
                ElseIf TypeOf pvoIndex Is Int16 Or TypeOf pvoIndex Is Int32 Then
                    ' With three fields, Item(2) reads VBA position 3, the last field; Item(3) or
                    ' a negative index raises and is wrapped.
                    Return DirectCast(Me._Items.Item(CInt(pvoIndex) + 1), IndexField)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Public Sub Refresh() Implements DAO.IFields.Refresh
        ' Throws NotImplementedException, unlike the InvalidOperationException used by
        ' IndexField's unsupported members.
        Throw New NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements DAO.IFields.GetEnumerator, System.Collections.IEnumerable.GetEnumerator
        ' The enumerator receives this collection object itself, so changing the collection during
        ' a For Each changes what the loop yields.
        Return New IndexFieldsEnumerator(Me._Items)
    End Function


End Class

End Namespace
