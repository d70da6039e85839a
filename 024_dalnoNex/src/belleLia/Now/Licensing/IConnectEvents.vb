' Declares a dispatch-only COM interface whose two methods, with dispatch IDs 1 and 2, stand for
' logon and logoff events.
Imports System.Runtime.InteropServices

Namespace belleLia.Now.Licensing
<Guid("3F546DAE-8144-4c71-9B2F-13C075467D24"), _
InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IConnectEvents
    ' List each event as a method.
    <DispId(1)> Sub ccLogon()
    <DispId(2)> Sub ccLogoff()
End Interface
End Namespace
