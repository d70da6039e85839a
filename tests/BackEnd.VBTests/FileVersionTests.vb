Imports dalnoNex.Library.File
Imports dalnoNex.Library.UUID
Imports Xunit

''' <summary>A file's version parts; GUIDs.</summary>
Public Class FileVersionTests

    <Fact>
    Public Sub FileVersionReadsTheVersionAndGivesZerosForAMissingFile()
        Dim major, minor, build, privatePart As Int16
        Dim versions As New CFileVersion
        versions.FileVersionCOM(GetType(CFileVersion).Assembly.Location, major, minor, build, privatePart)
        Assert.Equal(GetType(CFileVersion).Assembly.GetName().Version, New Version(major, minor, build, privatePart))

        versions.ProductVersionCOM(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N")), major, minor, build, privatePart)
        Assert.Equal(New Version(0, 0, 0, 0), New Version(major, minor, build, privatePart))
    End Sub

    <Fact>
    Public Sub GetGuidGivesANewGuidEachCall()
        Dim first As String = cGUID.GetGUID()
        Assert.Equal(36, first.Length)
        Assert.Equal(first, Guid.Parse(first).ToString())
        Assert.NotEqual(first, cGUID.GetGUID())
    End Sub

End Class
