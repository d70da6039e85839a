Imports System.Runtime.InteropServices

Namespace dalnoNex.Utilities.MCP
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class CProcess

    ''' <summary>
    ''' True when a process of this name (without ".exe") runs on this machine.
    ''' </summary>
    Public Function IsRunning(ByVal pvsProcessName As String) As Boolean
        Try
            Return Process.GetProcessesByName(pvsProcessName).Length > 0
        Catch ex As Exception
            Throw New Exception("Error in IsRunning :" & ex.Message)
        End Try
    End Function

End Class
End Namespace
