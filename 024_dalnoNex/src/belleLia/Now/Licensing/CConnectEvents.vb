Imports System.Reflection
Imports Bentley.Connect.Client.API.V1.Interface

Namespace belleLia.Now.Licensing
''' <summary>
''' Adapts Connect client callbacks into .NET events. Raising an event with no subscribers does
''' nothing.
''' </summary>
Public Class CConnectEvents
	Implements IConnectClientEvents

  ' This variable acts as a pointer to the implementation of the connect client events. The IConnectClientEvents members
  '  are encapsulated so that initializing this object will not automatically raise any events
  '
  Public Event ieLogon()
  Public Event ieLogoff()


  Public Sub UserLoggedInEvent() Implements IConnectClientEvents.UserLoggedInEvent
    Try
      ' Raise event to let client know we have received an event from the connect client
      RaiseEvent ieLogon()
    Catch ex As Exception
      ' A handler exception is rewrapped as "Error in <type>.<method>:<message>" and thrown back
      ' to the Connect client that made the call.
      Throw New Exception("Error in " & MethodInfo.GetCurrentMethod.DeclaringType.ToString & "." & MethodInfo.GetCurrentMethod().Name & ":" & ex.Message)
    End Try
  End Sub

  Public Sub UserLoggedOutEvent() Implements IConnectClientEvents.UserLoggedOutEvent
    Try
      ' Raise event to let client know we have received an event from the connect client
      RaiseEvent ieLogoff()
    Catch ex As Exception
      Throw New Exception("Error in " & MethodInfo.GetCurrentMethod.DeclaringType.ToString & "." & MethodInfo.GetCurrentMethod().Name & ":" & ex.Message)
    End Try
  End Sub

End Class
End Namespace
