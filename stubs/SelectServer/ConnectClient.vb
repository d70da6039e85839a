' Stand-in for the desktop client's API (Bentley.Connect.Client.API.V1): no desktop client runs
' here, so no user signs in or out (the registered listeners are never called) and the project
' chooser returns no project.
Namespace Bentley.Connect.Client.API.V1.Interface
    Public Interface IConnectClientEvents
        Sub UserLoggedInEvent()
        Sub UserLoggedOutEvent()
    End Interface
End Namespace

Namespace Bentley.Connect.Client.API.V1
    Public Class ProjectInfo
        Public Property Id As Guid
        Public Property Name As String
    End Class

    Public Class ConnectClientAPI

        Public Sub AddClientEventListener(ByVal listener As [Interface].IConnectClientEvents)
        End Sub

        ''' <summary>No user is signed in, so no project can be chosen: returns Nothing.</summary>
        Public Function RunProjectChooser(ByVal productId As Integer, ByVal projects As Object, ByVal hWnd As IntPtr, ByVal culture As String, ByVal title As String, ByVal prompt As String) As ProjectInfo
            Return Nothing
        End Function

    End Class
End Namespace
