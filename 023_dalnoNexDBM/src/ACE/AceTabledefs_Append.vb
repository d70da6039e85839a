Imports dalnoNex.IDAO
Namespace ACE
Partial Friend Class AceTabledefs

    ''' <summary>
    ''' Stores the table definition (made by the database's CreateTableDef, with its fields and
    ''' indexes) in the database.
    ''' </summary>
    Public Sub Append(ByVal proTableDef As ITabledef) Implements ITabledefs.Append
        Try
            _Tabledefs.Append(CType(proTableDef, AceTabledef).DaoObject)
        Catch ex As Exception
            Throw New Exception("Error in Append(): " & ex.Message)
        End Try
    End Sub

    ''' <summary>Whether the database has a table of that name (any case).</summary>
    Public Function Exists(ByVal pvsName As String) As Boolean Implements ITabledefs.Exists
        Try
            For Each o As Microsoft.Office.Interop.Access.Dao.TableDef In _Tabledefs
                If String.Equals(o.Name, pvsName, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        Catch ex As Exception
            Throw New Exception("Error in Exists(): " & ex.Message)
        End Try
    End Function

End Class
End Namespace
