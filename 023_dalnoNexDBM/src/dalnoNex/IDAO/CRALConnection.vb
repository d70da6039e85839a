Namespace Global.dalnoNex.RAL
    ''' <summary>The connection an open database was reached through (IDatabase.Connection).</summary>
    Public Class CRALConnection
    End Class
End Namespace
