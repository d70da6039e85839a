Namespace dalnoNex.Library.File
    ''' <summary>
    ''' AutoDual exposes the public members to COM clients through a dual interface.
    ''' </summary>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class CFileVersion

        ''' <summary>
        ''' Keeps the low 16 bits of values above Int16.MaxValue by subtracting 65536, so 40000
        ''' becomes -25536. A value of 98304 or more still overflows, CShort throws, and the
        ''' callers' catch turns that into all zeros.
        ''' </summary>
        Private Shared Function ToInt16Bits(ByVal value As Integer) As Int16
            Return CShort(If(value > Int16.MaxValue, value - 65536, value))
        End Function

        Private Sub FileVersion(ByVal pvsSourceFileName As String, _
                                ByRef Major As Int16, _
                                ByRef Minor As Int16, _
                                ByRef Build As Int16, _
                                ByRef PrivatePart As Int16)

            Try
                ' GetVersionInfo throws for a missing file, which also lands in the catch and
                ' yields 0.0.0.0.
                Dim myFileVersionInfo As FileVersionInfo = _
                    FileVersionInfo.GetVersionInfo(pvsSourceFileName)

                ' If any read or conversion fails, the catch resets all four outputs, so a caller
                ' never gets a partly filled version.
                Major = ToInt16Bits(myFileVersionInfo.FileMajorPart)
                Minor = ToInt16Bits(myFileVersionInfo.FileMinorPart)
                Build = ToInt16Bits(myFileVersionInfo.FileBuildPart)
                PrivatePart = ToInt16Bits(myFileVersionInfo.FilePrivatePart)

            Catch ex As Exception
                Major = 0
                Minor = 0
                Build = 0
                PrivatePart = 0
            End Try

        End Sub

        ''' <summary>
        ''' The public entry for COM callers, since FileVersion is private; the four parts come back
        ''' through the ByRef arguments in one call.
        ''' </summary>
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

                ' Works like FileVersion but reads the product version parts, which can differ
                ' from the file version parts of the same file.
                Major = ToInt16Bits(myFileVersionInfo.ProductMajorPart)
                Minor = ToInt16Bits(myFileVersionInfo.ProductMinorPart)
                Build = ToInt16Bits(myFileVersionInfo.ProductBuildPart)
                PrivatePart = ToInt16Bits(myFileVersionInfo.ProductPrivatePart)

            Catch ex As Exception
                Major = 0
                Minor = 0
                Build = 0
                PrivatePart = 0
            End Try

        End Sub

        ''' <summary>
        ''' The COM entry for ProductVersion, returning its four parts through the ByRef arguments.
        ''' </summary>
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
