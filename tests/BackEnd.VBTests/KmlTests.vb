Imports dalnoNex.Library.KML
Imports dalnoNex.Xml.KML
Imports Xunit

''' <summary>KML documents, built in memory (KmlDocument) or written as called (CKML).</summary>
Public Class KmlTests

    Private ReadOnly _File As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".kml")

    Private Function Load(ByRef names As System.Xml.XmlNamespaceManager) As System.Xml.XmlDocument
        Dim document As New System.Xml.XmlDocument
        document.Load(_File)
        names = New System.Xml.XmlNamespaceManager(document.NameTable)
        names.AddNamespace("k", "http://earth.google.com/kml/2.2")
        Return document
    End Function

    <Fact>
    Public Sub KmlDocumentWritesAFolderWithStyledPointsAndALine()
        Dim kml As New KmlDocument
        kml.Start(_File, "Boreholes")
        kml.AddPoint(51.5, -0.12, 12.5, "BH1", RGB(255, 255, 0), "Clay" & vbNewLine & "Chalk", "", RGB(255, 0, 0))
        kml.AddPoint(51.6, -0.13, pvsLabelName:="BH2")
        kml.AddLine("Section", "", RGB(0, 0, 255), 3, {New CLatLongElev(51.5, -0.12), New CLatLongElev(51, 30, 36, 0, -7, -12)})
        kml.ToKml()

        Dim names As System.Xml.XmlNamespaceManager = Nothing
        Dim document As System.Xml.XmlDocument = Load(names)
        Dim placemarks As System.Xml.XmlNodeList = document.SelectNodes("/k:kml/k:Document/k:Folder[k:name='Boreholes']/k:Placemark", names)
        Assert.Equal(3, placemarks.Count)

        Dim bh1 As System.Xml.XmlNode = placemarks(0)
        Assert.Equal("-0.12,51.5,12.5", bh1.SelectSingleNode("k:Point/k:coordinates", names).InnerText)
        Assert.Equal("Clay<br>Chalk", bh1("description").InnerText)
        Dim map As String = bh1("styleUrl").InnerText.Substring(1)
        Dim normal As String = document.SelectSingleNode("//k:StyleMap[@id='" & map & "']/k:Pair[k:key='normal']/k:styleUrl", names).InnerText.Substring(1)
        Dim style As System.Xml.XmlNode = document.SelectSingleNode("//k:Style[@id='" & normal & "']", names)
        Assert.Equal("ff0000ff", style.SelectSingleNode("k:IconStyle/k:color", names).InnerText)
        Assert.Equal("ff00ffff", style.SelectSingleNode("k:LabelStyle/k:color", names).InnerText)

        Assert.Equal("-0.13,51.6", placemarks(1).SelectSingleNode("k:Point/k:coordinates", names).InnerText)
        Assert.Null(placemarks(1)("styleUrl"))

        Assert.Equal("-0.12,51.5 -0.12,51.51", placemarks(2).SelectSingleNode("k:LineString/k:coordinates", names).InnerText)
        Dim lineStyle As String = placemarks(2)("styleUrl").InnerText.Substring(1)
        Assert.Equal("ffff0000", document.SelectSingleNode("//k:Style[@id='" & lineStyle & "']/k:LineStyle/k:color", names).InnerText)
    End Sub

    <Fact>
    Public Sub AddFolderNestsUnderAParentFolderAndRefusesAMissingOne()
        Dim kml As New KmlDocument
        kml.Start(_File, "Site")
        kml.AddFolder("Boreholes", "Site")
        kml.AddPoint(51.5, -0.12)
        Dim failure As Exception = Assert.Throws(Of Exception)(Sub() kml.AddFolder("Trial pits", "Nowhere"))
        Assert.Contains("Nowhere not found", failure.Message)
        kml.AddPoint(51.6, -0.13)
        kml.ToKml()

        Dim names As System.Xml.XmlNamespaceManager = Nothing
        Assert.Equal(2, Load(names).SelectNodes("//k:Folder[k:name='Site']/k:Folder[k:name='Boreholes']/k:Placemark", names).Count)
    End Sub

    <Fact>
    Public Sub ScreenOverlayIsWrittenWithItsRotation()
        Dim kml As New KmlDocument
        kml.Start(_File, "Site")
        kml.AddScreenOverlay("Legend", "", "legend.png", 0, "fraction", 1, "fraction", 0, "fraction", 1, "fraction", pvdRotation:=30)
        kml.ToKml()

        Dim names As System.Xml.XmlNamespaceManager = Nothing
        Assert.Equal("30", Load(names).SelectSingleNode("//k:ScreenOverlay/k:rotation", names).InnerText)
    End Sub

    <Fact>
    Public Sub CkmlWritesElementsInCallOrder()
        Dim kml As New CKML(_File, "Sites")
        kml.LookAtAdd(-0.12, 51.5, pvlRange:=500)
        kml.PlacemarkAdd("BH1", -0.12, 51.5, 12.5, "Clay")
        kml.FolderStart("Inner")
        kml.PlacemarkAdd("BH2", -0.13, 51.6)
        kml.FolderEnd()
        kml.Close()

        Dim names As System.Xml.XmlNamespaceManager = Nothing
        Dim document As System.Xml.XmlDocument = Load(names)
        Assert.Equal("500", document.SelectSingleNode("/k:kml/k:Folder/k:LookAt/k:range", names).InnerText)
        Assert.Equal("-0.12,51.5,12.5", document.SelectSingleNode("/k:kml/k:Folder/k:Placemark[k:name='BH1']/k:Point/k:coordinates", names).InnerText)
        Assert.Equal("-0.13,51.6,0", document.SelectSingleNode("/k:kml/k:Folder/k:Folder[k:name='Inner']/k:Placemark/k:Point/k:coordinates", names).InnerText)
    End Sub

End Class
