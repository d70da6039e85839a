Imports dalnoNex.Library.AD
Imports Xunit

''' <summary>
''' The session's own properties, and the LDAP look-ups, which reach no directory under Mono
''' (it takes the path's "DC=..." as a host name).
''' </summary>
Public Class ActiveDirectoryTests

    <Fact>
    Public Sub UserPropertiesComeFromTheSessionAndDirectoryLookUpsFailQuietly()
        Dim directory As New CActiveDirectory
        Assert.Equal(Environment.UserName, directory.UserProperty("User"))
        Assert.Equal(Environment.MachineName, directory.UserProperty(CActiveDirectory.gs_AD_UserProperty_computer))
        Assert.Equal(Environment.UserDomainName, directory.UserProperty(CActiveDirectory.gs_AD_UserProperty_domain))
        Assert.Equal("", directory.UserProperty(CActiveDirectory.gs_AD_UserProperty_department))
        Dim failure As Exception = Assert.Throws(Of Exception)(Function() MActiveDirectory.ComputerNames())
        Assert.StartsWith("Error in ComputerNames:", failure.Message)
    End Sub

End Class
