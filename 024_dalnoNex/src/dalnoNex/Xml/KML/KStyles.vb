Imports dalnoNex.Xml.TextWriter

Namespace dalnoNex.Xml.KML
''' <summary>
''' A shared style (Style id=...) holding an icon style and/or a label style.
''' </summary>
Public Class KStyle
    Inherits IKML

    Private ReadOnly _Id As String
    Public Property IconStyle As KIconStyle
    Public Property LabelStyle As KLabelStyle

    Public Sub New(ByVal pvsId As String, ByVal pvcLabelStyle As KLabelStyle)
        _Id = pvsId
        LabelStyle = pvcLabelStyle
    End Sub

    Public Sub New(ByVal pvsId As String, ByVal pvcIconStyle As KIconStyle)
        _Id = pvsId
        IconStyle = pvcIconStyle
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        proXmlTextWriter.ElementStart("Style")
        proXmlTextWriter.AttributeString("id", _Id)
        If IconStyle IsNot Nothing Then IconStyle.ToKml(proXmlTextWriter)
        If LabelStyle IsNot Nothing Then LabelStyle.ToKml(proXmlTextWriter)
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

''' <summary>
''' Colour (a Windows colour value; -1 writes none, leaving the viewer's default) and scale.
''' </summary>
Public MustInherit Class KColorStyle
    Inherits IKML

    Private ReadOnly _Color As Integer = -1
    Private ReadOnly _Scale As Double = 1.0

    Protected Sub New()
    End Sub

    Protected Sub New(ByVal pviColor As Integer, ByVal pvdScale As Double)
        _Color = pviColor
        _Scale = pvdScale
    End Sub

    Protected Sub ColorStyleStart(ByVal proXmlTextWriter As CXmlTextWriter, ByVal pvsElement As String)
        proXmlTextWriter.ElementStart(pvsElement)
        If _Color <> -1 Then
            proXmlTextWriter.ElementString("color", KmlColorString(_Color))
        End If
        proXmlTextWriter.ElementString("scale", KmlNumber(_Scale))
    End Sub

End Class

Public Class KLabelStyle
    Inherits KColorStyle

    Public Sub New(ByVal pviColor As Integer, ByVal pvdScale As Double)
        MyBase.New(pviColor, pvdScale)
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        ColorStyleStart(proXmlTextWriter, "LabelStyle")
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

Public Class KIconStyle
    Inherits KColorStyle

    Public Property heading As Double
    Public Property Icon As KIcon

    Public Sub New()
    End Sub

    Public Sub New(ByVal pviColor As Integer, ByVal pvdScale As Double)
        MyBase.New(pviColor, pvdScale)
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        ColorStyleStart(proXmlTextWriter, "IconStyle")
        If heading <> 0 Then
            proXmlTextWriter.ElementString("heading", KmlNumber(heading))
        End If
        If Icon IsNot Nothing Then Icon.ToKml(proXmlTextWriter)
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

''' <summary>
''' A shared line style (Style id=... holding LineStyle); the colour is already a KML colour.
''' </summary>
Public Class KLineStyle
    Inherits IKML

    Private ReadOnly _Id, _Color As String
    Private ReadOnly _Width As Short

    Public Sub New(ByVal pvsId As String, ByVal pvsKmlColor As String, ByVal pviWidth As Short)
        _Id = pvsId
        _Color = pvsKmlColor
        _Width = pviWidth
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        proXmlTextWriter.ElementStart("Style")
        proXmlTextWriter.AttributeString("id", _Id)
        proXmlTextWriter.ElementStart("LineStyle")
        proXmlTextWriter.ElementString("color", _Color)
        proXmlTextWriter.ElementString("width", _Width.ToString)
        proXmlTextWriter.ElementEnd()
        proXmlTextWriter.ElementEnd()
    End Sub

End Class

''' <summary>
''' Pairs a normal and a highlight style url under one id.
''' </summary>
Public Class KStyleMap
    Inherits IKML

    Private ReadOnly _Id, _NormalUrl, _HighlightUrl As String

    Public Sub New(ByVal pvsId As String, ByVal pvsNormalStyleUrl As String, ByVal pvsHighlightStyleUrl As String)
        _Id = pvsId
        _NormalUrl = pvsNormalStyleUrl
        _HighlightUrl = pvsHighlightStyleUrl
    End Sub

    Public Overrides Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)
        proXmlTextWriter.ElementStart("StyleMap")
        proXmlTextWriter.AttributeString("id", _Id)
        For Each vsPair As String() In {New String() {"normal", _NormalUrl}, New String() {"highlight", _HighlightUrl}}
            proXmlTextWriter.ElementStart("Pair")
            proXmlTextWriter.ElementString("key", vsPair(0))
            proXmlTextWriter.ElementString("styleUrl", vsPair(1))
            proXmlTextWriter.ElementEnd()
        Next
        proXmlTextWriter.ElementEnd()
    End Sub

End Class
End Namespace
