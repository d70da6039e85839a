Imports System.Collections.Generic
Imports dalnoNex.Xml.TextWriter

Namespace dalnoNex.Xml.KML
''' <summary>
''' One KML position, longitude first. "W" and "S" hemispheres make the value negative; an
''' elevation of -909090 means none and is not written.
''' </summary>
Public Class KCoordinates

    Public ReadOnly Property Longitude As Double
    Public ReadOnly Property Latitude As Double
    Public ReadOnly Property Elevation As Double

    Public Sub New(ByVal pvdLongitude As Double, ByVal pvdLatitude As Double, ByVal pvdElevation As Double, _
                   ByVal pvsLongitudeHemisphere As String, ByVal pvsLatitudeHemisphere As String)
        Longitude = If(pvsLongitudeHemisphere.ToUpper = "W", -pvdLongitude, pvdLongitude)
        Latitude = If(pvsLatitudeHemisphere.ToUpper = "S", -pvdLatitude, pvdLatitude)
        Elevation = pvdElevation
    End Sub

    Public Overrides Function ToString() As String
        Dim vsText As String = IKML.KmlNumber(Longitude) & "," & IKML.KmlNumber(Latitude)
        If Elevation <> -909090 Then
            vsText &= "," & IKML.KmlNumber(Elevation)
        End If
        Return vsText
    End Function

End Class

Public MustInherit Class KGeometry
    Inherits IKML

    Public Property altitudeMode As String = ""

    Protected Sub GeometryWrite(ByVal proXmlTextWriter As CXmlTextWriter, ByVal pvsElement As String, ByVal pvsCoordinates As String)
        proXmlTextWriter.ElementStart(pvsElement)
        If altitudeMode <> "" Then
            proXmlTextWriter.ElementString("altitudeMode", altitudeMode)
        End If
        proXmlTextWriter.ElementString("coordinates", pvsCoordinates)
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

Public Class KPoint
    Inherits KGeometry

    Public ReadOnly Property Coordinates As KCoordinates

    Public Sub New(ByVal pvcCoordinates As KCoordinates)
        Coordinates = pvcCoordinates
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        GeometryWrite(proXmlTextWriter, "Point", Coordinates.ToString)
    End Sub

End Class

Public Class KLineString
    Inherits KGeometry

    Private ReadOnly _Points As New List(Of KPoint)

    Public Sub Add(ByVal pvcPoint As KPoint)
        _Points.Add(pvcPoint)
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        GeometryWrite(proXmlTextWriter, "LineString", String.Join(" ", _Points.ConvertAll(Function(p) p.Coordinates.ToString)))
    End Sub

End Class

Public Class KLookAt
    Inherits IKML

    Private ReadOnly _Longitude, _Latitude, _Tilt, _Heading As Double
    Private ReadOnly _Altitude, _Range As Int64
    Private ReadOnly _AltitudeMode As String

    Public Sub New(ByVal pvdLongitude As Double, ByVal pvdLatitude As Double, ByVal pvlAltitude As Int64, ByVal pvlRange As Int64, _
                   ByVal pvdTilt As Double, ByVal pvdHeading As Double, ByVal pvsAltitudeMode As String)
        _Longitude = pvdLongitude
        _Latitude = pvdLatitude
        _Altitude = pvlAltitude
        _Range = pvlRange
        _Tilt = pvdTilt
        _Heading = pvdHeading
        _AltitudeMode = pvsAltitudeMode
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        proXmlTextWriter.ElementStart("LookAt")
        proXmlTextWriter.ElementString("longitude", KmlNumber(_Longitude))
        proXmlTextWriter.ElementString("latitude", KmlNumber(_Latitude))
        proXmlTextWriter.ElementString("altitude", _Altitude.ToString)
        proXmlTextWriter.ElementString("heading", KmlNumber(_Heading))
        proXmlTextWriter.ElementString("tilt", KmlNumber(_Tilt))
        proXmlTextWriter.ElementString("range", _Range.ToString)
        proXmlTextWriter.ElementString("altitudeMode", _AltitudeMode)
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

Public Class KIcon
    Inherits IKML

    Public Property href As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal pvsHref As String)
        href = pvsHref
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        proXmlTextWriter.ElementStart("Icon")
        proXmlTextWriter.ElementString("href", href)
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

Public Class KLatLonBox
    Inherits IKML

    Private ReadOnly _North, _South, _East, _West, _Rotation As Double

    Public Sub New(ByVal pvdNorth As Double, ByVal pvdSouth As Double, ByVal pvdEast As Double, ByVal pvdWest As Double, ByVal pvdRotation As Double)
        _North = pvdNorth
        _South = pvdSouth
        _East = pvdEast
        _West = pvdWest
        _Rotation = pvdRotation
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        proXmlTextWriter.ElementStart("LatLonBox")
        proXmlTextWriter.ElementString("north", KmlNumber(_North))
        proXmlTextWriter.ElementString("south", KmlNumber(_South))
        proXmlTextWriter.ElementString("east", KmlNumber(_East))
        proXmlTextWriter.ElementString("west", KmlNumber(_West))
        proXmlTextWriter.ElementString("rotation", KmlNumber(_Rotation))
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

''' <summary>
''' A screen point: x and y, each with its units (pixels, fraction or insetPixels).
''' </summary>
Public Class KVec2

    Private ReadOnly _X, _Y As Double
    Private ReadOnly _XUnits, _YUnits As String

    Public Sub New(ByVal pvdX As Double, ByVal pvsXUnits As String, ByVal pvdY As Double, ByVal pvsYUnits As String)
        _X = pvdX
        _XUnits = pvsXUnits
        _Y = pvdY
        _YUnits = pvsYUnits
    End Sub

    Public Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter, ByVal pvsElement As String)
        proXmlTextWriter.ElementStart(pvsElement)
        proXmlTextWriter.AttributeString("x", IKML.KmlNumber(_X))
        proXmlTextWriter.AttributeString("y", IKML.KmlNumber(_Y))
        proXmlTextWriter.AttributeString("xunits", _XUnits)
        proXmlTextWriter.AttributeString("yunits", _YUnits)
        proXmlTextWriter.ElementEnd()
    End Sub

End Class
End Namespace
