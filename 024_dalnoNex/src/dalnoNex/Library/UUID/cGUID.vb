' Exposes to COM a shared helper that returns a new random GUID as a string in the default
' hyphenated 32-digit form, rethrowing any failure with the method name.
Imports System.Runtime.InteropServices
Namespace dalnoNex.Library.UUID
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class cGUID
    Shared Public Function GetGUID() As String
        Try
            GetGUID = System.Guid.NewGuid().ToString

        Catch ex As Exception
            Throw New Exception("Error in " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodInfo.GetCurrentMethod.Name + ":" + ex.Message)
        End Try
    End Function
End Class
End Namespace
