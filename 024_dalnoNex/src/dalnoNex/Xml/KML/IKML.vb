Imports System.Globalization
Imports dalnoNex.Xml.TextWriter

Namespace dalnoNex.Xml.KML
''' <summary>
''' Base of the KML elements: each writes itself, and what it holds, through ToKml.
''' </summary>
Public MustInherit Class IKML

    Public MustOverride Sub ToKml(ByVal proXmlTextWriter As CXmlTextWriter)

    ''' <summary>
    ''' KML colour (aabbggrr, opaque) from a Windows colour value (&amp;HBBGGRR, as RGB() gives).
    ''' </summary>
    Public Shared Function KmlColorString(ByVal pvlColor As Integer) As String
        Return "ff" & (pvlColor And &HFFFFFF).ToString("x6")
    End Function

    Friend Shared Function KmlNumber(ByVal pvdValue As Double) As String
        Return pvdValue.ToString("R", CultureInfo.InvariantCulture)
    End Function

End Class
End Namespace
