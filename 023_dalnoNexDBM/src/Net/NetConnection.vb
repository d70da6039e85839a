Option Explicit On
Imports System.Xml
Imports System.Runtime.InteropServices
Imports dalnoNex.IDAO
Imports dalnoNex.IDAL
Imports dalnoNex.DAL.Constants
Imports dalnoNex.XML

Namespace Net
''' <summary>
''' The AutoDual setting asks COM interop to generate a dual class interface from this class's
''' public members, so COM clients can see the ConnectStringNet functions and Close as well as the
''' IRALConnection members.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Friend Class NetConnection
    Implements IRALConnection

    ''' <summary>
    ''' This value is held apart from Provider: none of the ConnectStringNet functions reads or sets
    ''' it, and Close leaves it unchanged.
    ''' </summary>
    Dim _ConnectionString As String = ""
    Public Property ConnectionString() As String Implements IRALConnection.ConnectionString
        Get
            Return _ConnectionString
        End Get
        Set(ByVal value As String)
            _ConnectionString = value
        End Set
    End Property


    Public Sub Close()
        Try
            ' Without a Provider, Close does nothing.
            If Provider IsNot Nothing Then
                Provider.Close()
            End If
        Catch ex As Exception
            ' The rethrown exception keeps only the method name and the original message, with no
            ' inner exception attached, so a failed Provider.Close surfaces as "Error in Close : "
            ' followed by that message.
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub


    Public Function ConnectStringNet() As String
        Try
            ' All ConnectStringNet variants delegate to Provider and fail if it has not been set.
            Return Provider.ConnectString()
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' The server comes only from the argument; the ServerName property is not consulted or
    ''' updated.
    ''' </summary>
    Public Function ConnectStringNet1(pvsServer As String) As String
        Try
            Return Provider.ConnectString1(pvsServer)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Server and database come from the arguments alone, so DatabaseName and ServerName can differ
    ''' from what the returned string names.
    ''' </summary>
    Public Function ConnectStringNet2(pvsServer As String, pvsDatabase As String) As String
        Try
            Return Provider.ConnectString2(pvsServer, pvsDatabase)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' The credentials pass straight through to the provider; none of them is stored on this
    ''' object.
    ''' </summary>
    Public Function ConnectStringNetUP(pvsServer As String, pvsDatabase As String, pvsUserID As String, pvsPassword As String) As String
        Try
            Return Provider.ConnectStringUP(pvsServer, pvsDatabase, pvsUserID, pvsPassword)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Like ServerName, this is a plain stored value that other members read only when ToXml writes
    ''' it out.
    ''' </summary>
    Dim _DatabaseName As String = ""
    Public Property DatabaseName() As String Implements IRALConnection.DatabaseName
        Get
            Return _DatabaseName
        End Get
        Set(ByVal value As String)
            _DatabaseName = value
        End Set
    End Property


    ''' <summary>
    ''' The provider starts as Nothing and changes only through this setter; Close tolerates
    ''' Nothing, but every ConnectStringNet call then fails.
    ''' </summary>
    Dim _Provider As IRALProvider = Nothing
    Public Property Provider() As IRALProvider Implements IRALConnection.Provider
        Get
            Return _Provider
        End Get
        Set(ByVal value As IRALProvider)
            _Provider = value
        End Set
    End Property


    ''' <summary>
    ''' Nothing here is the enum's zero value.
    ''' </summary>
    Dim _ProviderType As ProviderTypes = Nothing
    ''' <summary>
    ''' Setting ProviderType does not create or replace Provider, and setting Provider does not
    ''' update ProviderType, so a caller must keep the two consistent.
    ''' </summary>
    Public Property ProviderType() As ProviderTypes Implements IRALConnection.ProviderType
        Get
            Return _ProviderType
        End Get
        Set(ByVal value As ProviderTypes)
            _ProviderType = value
        End Set
    End Property


    Dim _ServerName As String = ""
    Public Property ServerName() As String Implements IRALConnection.ServerName
        Get
            Return _ServerName
        End Get
        Set(ByVal value As String)
            _ServerName = value
        End Set
    End Property


    ''' <summary>
    ''' Only DatabaseName, ProviderType and ServerName are written, in that order; ConnectionString
    ''' and Provider are never included.
    ''' </summary>
    Public Function ToXml() As XmlDocument Implements IRALConnection.ToXml
        Try
            Dim lvoDoc As New XmlDocument
            Dim lvoConnectionElement As XmlElement = lvoDoc.CreateElement("Connection")
            ' The single Connection element becomes the document root, and the child elements
            ' below are attached to it.
            lvoDoc.AppendChild(lvoConnectionElement)

            ' The order of these appends fixes the order of the child elements in the output.
            lvoConnectionElement.AppendChild(Library.CreateElementAndString(lvoDoc, "DatabaseName", DatabaseName))
            ' The provider type is written by member name rather than number; a value with no
            ' named member gives Enum.GetName a result of Nothing.
            lvoConnectionElement.AppendChild(Library.CreateElementAndString(lvoDoc, "ProviderType", [Enum].GetName(GetType(ProviderTypes), ProviderType)))
            lvoConnectionElement.AppendChild(Library.CreateElementAndString(lvoDoc, "ServerName", ServerName))
            ' A new document is built on each call, so changes to the returned document do not
            ' affect this object.
            Return lvoDoc
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Function


End Class
End Namespace
