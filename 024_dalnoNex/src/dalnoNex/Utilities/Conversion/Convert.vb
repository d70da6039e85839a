Imports System.Runtime.InteropServices

Namespace dalnoNex.Utilities.Conversion
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class Convert

    ''' <summary>
    ''' Decimal degrees from degrees, minutes and seconds. A negative component (south or west)
    ''' makes the whole angle negative.
    ''' </summary>
    Public Shared Function LatLongFromComponents(ByVal pviDegrees As Int16, ByVal pviMinutes As Int16, ByVal pvdSeconds As Double) As Double
        Try
            Dim vdValue As Double = Math.Abs(CDbl(pviDegrees)) + Math.Abs(pviMinutes) / 60.0 + Math.Abs(pvdSeconds) / 3600.0
            If pviDegrees < 0 Or pviMinutes < 0 Or pvdSeconds < 0 Then
                vdValue = -vdValue
            End If
            Return vdValue
        Catch ex As Exception
            Throw New Exception("Error in LatLongFromComponents :" & ex.Message)
        End Try
    End Function

End Class
End Namespace
