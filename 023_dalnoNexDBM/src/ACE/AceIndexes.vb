' Presents a DAO table's indexes as an IIndexes collection. Count, Delete, Refresh and item lookup
' go to the wrapped DAO Indexes, each index returned is wrapped in a new AceIndex, and For Each
' runs through AceIndexesEnumerator. Append accepts only indexes that wrap a DAO object and
' unwraps them through AceIndex.DaoObject.
Imports dalnoNex.IDAO
Imports AccessDao = Microsoft.Office.Interop.Access.Dao

Namespace ACE
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class AceIndexes
        Implements IIndexes

        ''' <summary>
        ''' _Indexes is Nothing after the parameterless constructor, so members fail until a DAO
        ''' collection is supplied.
        ''' </summary>
        Private _Indexes As AccessDao.Indexes = Nothing

        Public Sub New()

        End Sub

        Public Sub New(pIndexes As AccessDao.Indexes)
            MyClass.New()
            Try
                _Indexes = pIndexes
            Catch ex As Exception
                Throw New Exception("Error in New(indexes) : " & ex.Message)
            End Try
        End Sub

        Friend Event Index_Append(pvoIndexes As IIndexes, pvoIndex As IIndex) Implements IIndexes.Index_Append

        ''' <summary>
        ''' Adds the index (made by the table's CreateIndex) to the table.
        ''' </summary>
        Public Sub Append(pvoIndex As IIndex) Implements IIndexes.Append
            Try
                ' Only an AceIndex passes the cast; any other IIndex implementation gives an
                ' invalid cast, which is rethrown as "Error in Append()". The DAO index is
                ' appended as it stands, so add the fields it needs beforehand through its
                ' Fields.Append.
                _Indexes.Append(CType(pvoIndex, AceIndex).DaoObject)
            Catch ex As Exception
                Throw New Exception("Error in Append(): " & ex.Message)
            End Try
        End Sub

        Public ReadOnly Property Count As Integer Implements IIndexes.Count
            Get
                Try
                    Return _Indexes.Count
                Catch ex As Exception
                    Throw New Exception("Error in Count() get: " & ex.Message)
                End Try
            End Get
        End Property

        Friend Event Index_Delete(pvoIndexes As IIndexes, pvsIndexName As String) Implements IIndexes.Index_Delete

        Public Sub Delete(pvsName As String) Implements IIndexes.Delete
            Try
                ' Deletion works by name only, and the name goes to DAO unchanged.
                _Indexes.Delete(pvsName)
            Catch ex As Exception
                Throw New Exception("Error in Delete(): " & ex.Message)
            End Try
        End Sub

        Public Function Exists(pvsIndexName As String) As Boolean Implements IIndexes.Exists
            Throw New NotImplementedException("Exists()")
        End Function

        ''' <summary>
        ''' Each call starts a new enumerator at position -1, so nested or repeated loops do not
        ''' share a cursor.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator Implements IIndexes.GetEnumerator
            Try
                Dim oEnumerator As IEnumerator = New AceIndexesEnumerator(_Indexes)
                Return oEnumerator
            Catch ex As Exception
                Throw New Exception("Error in GetEnumerator(): " & ex.Message)
            End Try
        End Function

        Public ReadOnly Default Property Item(pvoIndex As Object) As IIndex Implements IIndexes.Item
            Get
                Try
                    ' Unlike AceIndexFields.Item, this does not check the key: any String name or
                    ' numeric ordinal goes to DAO as it is, and DAO decides whether it is valid,
                    ' with ordinals starting at 0.
                    Dim oIndex As AccessDao.Index = _Indexes(pvoIndex)
                    Return New AceIndex(oIndex)
                Catch ex As Exception
                    Throw New Exception("Error in Item() get: " & ex.Message)
                End Try
            End Get
        End Property

        Friend Event Index_Rename(pvoIndexes As IIndexes, pvsOldname As String, pvsNewName As String) Implements IIndexes.Index_Rename

        Friend Event Index_Field_Append(pvoIndex As IIndex, ByVal pvoField As IField) Implements IIndexes.Index_Field_Append

        Friend Event Index_Field_Delete(pvoIndex As IIndex, pvsFieldName As String) Implements IIndexes.Index_Field_Delete

        Friend Event Index_Field_Rename(pvoIndex As IIndex, pvsOldName As String, pvsNewName As String) Implements IIndexes.Index_Field_Rename

        Public Sub Refresh() Implements IIndexes.Refresh
            Try
                _Indexes.Refresh()
            Catch ex As Exception
                Throw New Exception("Error in Refresh(): " & ex.Message)
            End Try
        End Sub

    End Class

End Namespace
