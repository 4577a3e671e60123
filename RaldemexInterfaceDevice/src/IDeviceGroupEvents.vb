' IDispatch event interface for groups, declaring nested added and removed handler delegates.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IDeviceGroupEvents

    Delegate Sub DeviceAddedEventHandler(ByVal sender As Object, ByVal e As DeviceGroupEventArgs)
    Delegate Sub DeviceRemovedEventHandler(ByVal sender As Object, ByVal e As DeviceGroupEventArgs)

End Interface
