' Builds a KML object model in memory and serializes it only when ToKml is called. Start creates
' the KDocument and fixes the altitude mode used for points. AddFolder attaches folders and makes
' the newest one the current target. AddGroundOverlay, AddLine and AddPoint append features to
' that current folder, while AddScreenOverlay appends to the document root. Line and point styles
' are registered in the document's shared Styles and StyleMaps collections, and placemarks refer
' to them by "#id". A private counter that advances on each read gives every point its own style
' ids.
Imports System.Runtime.InteropServices

Imports dalnoNex.Xml.KML

Namespace dalnoNex.Library.KML
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class KmlDocument

#Region " Private Members "

    ''' <summary>
    ''' Set by Start and applied only by AddPoint. AddLine takes its own altitude mode argument
    ''' instead.
    ''' </summary>
    Private _AltitudeMode As CKML.AltitudeModeEnum
    Private _Document As KDocument
    ''' <summary>
    ''' The feature collection that AddGroundOverlay, AddLine and AddPoint write into. It is
    ''' replaced by each AddFolder call.
    ''' </summary>
    Private _Folder As KFolder
    ''' <summary>
    ''' Used only to check whether a process named googleearth is running.
    ''' </summary>
    Private _MCP As dalnoNex.Utilities.MCP.CProcess
    ''' <summary>
    ''' Starts at 0. It is read only through the StyleIndex property, which increments it before
    ''' returning it.
    ''' </summary>
    Private _StyleIndex As Integer

#End Region

#Region " Public Methods "

#Region " Properties "

    Public ReadOnly Property IsGoogleEarthInstalled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsGoogleEarthRunning() As Boolean
        Get
            ' Asks the process helper about the literal process name "googleearth".
            Return _MCP.IsRunning("googleearth")
        End Get
    End Property

    Private ReadOnly Property StyleIndex() As Integer
        Get
            ' Reading the property changes state. The first read returns 1 and the second returns
            ' 2, so any extra read, even from a watch window, skips an id.
            _StyleIndex += 1
            Return _StyleIndex
        End Get
    End Property

#End Region

#Region " Methods "

    Public Sub New()
        Try
            ' These are placeholder objects. Start replaces _Document, and the KFolder made here
            ' is never added to _Document; it is only replaced by AddFolder.
            _Document = New KDocument
            _Folder = New KFolder
            _MCP = New dalnoNex.Utilities.MCP.CProcess
            _StyleIndex = 0
        Catch ex As Exception
            Throw New Exception("Error in KmlDocument constructor() :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Start the KML document
    ''' </summary>
    ''' <param name="pvsXmlFileName">Full path to KML file</param>
    ''' <param name="pvsFolderName">Folder to create new features</param>
    Public Sub Start( _
        ByVal pvsXmlFileName As String, _
        Optional ByVal pvsFolderName As String = "", _
        Optional ByVal pveAltitudeMode As CKML.AltitudeModeEnum = CKML.AltitudeModeEnum.clampToGround)
        Try
            _AltitudeMode = pveAltitudeMode
            ' A fresh KDocument replaces any earlier one, which discards styles and features added
            ' before this call. _Folder is not reset unless a folder name is given.
            _Document = New KDocument(pvsXmlFileName)
            If pvsFolderName <> "" Then
                ' The new folder becomes the current target, so features added after Start go into
                ' it.
                Call AddFolder(pvsFolderName)
            End If
        Catch ex As Exception
            Throw New Exception("Error in Start :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Create a new folder for child feeatures.
    ''' </summary>
    ''' <param name="pvsFolderName">Name of folder</param>
    ''' <param name="pvsParentName">Name of parent folder if folder is to be nested.</param>
    Public Sub AddFolder(ByVal pvsFolderName As String, Optional ByVal pvsParentName As String = "")
        Try
            Dim vcNewFolder As New KFolder(pvsFolderName)
            ' With no parent name, the folder goes at the document root. A parent is looked up by
            ' name in _Document.Features only and must be a KFolder, otherwise an
            ' ArgumentException is thrown and wrapped below.
            If pvsParentName = "" Then
                _Document.Features.Add(vcNewFolder)
            ElseIf _Document.Features.Exists(pvsParentName) Then
                Dim vcParent As Object = _Document.Features(pvsParentName)
                If TypeOf vcParent Is KFolder Then
                    DirectCast(vcParent, KFolder).Features.Add(vcNewFolder)
                Else
                    Throw New ArgumentException("Feature " & pvsParentName & " must be a folder.", "pvsParentName")
                End If
            Else
                Throw New ArgumentException("Feature " & pvsParentName & " not found.", "pvsParentName")
            End If
            ' Even a nested folder becomes the current target, so later features go into the
            ' newest folder, not its parent.
            _Folder = vcNewFolder
        Catch ex As Exception
            Throw New Exception("Error in AddFolder :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a map to the default folder
    ''' </summary>
    ''' <param name="pvsName">Label</param>
    ''' <param name="pvsDescription">Description</param>
    ''' <param name="pvsHref">Path to image</param>
    ''' <param name="pvdNorth">Northern boundary</param>
    ''' <param name="pvdSouth">Southern boundary</param>
    ''' <param name="pvdEast">Eastern boundary</param>
    ''' <param name="pvdWest">Western boundary</param>
    ''' <param name="pvdRotation">Rotation</param>
    Public Sub AddGroundOverlay(ByVal pvsName As String, ByVal pvsDescription As String, _
                                ByVal pvsHref As String, _
                                ByVal pvdNorth As Double, ByVal pvdSouth As Double, _
                                ByVal pvdEast As Double, ByVal pvdWest As Double, _
                                Optional ByVal pvdRotation As Double = 0)
        Try
            Dim vcIcon As New KIcon(pvsHref)
            ' The north, south, east and west bounds and the rotation are passed on unchecked.
            Dim vcLatLonBox As New KLatLonBox(pvdNorth, pvdSouth, pvdEast, pvdWest, pvdRotation)
            Dim vcGroundOverlay As New KGroundOverlay(pvsName, pvsDescription, vcIcon, vcLatLonBox)
            _Folder.Features.Add(vcGroundOverlay)

        Catch ex As Exception
            Throw New Exception("Error in AddGroundOverlay :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Add a line to the default folder.
    ''' </summary>
    ''' <param name="pvsName">Label</param>
    ''' <param name="pvsDescription">Description</param>
    ''' <param name="pvlColor">Line color</param>
    ''' <param name="pviWidth">Line width</param>
    ''' <param name="pvtLatLongElevV">Vertices defining the line</param>
    ''' <param name="pveAltitudeMode">Altitude Mode</param>
    Public Sub AddLine(ByVal pvsName As String, ByVal pvsDescription As String, ByVal pvlColor As Integer, ByVal pviWidth As Short, ByRef pvtLatLongElevV() As CLatLongElev, Optional ByVal pveAltitudeMode As CKML.AltitudeModeEnum = CKML.AltitudeModeEnum.clampToGround)
        Try
            ' The GUID makes the id unique for each call, so every line gets its own style entry,
            ' even when lines share a color and width.
            Dim vsStyleId As String = "LineStyle_" & Library.UUID.cGUID.GetGUID
            Dim vcLineStyle As New KLineStyle(vsStyleId, _
                                              IKML.KmlColorString(pvlColor), pviWidth)
            _Document.Styles.Add(vcLineStyle)

            Dim vcLineString As New KLineString
            ' Uses this call's argument, not the mode set in Start.
            vcLineString.altitudeMode = CKML.AltitudeModeToString(pveAltitudeMode)

            Dim vcCoordinates As KCoordinates
            Dim vcLatLongElev As CLatLongElev
            Dim vcPointCoordinates As KPoint

            ' The vertices are added in array order. A Nothing array throws and is rethrown as an
            ' AddLine error, while an empty array produces a line string with no points.
            For Each vcLatLongElev In pvtLatLongElevV
                If vcLatLongElev.Elevation = -909090 Then
                    vcCoordinates = New KCoordinates(vcLatLongElev.Longitude, vcLatLongElev.Latitude, -909090, "E", "N")
                Else
                    vcCoordinates = New KCoordinates(vcLatLongElev.Longitude, vcLatLongElev.Latitude, vcLatLongElev.Elevation, "E", "N")
                End If

                vcPointCoordinates = New KPoint(vcCoordinates)
                vcLineString.Add(vcPointCoordinates)
            Next

            ' The style URL is the style id with a "#" in front, which points at the style added
            ' to _Document.Styles above.
            Dim vcPlacemark As New KPlacemark(pvsName, vcLineString, pvsDescription, "#" & vsStyleId)
            _Folder.Features.Add(vcPlacemark)

        Catch ex As Exception
            Throw New Exception("Error in AddLine :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the point to the the Folder or last placed folder
    ''' </summary>
    ''' <param name="pvdLatitude">Latitude of the point</param>
    ''' <param name="pvdLongitude">Longitude of the point</param>
    ''' <param name="pvdElevation">Elevation of the point</param>
    ''' <param name="pvsLabelName">Name of the label text</param>
    ''' <param name="pviLabelColor">Color of the label text</param>
    ''' <param name="pvsLabelDescription">Label Description</param>
    ''' <param name="pvsIconUri">Path to the icon image</param>
    ''' <param name="pviIconColor">Icon color</param>
    ''' <param name="pvdHeading">Heading in degrees (0-360 clockwise from north)</param>
    Public Sub AddPoint(ByVal pvdLatitude As Double, ByVal pvdLongitude As Double, Optional ByVal pvdElevation As Double = -909090, Optional ByVal pvsLabelName As String = "Point", Optional ByVal pviLabelColor As Integer = -1, Optional ByVal pvsLabelDescription As String = "", Optional ByVal pvsIconUri As String = "", Optional ByVal pviIconColor As Integer = -1, Optional ByVal pvdHeading As Double = 0)
        Try
            Dim vcCoordinates As KCoordinates
            If pvdElevation = -909090 Then
                vcCoordinates = New KCoordinates(pvdLongitude, pvdLatitude, -909090, "E", "N")
            Else
                vcCoordinates = New KCoordinates(pvdLongitude, pvdLatitude, pvdElevation, "E", "N")
            End If

            Dim vcPoint As New KPoint(vcCoordinates)
            ' Points take the altitude mode from the most recent Start call.
            vcPoint.altitudeMode = CKML.AltitudeModeToString(_AltitudeMode)
            ' vbNewLine is CR+LF, so a lone LF is not matched. The text is replaced whenever it
            ' contains a CR+LF.
            If pvsLabelDescription.IndexOf(vbNewLine, StringComparison.InvariantCulture) >= 0 Then
                Dim vsBreakFixDescription As String = pvsLabelDescription.Replace(vbNewLine, "<br>")
                pvsLabelDescription = vsBreakFixDescription
            End If
            Dim vcPlacemark As New KPlacemark(pvsLabelName, vcPoint, pvsLabelDescription, "")

            ' The counter advances on every call, even when no style is created below. With plain
            ' points in between, ids such as sn1 and sn3 can skip numbers.
            Dim vsStyleIndex As String = StyleIndex.ToString
            Dim vsNormalStyleId As String = "sn" & vsStyleIndex
            Dim vsHighlightStyleId As String = "sn" & vsStyleIndex & "HL"
            Dim vsMapId As String = "sm" & vsStyleIndex

            Dim vcNormalLabelStyle As KLabelStyle
            Dim vcHighlightLabelStyle As KLabelStyle
            Dim vcNormalStyle As KStyle
            Dim vcHighlightStyle As KStyle


            ' A label color of -1 means no label style. Otherwise the normal and highlight styles
            ' differ only in scale, 1.0 against 1.2.
            If pviLabelColor <> -1 Then
                vcNormalLabelStyle = New KLabelStyle(pviLabelColor, 1.0)
                vcHighlightLabelStyle = New KLabelStyle(pviLabelColor, 1.2)

                vcNormalStyle = New KStyle(vsNormalStyleId, vcNormalLabelStyle)
                vcHighlightStyle = New KStyle(vsHighlightStyleId, vcHighlightLabelStyle)
            Else
                vcNormalLabelStyle = Nothing
                vcHighlightLabelStyle = Nothing
                vcNormalStyle = Nothing
                vcHighlightStyle = Nothing
            End If
            Dim vcNormalIconStyle As KIconStyle
            Dim vcHighlightIconStyle As KIconStyle

            ' An icon color other than -1 creates icon styles. These extend the label-colored
            ' KStyle if one exists, or start a new KStyle otherwise.
            If pviIconColor <> -1 Then
                vcNormalIconStyle = New KIconStyle(pviIconColor, 1.0)
                vcHighlightIconStyle = New KIconStyle(pviIconColor, 1.2)

                ' A heading of 0 leaves each icon style's heading at whatever KIconStyle sets by
                ' default.
                If pvdHeading <> 0 Then
                    vcNormalIconStyle.heading = pvdHeading
                    vcHighlightIconStyle.heading = pvdHeading
                End If

                If pvsIconUri <> "" Then
                    ' One KIcon instance is shared by both the normal and the highlight icon
                    ' style.
                    Dim voIcon As New KIcon
                    voIcon.href = pvsIconUri
                    vcNormalIconStyle.Icon = voIcon
                    vcHighlightIconStyle.Icon = voIcon
                End If

                If vcNormalStyle Is Nothing Then
                    vcNormalStyle = New KStyle(vsNormalStyleId, vcNormalIconStyle)
                Else
                    vcNormalStyle.IconStyle = (vcNormalIconStyle)
                End If

                If vcHighlightStyle Is Nothing Then
                    vcHighlightStyle = New KStyle(vsHighlightStyleId, vcHighlightIconStyle)
                Else
                    vcHighlightStyle.IconStyle = (vcHighlightIconStyle)
                End If
            ElseIf pvsIconUri <> "" Then 'icon with default color, no specified color

                ' When only an icon path is given, the normal style uses a default KIconStyle. The
                ' highlight style gets color -1 with scale 1.2.
                vcNormalIconStyle = New KIconStyle

                vcHighlightIconStyle = New KIconStyle(pviIconColor, 1.2)

                Dim voIcon As New KIcon
                voIcon.href = pvsIconUri
                vcNormalIconStyle.Icon = voIcon
                vcHighlightIconStyle.Icon = voIcon

                If vcNormalStyle Is Nothing Then
                    vcNormalStyle = New KStyle(vsNormalStyleId, vcNormalIconStyle)
                Else
                    vcNormalStyle.IconStyle = (vcNormalIconStyle)
                End If

                If vcHighlightStyle Is Nothing Then
                    vcHighlightStyle = New KStyle(vsHighlightStyleId, vcHighlightIconStyle)
                Else
                    vcHighlightStyle.IconStyle = (vcHighlightIconStyle)
                End If
            End If

            ' A style map is registered only when both styles exist, and the placemark then points
            ' at the map. For example, a third point with a label color gets styles sn3 and sn3HL,
            ' map sm3 and styleUrl "#sm3". With no color and no icon path, nothing is registered
            ' and the placemark keeps an empty style URL.
            If Not vcNormalStyle Is Nothing Then
                _Document.Styles.Add(vcNormalStyle)
                If Not vcHighlightStyle Is Nothing Then
                    _Document.Styles.Add(vcHighlightStyle)
                    Dim vcStyleMap As New KStyleMap(vsMapId, "#" & vsNormalStyleId, "#" & vsHighlightStyleId)
                    _Document.StyleMaps.Add(vcStyleMap)
                    vcPlacemark.styleUrl = "#" & vsMapId
                End If
            End If
            ' The placemark is added even when no style was created.
            _Folder.Features.Add(vcPlacemark)

        Catch ex As Exception
            Throw New Exception("Error in AddPoint :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a screen overlay to the default folder
    ''' </summary>
    ''' <param name="pvsName">Label</param>
    ''' <param name="pvsDescription">Description</param>
    ''' <param name="pvsHref">Path to image</param>
    ''' <param name="pvdRotation">Rotation measured clockwise from north (0 = north)</param>
    Public Sub AddScreenOverlay(ByVal pvsName As String, ByVal pvsDescription As String, _
                                ByVal pvsHref As String, _
                                ByVal pvdOverlayX As Double, ByVal pvsOverlayXUnits As String, _
                                ByVal pvdOverlayY As Double, ByVal pvsOverlayYUnits As String, _
                                ByVal pvdScreenX As Double, ByVal pvsScreenXUnits As String, _
                                ByVal pvdScreenY As Double, ByVal pvsScreenYUnits As String, _
                                Optional ByVal pvdRotationX As Double = 0, Optional ByVal pvsRotationXUnits As String = "pixels", _
                                Optional ByVal pvdRotationY As Double = 0, Optional ByVal pvsRotationYUnits As String = "pixels", _
                                Optional ByVal pvdSizeX As Double = 0, Optional ByVal pvsSizeXUnits As String = "pixels", _
                                Optional ByVal pvdSizeY As Double = 0, Optional ByVal pvsSizeYUnits As String = "pixels", _
                                Optional ByVal pvdRotation As Double = 0)
        Try
            Dim vcIcon As New KIcon(pvsHref)
            ' Each KVec2 pairs an x and a y value with their unit strings. The rotation and size
            ' vectors default to 0 in "pixels".
            Dim vcOverlayXY As New KVec2(pvdOverlayX, pvsOverlayXUnits, pvdOverlayY, pvsOverlayYUnits)
            Dim vcScreenXY As New KVec2(pvdScreenX, pvsScreenXUnits, pvdScreenY, pvsScreenYUnits)
            Dim vcRotationXY As New KVec2(pvdRotationX, pvsRotationXUnits, pvdRotationY, pvsRotationYUnits)
            Dim vcSizeXY As New KVec2(pvdSizeX, pvsSizeXUnits, pvdSizeY, pvsSizeYUnits)
            Dim vcScreenOverlay As New KScreenOverlay(pvsName, pvsDescription, vcIcon, vcOverlayXY, vcScreenXY, vcRotationXY, vcSizeXY, pvdRotation)
            ' Screen overlays go to the document root, not to the current folder.
            _Document.Features.Add(vcScreenOverlay)
        Catch ex As Exception
            Throw New Exception("Error in AddScreenOverlay :" & ex.Message)
        End Try
    End Sub

    Public Sub ToKml()
        Try
            ' Serializing is left entirely to the KDocument built by Start.
            _Document.ToKml()
        Catch ex As Exception
            Throw New Exception("Error in KmlDocument.ToKml :" & ex.Message)
        End Try
    End Sub

#End Region

#End Region

End Class
End Namespace
