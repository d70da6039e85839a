Imports belleLia.Now.Licensing
Imports Xunit

''' <summary>The licence agent over the licensing client, which refuses every start here.</summary>
Public Class LicenceAgentTests

    <Fact>
    Public Sub LicenceStartIsRefusedAndNoFeatureStarts()
        Dim agent As New CLicenseAgent
        Dim status As Integer = agent.StartDesktopLicense(1000, "10.0", "", IntPtr.Zero)
        Assert.NotEqual(0, status)
        Assert.Equal(status, agent.CurrentLicenseStatus)
        Assert.NotEqual(0, agent.StartFeature(Guid.NewGuid().ToString()))
        Assert.Equal(0, agent.EndFeature())
    End Sub

End Class
