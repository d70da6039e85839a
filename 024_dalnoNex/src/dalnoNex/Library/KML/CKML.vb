' Writes a KML file as a stream through a CXmlTextWriter, with nothing held in memory by this
' class. A file constructor opens the document and the kml root element, and optionally a named
' Folder. The Folder, LookAt, Placemark, Point and styleUrl methods then write elements at the
' writer's current position, so the output nests exactly in the order the methods are called.
' Close ends one open element, then the document, then the writer. The AltitudeModeEnum, its
' string conversion and the CDATA helper are shared. Failures in each method are rethrown as a
' plain Exception whose message starts with the member name.
Imports System.Text
Imports System.Runtime.InteropServices

Imports dalnoNex.Xml.TextWriter
Imports dalnoNex.Xml.KML

Namespace dalnoNex.Library.KML
''' <summary>
''' AutoDual exposes the class members to COM clients through a generated dual interface, as well as
''' to .NET callers.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class CKML

#Region " Enums "

    ''' <summary>
    ''' AltitudeModeToString turns each value into a string spelled exactly like the member name.
    ''' </summary>
    Public Enum AltitudeModeEnum
        clampToGround
        relativeToGround
        absolute
    End Enum

#End Region

#Region " Constructors "

    ''' <summary>
    ''' This constructor leaves oXmlTextWriter as Nothing. Only the two file constructors create the
    ''' writer, so the writing methods, XmlFileName and Close need an instance built with a file
    ''' name.
    ''' </summary>
    Public Sub New()
        Try
        Catch ex As Exception
            Throw New Exception("Error in CKML constructor() :" & ex.Message)
        End Try
    End Sub

    Public Sub New(ByVal pvsXmlFileName As String)
        Me.New()
        Try
            ' The writer is created here and kept until Close, so one CKML instance writes exactly
            ' one file.
            oXmlTextWriter = New CXmlTextWriter(pvsXmlFileName)

            oXmlTextWriter.DocumentStart()
            ' The kml root stays open for the life of the instance. With this constructor it is
            ' the element that Close's single ElementEnd ends.
            oXmlTextWriter.ElementStartNS("kml", "http://earth.google.com/kml/2.2")
        Catch ex As Exception
            Throw New Exception("Error in CKML constructor(file) :" & ex.Message)
        End Try
    End Sub

    Public Sub New(ByVal pvsXmlFileName As String, ByVal pvsFolderName As String)
        Me.New()
        Try
            oXmlTextWriter = New CXmlTextWriter(pvsXmlFileName)

            oXmlTextWriter.DocumentStart()
            oXmlTextWriter.ElementStartNS("kml", "http://earth.google.com/kml/2.2")

            ' The Folder opened here stays open, so later writes land inside it. Close's single
            ' ElementEnd ends this Folder, not the kml root, before DocumentEnd runs.
            oXmlTextWriter.ElementStart("Folder")
            oXmlTextWriter.ElementString("name", pvsFolderName)
        Catch ex As Exception
            Throw New Exception("Error in CKML constructor(file,folder) :" & ex.Message)
        End Try
    End Sub

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Class to write text.
    ''' </summary>
    Private oXmlTextWriter As CXmlTextWriter

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Get the altitude mode string to send to GoogleEarth
    ''' </summary>
    Friend Shared Function AltitudeModeToString(ByVal pveAltitudeMode As AltitudeModeEnum) As String
        Try
            ' Case Else is only reached by a value cast from an integer outside the three members,
            ' such as CType(5, AltitudeModeEnum).
            Select Case pveAltitudeMode
                Case AltitudeModeEnum.absolute
                    Return "absolute"
                Case AltitudeModeEnum.clampToGround
                    Return "clampToGround"
                Case AltitudeModeEnum.relativeToGround
                    Return "relativeToGround"
                Case Else
                    Throw New ArgumentException("Unknown Altitude Mode", "pveAltitudeMode")
            End Select
        Catch ex As Exception
            ' The ArgumentException from Case Else is caught here too, so callers receive a plain
            ' Exception with this prefix and the original message.
            Throw New Exception("Error in AltitudeModeToString :" & ex.Message)
        End Try
    End Function 'AltitudeModeToString

#End Region

#Region " Public Methods "

#Region " Properties "

    ''' <summary>
    ''' Get the path to the KML file.
    ''' </summary>
    Public ReadOnly Property XmlFileName() As String
        Get
            ' Reads through the writer, so it fails on an instance built without a file name.
            Return oXmlTextWriter.XmlFileName
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Add Coding for CDATA
    ''' </summary>
    ''' <param name="pvsString">String to be formatted into CDATA</param>
    ''' <returns>The formatted CDATA string</returns>
    Public Shared Function CDATA(ByVal pvsString As String) As String
        Try
            ' The capacity is 12 more than the input, which covers the 9 characters of the opening
            ' marker and the 3 of the closing one. For example, "abc" gives capacity 15 and the
            ' 15-character result <![CDATA[abc]]>. A Nothing input fails on .Length and is
            ' rethrown below.
            Dim voStringBuilder As New StringBuilder(pvsString.Length + 12)
            voStringBuilder.Append("<![CDATA[")
            voStringBuilder.Append(pvsString)
            voStringBuilder.Append("]]>")
            ' The input is copied between the markers without any escaping.
            CDATA = voStringBuilder.ToString
        Catch ex As Exception
            Throw New Exception("Error in CDATA :" & ex.Message)
        End Try
    End Function 'CDATA

    ''' <summary>
    ''' Create a new folder for child placemarkes.
    ''' </summary>
    Public Sub FolderStart(ByVal pvsFolderName As String)
        Try
            ' The Folder is left open so that later placemarks are written inside it. Each call
            ' needs a matching FolderEnd before Close.
            oXmlTextWriter.ElementStart("Folder")
            oXmlTextWriter.ElementString("name", pvsFolderName)
        Catch ex As Exception
            Throw New Exception("Error in FolderStart :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' End the current folder.
    ''' </summary>
    Public Sub FolderEnd()
        Try
            ' Ends whichever element the writer opened most recently, so an unpaired call can
            ' close the kml root itself.
            oXmlTextWriter.ElementEnd()
        Catch ex As Exception
            Throw New Exception("Error in FolderEnd :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Create a new LookAt element.
    ''' </summary>
    Public Sub LookAtAdd(ByVal pvdLongitude As Double, ByVal pvdLatitude As Double, _
                         Optional ByVal pvlAltitudeMeters As Int64 = 0, _
                         Optional ByVal pvlRange As Int64 = 0, _
                         Optional ByVal pvdTilt As Double = 0, _
                         Optional ByVal pvdHeading As Double = 0, _
                         Optional ByVal pveAltitudeMode As String = "clampToGround")
        Try
            ' The altitude mode is passed on as a raw string and is not checked against
            ' AltitudeModeEnum.
            Dim voLookAt As New KLookAt(pvdLongitude, _
                                        pvdLatitude, _
                                        pvlAltitudeMeters, _
                                        pvlRange, _
                                        pvdTilt, _
                                        pvdHeading, _
                                        pveAltitudeMode)

            Call voLookAt.ToKml(oXmlTextWriter)

        Catch ex As Exception
            Throw New Exception("Error in LookAtAdd :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Create a new Placemark.
    ''' </summary>
    Public Sub PlacemarkAdd( _
            ByVal pvsPointName As String, _
            ByVal pvdLongitude As Double, _
            ByVal pvdLatitude As Double, _
            Optional ByVal pvdAltitudeMeters As Double = 0, _
            Optional ByVal pvsDescription As String = "")
        Try
            Dim vcPoint As KGeometry
            ' Coordinates are always marked with hemisphere letters "E" and "N". The signs of the
            ' longitude and latitude are passed on as given.
            Dim vcKCoordinates As New KCoordinates(pvdLongitude, _
                                                   pvdLatitude, _
                                                   pvdAltitudeMeters, _
                                                   "E", _
                                                   "N")
            vcPoint = New KPoint(vcKCoordinates)

            ' The last argument is an empty style URL, so placemarks written here carry no style
            ' reference.
            Dim voPlacemark As New KPlacemark(pvsPointName, _
                                              vcPoint, _
                                              pvsDescription, _
                                              "")

            Call voPlacemark.ToKml(oXmlTextWriter)

        Catch ex As Exception
            Throw New Exception("Error in PlacemarkAdd :" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Write a point.
    ''' </summary>
    ''' <param name="pvdLongitude">Longitude</param>
    ''' <param name="pvdLatitude">Latitude</param>
    ''' <param name="pvlAltitudeMeters">Altitude</param>
    Public Sub PointAdd( _
            ByVal pvdLongitude As Double, _
            ByVal pvdLatitude As Double, _
            Optional ByVal pvlAltitudeMeters As Int64 = 0)
        Try
            Dim vcCoordinates As New KCoordinates(pvdLongitude, _
                                                  pvdLatitude, _
                                                  pvlAltitudeMeters, _
                                                  "E", _
                                                  "N")

            Dim voPoint As New KPoint(vcCoordinates)

            ' Writes a bare Point, not wrapped in a Placemark, at the writer's current position.
            Call voPoint.ToKml(oXmlTextWriter)

        Catch ex As Exception
            Throw New Exception("Error in PointAdd :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Write the style to the KML file.
    ''' </summary>
    Public Sub StyleUrlAdd(ByVal pvsStyleUrl As String)
        Try
            ' The element is written wherever the writer currently is, so call this while the
            ' intended parent element is still open.
            oXmlTextWriter.ElementString("styleUrl", pvsStyleUrl)
        Catch ex As Exception
            Throw New Exception("Error in StyleUrlAdd :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Close the XML Stream and release access to the file.
    ''' </summary>
    Public Sub Close()
        ' Exactly one element is ended before DocumentEnd. Any folders opened with FolderStart
        ' must already be closed with FolderEnd, so that this call ends the root element or the
        ' constructor's Folder.
        Try
            'Close the open element
            oXmlTextWriter.ElementEnd()

            'Write the end of the document
            oXmlTextWriter.DocumentEnd()

            oXmlTextWriter.Close()
        Catch ex As Exception
            Throw New Exception("Error in Close :" & ex.Message)
        End Try
    End Sub

#End Region

#End Region

End Class
End Namespace
