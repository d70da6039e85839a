' Decides whether the current license level allows the tool: levels 2 and 3 count as licensed,
' while 0 and any other value do not.
Option Explicit On 

Imports dalnoNex.QUANELIN.CommonProcedures

Module Licensing

    Private Enum gr_License_Level
        gr_Level_belleLiaLogs = 0
        gr_Level_belleLiaPro = 2
        gr_Level_belleLiaProPlus = 3
    End Enum

    Friend Function IsLicensed() As Boolean
        Try

            If goBelleliaRulesData.LicenseLevel = gr_License_Level.gr_Level_belleLiaPro Then
                Return True
            ElseIf goBelleliaRulesData.LicenseLevel = gr_License_Level.gr_Level_belleLiaProPlus Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' After the message is shown, the function ends without a Return, so it yields the
            ' Boolean default False.
            MessageBox.Show(ex.Message, "Contaminated Land Tool License", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Function

End Module
