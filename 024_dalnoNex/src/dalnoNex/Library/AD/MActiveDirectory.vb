' Reads facts about the logged-in user and the domain. Machine, domain and user names come
' straight from Environment, while the computer list and single user attributes come from LDAP
' searches rooted at a path built from the domain name. UserProperty finds the current account by
' sAMAccountName and returns one attribute as text. The other functions rethrow failures prefixed
' with their own method name.
Imports System
Imports System.Collections
Imports System.DirectoryServices
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace dalnoNex.Library.AD
  <ClassInterface(ClassInterfaceType.AutoDual)> _
  Public Module MActiveDirectory

    Public Function ComputerNames() As ArrayList
      'Return arraylist of all computers in domain
      Try
        Dim locComputerNames As New ArrayList
        Using locDirEntry As New DirectoryEntry("LDAP://DC=" & MyDomainName() & ",DC=local")
        Using locSearch As New DirectorySearcher(locDirEntry)
        locSearch.Filter = "(objectClass=computer)"
        Using locResults As SearchResultCollection = locSearch.FindAll
        For Each Row As SearchResult In locResults
          ' Directory entry names have the form CN=value, so dropping the first three characters
          ' leaves the bare computer name, e.g. CN=PC01 becomes PC01.
          locComputerNames.Add(Row.GetDirectoryEntry().Name.Substring(3))
        Next
        End Using
        End Using
        End Using
        Return locComputerNames
      Catch locEx As Exception
        Throw New Exception("Error in " & MethodInfo.GetCurrentMethod().Name & ":" & locEx.Message)
      End Try
    End Function

    Public Function MyDepartment() As String
      'Query logged in user's department
      Try
        Return UserProperty(CActiveDirectory.gs_AD_UserProperty_department)
      Catch j_Exception As Exception
        Throw New Exception("Error in " & MethodInfo.GetCurrentMethod().Name & ":" & j_Exception.Message)
      End Try
    End Function

    Public Function MyComputerName() As String
      'Query logged in user's computer name
      Try
        Return System.Environment.MachineName()
      Catch j_Exception As Exception
        Throw New Exception("Error in " & MethodInfo.GetCurrentMethod().Name & ":" & j_Exception.Message)
      End Try
    End Function

    Public Function MyDomainName() As String
      'Query logged in user's domain
      Try
        Return System.Environment.UserDomainName()
      Catch j_Exception As Exception
        Throw New Exception("Error in " & MethodInfo.GetCurrentMethod().Name & ":" & j_Exception.Message)
      End Try
    End Function

    Public Function MyUserName() As String
      'Query logged in user's user name
      Try
        Return System.Environment.UserName()
      Catch j_Exception As Exception
        Throw New Exception("Error in " & MethodInfo.GetCurrentMethod().Name & ":" & j_Exception.Message)
      End Try
    End Function

    Public Function UserProperty(pvsPropertyName As String) As String
      'Query logged in user's properties
      Try
        Const sc_LDAP_object_user_sAMAccountName As String = "sAMAccountName"
        'Search for this user's properties
        Using locDirEntry As New DirectoryEntry("LDAP://DC=" & MyDomainName() & ",DC=local")
        Dim locSearcher As DirectorySearcher
        locSearcher = New DirectorySearcher(locDirEntry)
        Using locSearcher
        ' Escapes LDAP filter metacharacters in the user name. The backslash is replaced first so
        ' the backslashes added by the later replacements are not escaped again, e.g. a(b becomes
        ' a\28b.
        Dim locUserName As String = MyUserName().Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29")
        locSearcher.Filter = "(&(objectClass=user) (" & sc_LDAP_object_user_sAMAccountName & "=" & locUserName & "))"
        locSearcher.PropertiesToLoad.Add(pvsPropertyName)

        'Get first instance of user's properties to return
        Dim locFirstResult As SearchResult = locSearcher.FindOne
        'Return no value if search failed due to permissions
        If locFirstResult Is Nothing Then
          Return ""
        End If

        ' More than one returned property is required before the first value of the requested
        ' attribute is read; otherwise the empty string is returned.
        If locFirstResult.Properties.Count > 1 Then
          'Single valued properties
          Return locFirstResult.Properties(pvsPropertyName)(0).ToString
        Else
          Return ""
        End If
        End Using
        End Using

      Catch locEx As Exception
        ' Any failure here comes back as an empty string rather than as an exception, unlike the
        ' other functions in this module.
        Return ""
      End Try
    End Function
  End Module
End Namespace
