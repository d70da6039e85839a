' Turns field attribute flags into a padded SQL sort keyword: the lowest bit gives DESC (3 gives
' DESC, 2 gives ASC).
Option Explicit On

Imports dalnoNex.DBM
Namespace Global.dalnoNex.IDAO
Public Class CField
    Public Shared Function SortOrder(ByVal pviAttributes As Integer) As String
        If (pviAttributes And 1) > 0 Then
            Return " DESC "
        End If

        Return " ASC "
    End Function
End Class
End Namespace
