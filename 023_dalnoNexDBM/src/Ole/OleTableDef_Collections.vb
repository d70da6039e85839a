' Creates new field, index and property objects for a table definition by passing the caller's
' optional arguments straight to the OleField, OleIndex and OleProperty constructors. The new
' objects are returned without being added to this table's collections, so callers append them to
' Fields, Indexes or Properties themselves. A constructor failure is rethrown as a plain Exception
' whose message begins with the method name.
Imports IDAO = dalnoNex.IDAO
Imports System
Imports ole = System.Data.OleDb

Namespace Ole
    Partial Friend Class OleTableDef

        Public Function CreateField(Optional pvsName As String = Nothing, Optional pveType As IDAO.IDAO_Constants.DataTypeEnum = IDAO.IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvlSize As Integer = -1) As IDAO.IField Implements IDAO.ITabledef.CreateField
            Try
                ' Omitted arguments reach the constructor as Nothing, dbTypeNotSet and -1; no
                ' checks happen here.
                Return New OleField(pvsName, pveType, pvlSize)
            Catch ex As Exception
                ' The new Exception carries only the combined message text, because the original
                ' exception is not attached as InnerException.
                Throw New Exception("Error in CreateField: " & ex.Message)
            End Try
        End Function
        Public Function CreateIndex(Optional pvsName As String = Nothing) As IDAO.IIndex Implements IDAO.ITabledef.CreateIndex
            Try
                Return New OleIndex(pvsName)
            Catch ex As Exception
                Throw New Exception("Error in CreateIndex: " & ex.Message)
            End Try
        End Function
        Public Function CreateProperty(Optional pvsName As String = Nothing, Optional pveType As IDAO.IDAO_Constants.DataTypeEnum = IDAO.IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvoValue As Object = Nothing, Optional pvbDDL As Boolean = False) As IDAO.IProperty Implements IDAO.ITabledef.CreateProperty
            Try
                ' pvbDDL defaults to False and, like the value, is passed through unchanged.
                Return New OleProperty(pvsName, pveType, pvoValue, pvbDDL)
            Catch ex As Exception
                Throw New Exception("Error in CreateProperty: " & ex.Message)
            End Try
        End Function

    End Class
End Namespace
