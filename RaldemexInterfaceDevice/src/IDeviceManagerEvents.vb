Imports System.Runtime.InteropServices

''' <summary>
''' Dispatch-only interface, so COM clients bind to the device manager's events late by DispId.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IDeviceManagerEvents

    <DispId(1)> Event DeviceGroupAdded(ByVal sender As Object, ByVal e As DeviceManagerEventArgs)
    <DispId(2)> Event DeviceGroupRemoved(ByVal sender As Object, ByVal e As DeviceManagerEventArgs)

End Interface
