Imports dalnoNex.Library.Settings
Imports Xunit

''' <summary>Per-user settings kept as an XML file.</summary>
Public Class UserSettingsTests

    Private ReadOnly _File As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")

    <Fact>
    Public Sub SettingsSavedAreReadBackEqual()
        Dim settings As New UserSettings
        settings.Load(_File)
        settings.ColumnSettingValueByName("ann", "Boreholes", "Depth", "width") = "120"
        settings.ColumnSettingValueByName("ann", "Boreholes", "Depth", "position") = "2"
        settings.ColumnSettingValueByName("bob", "Samples", "Id", "position") = "0"
        settings.Save()

        Dim reloaded As New UserSettings
        reloaded.Load(_File)
        Assert.Equal("120", reloaded.ColumnSettingValueByName("ann", "Boreholes", "Depth", "width"))
        Assert.Equal("2", reloaded.ColumnSettingValueByName("ann", "Boreholes", "Depth", "position"))
        Assert.Equal("0", reloaded.ColumnSettingValueByName("bob", "Samples", "Id", "position"))
        Assert.Equal("", reloaded.ColumnSettingValueByName("bob", "Samples", "Id", "width"))
    End Sub

    <Fact>
    Public Sub AMissingFileLoadsEmptyAndSaveCreatesIt()
        Dim settings As New UserSettings
        settings.Load(_File)
        Assert.Equal("", settings.ColumnSettingValueByName("ann", "Boreholes", "Depth", "width"))
        Assert.Equal("", settings.XmlRegistryValue("ann", "win_position", "Logs"))
        settings.Save()
        Assert.True(IO.File.Exists(_File))
    End Sub

    <Fact>
    Public Sub TextAfterTheRootIsCutOffAndWindowPositionsAreRead()
        IO.File.WriteAllText(_File, "<doc><belleLia_10_0><Registry><LOCAL_MACHINE/><ann><win_position><Logs>10,20,300,400</Logs></win_position>" &
                                    "<Views><Table name=""Boreholes""><Column name=""Depth"" width=""80""/></Table></Views></ann></Registry></belleLia_10_0></doc>ann>")
        Dim settings As New UserSettings
        settings.Load(_File)
        Assert.Equal("10,20,300,400", settings.XmlRegistryValue("ann", "win_position", "Logs"))
        Assert.Equal("80", settings.ColumnSettingValueByName("ann", "Boreholes", "Depth", "width"))
        Assert.EndsWith("</doc>", IO.File.ReadAllText(_File))
    End Sub

    <Fact>
    Public Sub AFileCutShortBeforeItsRootClosesIsLeftAsItIs()
        Dim cutShort As String = "<doc><belleLia_10_0><Registry><ann><win_position><Logs>10,20,300,400</Logs>"
        IO.File.WriteAllText(_File, cutShort)
        Dim settings As New UserSettings
        settings.Load(_File)
        Assert.Equal(cutShort, IO.File.ReadAllText(_File))
    End Sub

    <Fact>
    Public Sub ClearingTheLastColumnDropsItsTable()
        Dim settings As New UserSettings
        settings.Load(_File)
        settings.ColumnSettingValueByName("ann", "Boreholes", "Depth", "width") = "120"
        settings.ColumnSettingValueByName("ann", "Boreholes", "Depth", "width") = ""
        settings.Save()
        Assert.DoesNotContain("Boreholes", IO.File.ReadAllText(_File))
    End Sub

End Class
