Imports System.Security.AccessControl
Namespace dalnoNex.Library.File
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class CFilePermissions

        Public Sub SetPermissionsEveryoneFullControl(ByVal psFileName As String)
            Try
                'EXCEPTION (some cases select) don't occur with this code
                'Full control in XPBUT error writing reserved 
                'high nibble because admin permission not set
                Dim fs = IO.File.GetAccessControl(psFileName)
                fs.AddAccessRule(New FileSystemAccessRule("Everyone", FileSystemRights.FullControl, AccessControlType.Allow))
                IO.File.SetAccessControl(psFileName, fs)


            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
