' Presents the fields of one DAO index as an IFields collection. Lookups, counts, deletes and
' refreshes go straight to the wrapped DAO IndexFields, and every field handed out is wrapped in a
' new AceField. Items copies the current fields into a VBA Collection. GetEnumerator instead gives
' a live cursor through AceIndexFieldsEnumerator, so COM and .NET callers can loop with For Each.
' Append expects a field made by AceIndex.CreateField and unwraps it to its DAO object before
' adding it.
Imports dalnoNex.IDAO
Imports dalnoNex.Utils
Imports AccessDao = Microsoft.Office.Interop.Access.Dao

Namespace ACE
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class AceIndexFields
        Implements IFields

        ''' <summary>
        ''' _Fields is Nothing after the parameterless constructor; members then fail and are
        ''' rethrown as "Error in ..." exceptions.
        ''' </summary>
        Private _Fields As AccessDao.IndexFields = Nothing

        Public Sub New()

        End Sub

        Public Sub New(pFields As AccessDao.IndexFields)
            MyClass.New()
            Try
                _Fields = pFields
            Catch ex As Exception
                Throw New Exception("Error in New(fields): " & ex.Message)
            End Try
        End Sub

        Friend Event Field_Append(pvoFields As IFields, ByVal pvoField As IField) Implements IFields.Field_Append

        ''' <summary>
        ''' Adds the field (made by the index's CreateField) to the index.
        ''' </summary>
        Public Sub Append(pvoField As IField) Implements IFields.Append
            Try
                ' The cast accepts only AceField; any other IField implementation raises an
                ' invalid cast, which is rethrown as "Error in Append()", and nothing is added.
                _Fields.Append(CType(pvoField, AceField).DaoObject)
            Catch ex As Exception
                Throw New Exception("Error in Append(): " & ex.Message)
            End Try
        End Sub

        Public ReadOnly Property Count As Integer Implements IFields.Count
            Get
                Try
                    Return _Fields.Count
                Catch ex As Exception
                    Throw New Exception("Error in Count() get: " & ex.Message)
                End Try
            End Get
        End Property

        Friend Event Field_Delete(pvoFields As IFields, pvsFieldName As String) Implements IFields.Field_Delete

        Public Sub Delete(pvsName As String) Implements IFields.Delete
            Try
                ' The name goes to DAO as it is; if no field has that name, DAO raises an error,
                ' which is rethrown with the "Error in Delete(name)" prefix.
                _Fields.Delete(pvsName)
            Catch ex As Exception
                Throw New Exception("Error in Delete(name): " & ex.Message)
            End Try
        End Sub

        Public ReadOnly Property Exists(pvsFieldName As String) As Boolean Implements IFields.Exists
            Get
                Throw New NotImplementedException("Exists() get")
            End Get
        End Property

        Friend Event Field_Property_Append(pvoFields As IFields, pvoProperty As IProperty) Implements IFields.Field_Property_Append

        Friend Event Field_Property_Delete(pvoFields As IFields, pvsPropertyName As String) Implements IFields.Field_Property_Delete

        Friend Event Field_Rename(pvoFields As IFields, pvsOldName As String, pvsNewName As String) Implements IFields.Field_Rename

        ''' <summary>
        ''' A String key looks up by name. Short and Integer keys are positions counted from 0, as
        ''' DAO counts them. Any other type, including Long, is rejected.
        ''' </summary>
        Public ReadOnly Default Property Item(pvoIndex As Object) As IField Implements IFields.Item
            Get
                Try
                    Dim oField As AccessDao.Field
                    If TypeOf pvoIndex Is String Then
                        oField = _Fields(CStr(pvoIndex))
                    ElseIf TypeOf pvoIndex Is Short Then 'DAO index is 0-based
                        ' A Short is widened to Integer so both numeric forms reach the same DAO
                        ' ordinal lookup; for example, keys 2S and 2 both return the third field.
                        oField = _Fields(CInt(pvoIndex))
                    ElseIf TypeOf pvoIndex Is Integer Then
                        oField = _Fields(CInt(pvoIndex))
                    Else
                        ' This is thrown inside the Try, so callers receive it with "Error in
                        ' Item() get: " in front.
                        Throw New Exception(Me.GetType.ToString & "." & Reflection.MethodBase.GetCurrentMethod.Name & ": Invalid index type - must be String or Integer,is actually " & pvoIndex.GetType.ToString)
                    End If
                    Return New AceField(oField)
                Catch ex As Exception
                    Throw New Exception("Error in Item() get: " & ex.Message)
                End Try
            End Get
        End Property

        Public Property Items As VBA.Collection Implements IFields.Items
            Get
                Try
                    ' Items builds a snapshot, so later appends or deletes on the index do not
                    ' show in the returned collection. DAO positions start at 0 and a VBA
                    ' Collection's at 1, so DAO field 0 becomes collection item 1: with three
                    ' fields P runs 0, 1, 2 and the collection holds items 1 to 3. With no fields
                    ' the loop is skipped and an empty collection is returned.
                    Dim oFactory As New VBACollectionFactory.CollectionFactoryClass()
                    Dim oColl As VBA.Collection = oFactory.NewVBACollection()
                    For P = 0 To _Fields.Count - 1
                        Dim oField As AccessDao.Field = _Fields(P)
                        oColl.Add(New AceField(oField))
                    Next
                    Return oColl
                Catch ex As Exception
                    Throw New Exception("Error in Items() get: " & ex.Message)
                End Try
            End Get
            Set(value As VBA.Collection)
                Throw New NotImplementedException("Items() set")
            End Set
        End Property

        Public Sub Refresh() Implements IFields.Refresh
            Try
                _Fields.Refresh()
            Catch ex As Exception
                Throw New Exception("Error in Refresh(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' DispId -4 marks this as the COM _NewEnum member, and the custom marshaler turns the
        ''' returned IEnumerator into an IEnumVARIANT; together they let VBA's For Each iterate this
        ''' collection.
        ''' </summary>
        <System.Runtime.InteropServices.DispId(-4)>
        Public Function GetEnumerator() As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler,CustomMarshalers,Version=2.0.0.0, Culture=Neutral, PublicKeyToken=b03f5f7f11d50a3a")> IEnumerator Implements IFields.GetEnumerator
            Try
                Dim oEnumerator As IEnumerator
                oEnumerator = New AceIndexFieldsEnumerator(_Fields)
                Return oEnumerator
            Catch ex As Exception
                Throw New Exception("Error in GetEnumerator() : " & ex.Message)
            End Try
        End Function

    End Class
End Namespace
