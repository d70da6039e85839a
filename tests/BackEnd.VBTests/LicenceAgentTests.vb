Imports belleLia.Now.Licensing
Imports Xunit

''' <summary>24a: the licence agent over the licensing client, which refuses every start here.</summary>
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

    <Fact>
    Public Sub ProjectGuidSetsAndClearsTheProject()
        Dim agent As New CLicenseAgent
        agent.ConnectProjectName = "Site A"
        agent.ConnectProjectGUID = Guid.NewGuid().ToString()
        Assert.True(agent.HasConnectProjectGUID)
        Assert.Equal("Site A", agent.ConnectProjectName)

        agent.ConnectProjectGUID = CLicenseAgent.PROJECT_GUID_NULL
        Assert.False(agent.HasConnectProjectGUID)
        Assert.Equal("", agent.ConnectProjectName)

        agent.FeatureGUID = "not a guid"
        Assert.Equal(CLicenseAgent.PROJECT_GUID_NONE, agent.FeatureGUID)
    End Sub

End Class
