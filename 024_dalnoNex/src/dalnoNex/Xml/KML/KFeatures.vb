Imports System.Collections.Generic
Imports dalnoNex.Xml.TextWriter

Namespace dalnoNex.Xml.KML
''' <summary>
''' A named feature of a document or folder: name and description are written first.
''' </summary>
Public MustInherit Class KFeature
    Inherits IKML

    Public Property name As String = ""
    Public Property description As String = ""

    Protected Sub FeatureStart(ByVal proXmlTextWriter As CXmlTextWriter, ByVal pvsElement As String)
        proXmlTextWriter.ElementStart(pvsElement)
        proXmlTextWriter.ElementString("name", name)
        If description <> "" Then
            proXmlTextWriter.ElementString("description", description)
        End If
    End Sub

End Class

''' <summary>
''' The features of a document or folder, in the order added; found by name.
''' </summary>
Public Class KFeatures

    Private ReadOnly _Items As New List(Of KFeature)

    Public Sub Add(ByVal pvcFeature As KFeature)
        _Items.Add(pvcFeature)
    End Sub

    Public Function Exists(ByVal pvsName As String) As Boolean
        Return _Items.Exists(Function(f) f.name = pvsName)
    End Function

    Default Public ReadOnly Property Item(ByVal pvsName As String) As KFeature
        Get
            Return _Items.Find(Function(f) f.name = pvsName)
        End Get
    End Property

    Public Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        For Each vcFeature As KFeature In _Items
            vcFeature.ToKml(proXmlTextWriter)
        Next
    End Sub

End Class

''' <summary>
''' A whole KML file: styles, style maps and features, written to the file named in New.
''' </summary>
Public Class KDocument

    Private ReadOnly _XmlFileName As String
    Public ReadOnly Property Features As New KFeatures
    Public ReadOnly Property Styles As New List(Of IKML)
    Public ReadOnly Property StyleMaps As New List(Of IKML)

    Public Sub New()
    End Sub

    Public Sub New(ByVal pvsXmlFileName As String)
        _XmlFileName = pvsXmlFileName
    End Sub

    Public Sub ToKml()
        Dim voWriter As New CXmlTextWriter(_XmlFileName)
        Try
            voWriter.DocumentStart()
            voWriter.ElementStartNS("kml", "http://earth.google.com/kml/2.2")
            voWriter.ElementStart("Document")
            For Each vcStyle As IKML In Styles
                vcStyle.ToKml(voWriter)
            Next
            For Each vcStyleMap As IKML In StyleMaps
                vcStyleMap.ToKml(voWriter)
            Next
            Features.ToKml(voWriter)
            voWriter.ElementEnd()
            voWriter.ElementEnd()
            voWriter.DocumentEnd()
        Finally
            voWriter.Close()
        End Try
    End Sub

End Class

Public Class KFolder
    Inherits KFeature

    Public ReadOnly Property Features As New KFeatures

    Public Sub New()
    End Sub

    Public Sub New(ByVal pvsName As String)
        name = pvsName
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        FeatureStart(proXmlTextWriter, "Folder")
        Features.ToKml(proXmlTextWriter)
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

Public Class KPlacemark
    Inherits KFeature

    Public Property styleUrl As String = ""
    Public Property Geometry As KGeometry

    Public Sub New(ByVal pvsName As String, ByVal pvcGeometry As KGeometry, ByVal pvsDescription As String, ByVal pvsStyleUrl As String)
        name = pvsName
        Geometry = pvcGeometry
        description = pvsDescription
        styleUrl = pvsStyleUrl
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        FeatureStart(proXmlTextWriter, "Placemark")
        If styleUrl <> "" Then
            proXmlTextWriter.ElementString("styleUrl", styleUrl)
        End If
        Geometry.ToKml(proXmlTextWriter)
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

Public Class KGroundOverlay
    Inherits KFeature

    Private ReadOnly _Icon As KIcon
    Private ReadOnly _LatLonBox As KLatLonBox

    Public Sub New(ByVal pvsName As String, ByVal pvsDescription As String, ByVal pvcIcon As KIcon, ByVal pvcLatLonBox As KLatLonBox)
        name = pvsName
        description = pvsDescription
        _Icon = pvcIcon
        _LatLonBox = pvcLatLonBox
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        FeatureStart(proXmlTextWriter, "GroundOverlay")
        _Icon.ToKml(proXmlTextWriter)
        _LatLonBox.ToKml(proXmlTextWriter)
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

Public Class KScreenOverlay
    Inherits KFeature

    Private ReadOnly _Icon As KIcon
    Private ReadOnly _OverlayXY, _ScreenXY, _RotationXY, _SizeXY As KVec2
    Private ReadOnly _Rotation As Double

    Public Sub New(ByVal pvsName As String, ByVal pvsDescription As String, ByVal pvcIcon As KIcon, _
                   ByVal pvcOverlayXY As KVec2, ByVal pvcScreenXY As KVec2, ByVal pvcRotationXY As KVec2, ByVal pvcSizeXY As KVec2, _
                   ByVal pvdRotation As Double)
        name = pvsName
        description = pvsDescription
        _Icon = pvcIcon
        _OverlayXY = pvcOverlayXY
        _ScreenXY = pvcScreenXY
        _RotationXY = pvcRotationXY
        _SizeXY = pvcSizeXY
        _Rotation = pvdRotation
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        FeatureStart(proXmlTextWriter, "ScreenOverlay")
        _Icon.ToKml(proXmlTextWriter)
        _OverlayXY.ToKml(proXmlTextWriter, "overlayXY")
        _ScreenXY.ToKml(proXmlTextWriter, "screenXY")
        _RotationXY.ToKml(proXmlTextWriter, "rotationXY")
        _SizeXY.ToKml(proXmlTextWriter, "size")
        proXmlTextWriter.ElementString("rotation", KmlNumber(_Rotation))
        proXmlTextWriter.ElementEnd()
    End Sub

End Class
End Namespace
