' Holds only the PROJECT table name constant and an empty constructor.
Option Explicit On
Public Class Project

    Friend Const s_Table_PROJECT As String = "PROJECT"

    Sub New()
    End Sub
End Class
