' Stand-in for the licensing client library (Bentley.SelectServer.ManagedClient). No licence server
' runs here: every licence start is refused (NotLicensed), so no usage session, project or feature
' is ever started, and the calls that need one refuse too.
Namespace Bentley.SelectServer.ManagedClient

    Public Enum LicenseStatus
        Licensed = 0
        NotLicensed = 1
    End Enum

    Public Enum LicenseType
        None = 0
    End Enum

    Public Class ClientAttributes
    End Class

    Public Class FeatureUserData
    End Class

    ' Product and Feature name what a licence or feature start asks for; as every start is refused,
    ' nothing reads them back.
    Public Class Product
        Public Sub New(ByVal productId As Integer, ByVal name As String, ByVal features As String, ByVal version As String, ByVal attributes As ClientAttributes)
        End Sub
    End Class

    Public Class Feature
        Public Sub New(ByVal featureId As Guid, ByVal userData As FeatureUserData, ByVal time As DateTime)
        End Sub
    End Class

    Public Class Client

        Private Shared Function Refused() As Exception
            Return New InvalidOperationException("Not licensed: no licence session is started.")
        End Function

        Public Function CreateClientAttributes() As ClientAttributes
            Return New ClientAttributes
        End Function

        Public Function CreateFeatureUserData() As FeatureUserData
            Return New FeatureUserData
        End Function

        Public Function Legacy_StartLicense(ByVal hWnd As IntPtr, ByVal product As Product, ByVal projectId As Guid, ByVal usageId As Guid) As LicenseStatus
            Return LicenseStatus.NotLicensed
        End Function

        ''' <summary>No licence was started, so there is nothing to stop.</summary>
        Public Sub StopLicense(ByVal usageId As Guid)
        End Sub

        Public Sub StartProject(ByVal usageId As Guid, ByVal projectId As Guid)
            Throw Refused()
        End Sub

        Public Sub EndProject(ByVal usageId As Guid)
            Throw Refused()
        End Sub

        ''' <summary>Returns the refusal code (not 0): the feature does not start.</summary>
        Public Function StartFeature(ByVal usageId As Guid, ByVal feature As Feature) As UInteger
            Return CUInt(LicenseStatus.NotLicensed)
        End Function

        ''' <summary>No feature was started, so there is nothing to end.</summary>
        Public Sub EndFeature(ByVal instanceId As UInteger)
        End Sub

        Public Sub MarkFeature(ByVal usageId As Guid, ByVal feature As Feature)
            Throw Refused()
        End Sub

        Public Function GetOrganizationName() As String
            Return ""
        End Function

        Public Function GetCurrentUserName() As String
            Return ""
        End Function

        Public Function GetDaysUntilDisabled(ByVal productId As Integer, ByVal features As String) As Integer
            Return 0
        End Function

        Public Function GetLicenseType(ByVal productId As Integer, ByVal version As String, ByVal features As String) As LicenseType
            Return LicenseType.None
        End Function

    End Class

End Namespace
