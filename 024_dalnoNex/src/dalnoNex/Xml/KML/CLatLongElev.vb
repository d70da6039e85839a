' Holds one position as latitude, longitude and elevation, built either from decimal values or
' from degree, minute and second parts. Elevation starts at -909090 whenever no other value is
' given, and AddLine and AddPoint compare against that same number.
Imports System.Runtime.InteropServices

Namespace dalnoNex.Xml.KML
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class CLatLongElev

#Region " Members "

    Private _Elevation, _Latitude, _Longitude As Double

    Public Property Elevation() As Double
        Get
            Return _Elevation
        End Get
        Set(ByVal Value As Double)
            _Elevation = Value
        End Set
    End Property

    Public Property Latitude() As Double
        Get
            Return _Latitude
        End Get
        Set(ByVal Value As Double)
            _Latitude = Value
        End Set
    End Property

    Public Property Longitude() As Double
        Get
            Return _Longitude
        End Get
        Set(ByVal Value As Double)
            _Longitude = Value
        End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()
        ' Elevation is set through its property, while the two coordinates are set on the fields
        ' directly. All three end up with the same stored values either way.
        Elevation = -909090
        _Longitude = 0
        _Latitude = 0
    End Sub

    ''' <summary>
    ''' Latitude comes before longitude here, while the callers shown pass longitude first when they
    ''' build KCoordinates.
    ''' </summary>
    Public Sub New(ByVal pvdLatitude As Double, ByVal pvdLongitude As Double, Optional ByVal pvdElevation As Double = -909090)
        Me.New()
        Try
            _Longitude = pvdLongitude
            _Latitude = pvdLatitude

            ' When the argument is -909090, the field keeps the value set by New(), which is the
            ' same number, so the result does not change.
            If pvdElevation <> -909090 Then
                _Elevation = pvdElevation
            End If
        Catch ex As Exception
            Throw New Exception("Error in CLatLongElev constructor(Lat,Long,Elev) :" & ex.Message)
        End Try
    End Sub

    Public Sub New(ByVal pviLatitudeDegrees As Int16, ByVal pviLatitudeMinutes As Int16, ByVal pvdLatitudeSeconds As Double, ByVal pviLongitudeDegrees As Int16, ByVal pviLongitudeMinutes As Int16, ByVal pvdLongitudeSeconds As Double)
        Me.New()
        Try
            ' Each axis is converted separately by LatLongFromComponents. Elevation keeps the
            ' default from New().
            _Latitude = dalnoNex.Utilities.Conversion.Convert.LatLongFromComponents(pviLatitudeDegrees, pviLatitudeMinutes, pvdLatitudeSeconds)
            _Longitude = dalnoNex.Utilities.Conversion.Convert.LatLongFromComponents(pviLongitudeDegrees, pviLongitudeMinutes, pvdLongitudeSeconds)
        Catch ex As Exception
            Throw New Exception("Error in CLatLongElev constructor(LaD,LaM,LaS,LoD,LoM,LoS) :" & ex.Message)
        End Try
    End Sub

#End Region

End Class
End Namespace
