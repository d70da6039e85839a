' Resolves a named property of the current user. Computer, domain and user names are answered
' locally by the environment helpers in MActiveDirectory, and every other name goes to that
' module's directory lookup.
Imports System
Imports System.DirectoryServices
Imports System.Runtime.InteropServices

Namespace dalnoNex.Library.AD

  <ClassInterface(ClassInterfaceType.AutoDual)> _
  Public Class CActiveDirectory

    Public Const gs_AD_UserProperty_computer As String = "computer"
    Public Const gs_AD_UserProperty_department As String = "department"
    Public Const gs_AD_UserProperty_domain As String = "domain"
    Public Const gs_AD_UserProperty_user As String = "user"

    Public Function UserProperty(pvsPropertyName As String) As String
      'Query user property
      Try
        ' Lowercasing lets the three local names match in any case. "department" has no case here,
        ' so it reaches the directory lookup with the caller's original casing.
        Select Case pvsPropertyName.ToLower
          Case gs_AD_UserProperty_computer
            Return MyComputerName()
          Case gs_AD_UserProperty_domain
            Return MyDomainName()
          Case gs_AD_UserProperty_user
            Return MyUserName()
          Case Else
            Return MActiveDirectory.UserProperty(pvsPropertyName)
        End Select
      Catch j_Exception As Exception
        Throw New Exception("Error in UserProperty():" & j_Exception.Message)
      End Try
    End Function

  End Class

End Namespace
