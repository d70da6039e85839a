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

    ''' <summary>
    ''' Always throws NotImplementedException and never returns False.
    ''' </summary>
    Public Function Exists(ByVal pvsName As String) As Boolean Implements ITabledefs.Exists
        Throw New NotImplementedException("Exists()")
    End Function

End Class
End Namespace
