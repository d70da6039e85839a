Imports belleLia.Now.Licensing
Imports Bentley.SelectServer.ManagedClient
Imports dalnoNex.Library.AD
Imports dalnoNex.Library.File
Imports dalnoNex.Library.KML
Imports dalnoNex.Library.Settings
Imports dalnoNex.Library.TextFile
Imports dalnoNex.Library.UUID
Imports dalnoNex.Xml.KML

''' <summary>
''' 024: the licence agent (refused by the licensing stand-in), the user's directory properties, a
''' file's version, a KML document with a folder, points and a line, a user setting saved and
''' read back, a text file written and read, a GUID. Files go to the folder given (default: a
''' temporary folder).
''' </summary>
Public Class Part024

    Public Shared Function Run(ByVal args() As String) As Integer
        Dim folder As String = If(args.Length > 0, args(0), IO.Path.Combine(IO.Path.GetTempPath(), "part024"))
        IO.Directory.CreateDirectory(folder)

        ' Licence start, information and a feature.
        Dim agent As New CLicenseAgent
        Dim status As Integer = agent.StartDesktopLicense(1000, "10.0", "", IntPtr.Zero)
        Console.WriteLine("Licence: {0} (status {1}), type {2}, organisation '{3}', user '{4}', days until disabled {5}",
                          CType(status, LicenseStatus), status, agent.GetLicenseType(1000, "10.0", ""),
                          agent.GetOrganizationName(1000, "10.0", ""), agent.GetUserName(1000, "10.0", ""), agent.GetDaysUntilDisabled(1000, ""))
        Console.WriteLine("Feature start: code {0}", agent.StartFeature(cGUID.GetGUID()))
        agent.EndFeature()
        agent.StopDesktopLicense()
        Dim events As New CEventManager
        AddHandler events.ccLogon, Sub() Console.WriteLine("Desktop client: user signed in")
        Console.WriteLine("Desktop client events: listening (no user signs in here)")

        ' Directory look-ups.
        Dim directory As New CActiveDirectory
        For Each name As String In {CActiveDirectory.gs_AD_UserProperty_user, CActiveDirectory.gs_AD_UserProperty_computer,
                                    CActiveDirectory.gs_AD_UserProperty_domain, CActiveDirectory.gs_AD_UserProperty_department}
            Console.WriteLine("Directory {0}: '{1}'", name, directory.UserProperty(name))
        Next

        ' This library's file version (permissions: below, on the text file); a GUID.
        Dim major, minor, build, privatePart As Int16
        Dim library As String = GetType(CFileVersion).Assembly.Location
        Call New CFileVersion().FileVersionCOM(library, major, minor, build, privatePart)
        Console.WriteLine("File version of {0}: {1}.{2}.{3}.{4}", IO.Path.GetFileName(library), major, minor, build, privatePart)
        Console.WriteLine("GUID: " & cGUID.GetGUID())

        ' A KML document with a folder, two points and a line between them.
        Dim kmlFile As String = IO.Path.Combine(folder, "boreholes.kml")
        Dim kml As New KmlDocument
        kml.Start(kmlFile, "Boreholes")
        kml.AddPoint(51.5007, -0.1246, 12.5, "BH1", RGB(255, 255, 0), "Clay to 4 m" & vbNewLine & "Chalk below", "", RGB(255, 0, 0))
        kml.AddPoint(51.5033, -0.1195, pvsLabelName:="BH2")
        Dim line() As CLatLongElev = {New CLatLongElev(51.5007, -0.1246, 12.5), New CLatLongElev(51, 30, 11.9, 0, -7, -10.2)}
        kml.AddLine("Section A", "BH1 to BH2", RGB(0, 0, 255), 3, line)
        kml.ToKml()
        Dim document As New System.Xml.XmlDocument
        document.Load(kmlFile)
        Dim names As New System.Xml.XmlNamespaceManager(document.NameTable)
        names.AddNamespace("k", "http://earth.google.com/kml/2.2")
        Console.WriteLine("KML written to " & kmlFile)
        For Each placemark As System.Xml.XmlNode In document.SelectNodes("//k:Folder/k:Placemark", names)
            Console.WriteLine("  {0}: {1}", placemark("name").InnerText, placemark.SelectSingleNode(".//k:coordinates", names).InnerText)
        Next

        ' A column width saved as the user's setting and read back from the file.
        Dim settingsFile As String = IO.Path.Combine(folder, "settings.xml")
        Dim user As String = Environment.UserName
        Dim settings As New UserSettings
        settings.Load(settingsFile)
        settings.ColumnSettingValueByName(user, "Boreholes", "Depth", "width") = "120"
        settings.Save()
        Dim reloaded As New UserSettings
        reloaded.Load(settingsFile)
        Console.WriteLine("Setting saved to {0}, read back: Boreholes.Depth width = {1}", settingsFile, reloaded.ColumnSettingValueByName(user, "Boreholes", "Depth", "width"))

        ' A plain text file and a UTF-8 one, read back line by line.
        Dim plainFile As String = IO.Path.Combine(folder, "plain.txt")
        Dim plain As New CTextFile(plainFile)
        plain.Write("' borehole list")
        plain.Write("BH1")
        plain.Write("")
        plain.Write("BH2")
        plain.Close()
        Call New CFilePermissions().SetPermissionsEveryoneFullControl(plainFile)
        Dim utf8File As String = IO.Path.Combine(folder, "utf8.txt")
        Dim utf8 As New CTextFileUTF8
        utf8.Create(utf8File)
        utf8.WriteLine("Höhe 12,5 m – Tonstein")
        utf8.FileClose()
        For Each file As String In {plainFile, utf8File}
            Dim reader As New CTextFileUTF8
            reader.FileRead(file)
            Console.WriteLine("{0}: {1} lines", IO.Path.GetFileName(file), reader.NumberOfDataLines)
            For i As Integer = 1 To reader.NumberOfDataLines
                Console.WriteLine("  " & reader(i))
            Next
        Next
        Return 0
    End Function

End Class
