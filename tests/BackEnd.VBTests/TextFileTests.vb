Imports dalnoNex.Library.TextFile
Imports Xunit

''' <summary>Plain and UTF-8 text files.</summary>
Public Class TextFileTests

    Private ReadOnly _File As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")

    <Fact>
    Public Sub PlainAndUtf8FilesAreReadBackWithoutBlankLines()
        Dim plain As New CTextFile(_File)
        plain.Write("BH1   ")
        plain.Write("")
        plain.Write("BH2")
        plain.Close()
        Dim reader As New CTextFileUTF8
        reader.FileRead(_File)
        Assert.Equal(2, reader.NumberOfDataLines)
        Assert.Equal("BH1", reader(1))
        Assert.Equal("BH2", reader(2))

        Dim utf8 As New CTextFileUTF8
        utf8.Create(_File)
        utf8.WriteLine("' comment")
        utf8.WriteLine("")
        utf8.WriteLine("  Höhe – 12,5 m")
        utf8.FileClose()
        Dim lines As New CTextFileUTF8(_File)
        Assert.Equal("Höhe – 12,5 m", lines.NextLine())
        Assert.True(lines.EOF)
        lines.FileClose()
    End Sub

    <Fact>
    Public Sub ConcatenatingLinesStopsAtTheEndOfTheFile()
        IO.File.WriteAllLines(_File, {"BH1", "BH2"})
        Dim lines As New CTextFileUTF8(_File)
        Assert.Equal(";BH1;BH2", lines.ConcatenateLineInputFnS(";"))
        lines.FileClose()
    End Sub

    <Fact>
    Public Sub AMissingFileCannotBeReadOrAppended()
        Dim reader As New CTextFileUTF8
        Assert.StartsWith("Error in FileOpen:", Assert.Throws(Of Exception)(Function() reader.FileOpen(_File)).Message)
        Assert.StartsWith("Error in FileRead:", Assert.Throws(Of Exception)(Function() reader.FileRead(_File)).Message)
        Assert.Contains("not found", Assert.Throws(Of Exception)(Function() reader.OpenForAppend(_File)).Message)
    End Sub

End Class
