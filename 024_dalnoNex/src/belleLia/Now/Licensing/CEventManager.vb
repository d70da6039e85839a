Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Bentley.Connect.Client.API.V1

Namespace belleLia.Now.Licensing
''' <summary>
''' ccLogon and ccLogoff reach COM consumers through IConnectEvents, and the fixed Guid identifies
''' the class to registered clients.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
<Guid("464B46BB-FBFE-46ed-90F1-77CB3976AA15"), ComSourceInterfaces(GetType(IConnectEvents))> _
Public Class CEventManager

  ' Declare events for sub pcs who have subscribed to listen for this non-api events
  Public Event ccLogon()
  Public Event ccLogoff()

  Private WithEvents moConnectEventHandler As CConnectEvents

  Public Sub New()
    Dim oCcAPI As New ConnectClientAPI
    ' The handler is stored in the WithEvents field before registration, so its Handles wiring
    ' exists when the first callback arrives.
    moConnectEventHandler = New CConnectEvents
    oCcAPI.AddClientEventListener(moConnectEventHandler)
    oCcAPI = Nothing
  End Sub

  Public Sub ehLogonEvent() Handles moConnectEventHandler.ieLogon
    Try
      ' Notify components that a logon event occured
      RaiseEvent ccLogon()
    Catch ex As Exception
      Throw New Exception("Error in " & MethodInfo.GetCurrentMethod.DeclaringType.ToString & "." & MethodInfo.GetCurrentMethod().Name & ":" & ex.Message)
    End Try
  End Sub

  Public Sub ehLogoffEvent() Handles moConnectEventHandler.ieLogoff
    Try
      ' Notify components that a logff event occured
      RaiseEvent ccLogoff()
    Catch ex As Exception
      Throw New Exception("Error in " & MethodInfo.GetCurrentMethod.DeclaringType.ToString & "." & MethodInfo.GetCurrentMethod().Name & ":" & ex.Message)
    End Try
  End Sub
End Class
End Namespace
