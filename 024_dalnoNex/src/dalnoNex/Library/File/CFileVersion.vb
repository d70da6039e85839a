Namespace dalnoNex.Library.File
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class CFileVersion

        Private Sub FileVersion(ByVal pvsSourceFileName As String, _
                                ByRef Major As Int16, _
                                ByRef Minor As Int16, _
                                ByRef Build As Int16, _
                                ByRef PrivatePart As Int16)

            Try
                Dim myFileVersionInfo As FileVersionInfo = _
                    FileVersionInfo.GetVersionInfo(pvsSourceFileName)

                Major = myFileVersionInfo.FileMajorPart
                Minor = myFileVersionInfo.FileMinorPart
                Build = myFileVersionInfo.FileBuildPart
                PrivatePart = myFileVersionInfo.FilePrivatePart

            Catch ex As Exception
                Major = 0
                Minor = 0
                Build = 0
                PrivatePart = 0
            End Try

        End Sub

        Public Sub FileVersionCOM(ByVal pvsSourceFileName As String, _
                                ByRef Major As Int16, _
                                ByRef Minor As Int16, _
                                ByRef Build As Int16, _
                                ByRef PrivatePart As Int16)

            Try
                FileVersion(pvsSourceFileName, Major, Minor, Build, PrivatePart)
            Catch ex As Exception
            End Try
        End Sub


        Private Sub ProductVersion(ByVal pvsSourceFileName As String, _
                                ByRef Major As Int16, _
                                ByRef Minor As Int16, _
                                ByRef Build As Int16, _
                                ByRef PrivatePart As Int16)

            Try
                Dim myFileVersionInfo As FileVersionInfo = _
                    FileVersionInfo.GetVersionInfo(pvsSourceFileName)

                Major = myFileVersionInfo.ProductMajorPart
                Minor = myFileVersionInfo.ProductMinorPart
                Build = myFileVersionInfo.ProductBuildPart
                PrivatePart = myFileVersionInfo.ProductPrivatePart

            Catch ex As Exception
                Major = 0
                Minor = 0
                Build = 0
                PrivatePart = 0
            End Try

        End Sub

        Public Sub ProductVersionCOM(ByVal pvsSourceFileName As String, _
                                ByRef Major As Int16, _
                                ByRef Minor As Int16, _
                                ByRef Build As Int16, _
                                ByRef PrivatePart As Int16)

            Try
                ProductVersion(pvsSourceFileName, Major, Minor, Build, PrivatePart)
            Catch ex As Exception
            End Try
        End Sub




    End Class
End Namespace
