' Exposes device events to COM clients through IDispatch, binding each event by a fixed dispatch
' id from 1 to 14. Changing an id breaks clients that are already bound to it. The signatures
' match the handler delegates declared alongside.
Imports System.Runtime.InteropServices

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IDeviceEvents

    ''' <summary>
    ''' DispId 1: raised when the device status (closed, open, problem) changes.
    ''' </summary>
    <DispId(1)> Event StatusChanged(ByVal sender As Object, ByVal e As StatusChangedEventArgs)
    <DispId(2)> Event RawDataReceived(ByVal sender As Object, ByVal e As RawDataEventArgs)
    <DispId(3)> Event RawDataWritten(ByVal sender As Object, ByVal e As RawDataEventArgs)
    <DispId(4)> Event PacketDataReceived(ByVal sender As Object, ByVal e As PacketDataEventArgs)
    <DispId(5)> Event PacketDataWritten(ByVal sender As Object, ByVal e As PacketDataEventArgs)
    <DispId(6)> Event LogModeChanged(ByVal sender As Object, ByVal e As LogModeChangedEventArgs)
    <DispId(7)> Event DeviceError(ByVal sender As Object, ByVal e As DeviceErrorEventArgs)
    ''' <summary>
    ''' Raised by the emulated device's Reset once the device is open.
    ''' </summary>
    <DispId(8)> Event DeviceReset(ByVal sender As Object, ByVal e As EventArgs)
    <DispId(9)> Event NetServerStarted(ByVal sender As Object, ByVal e As EventArgs)
    <DispId(10)> Event NetServerStopped(ByVal sender As Object, ByVal e As EventArgs)
    <DispId(11)> Event NetServerClientConnected(ByVal sender As Object, ByVal e As REMOTE.NetServerClientEventArgs)
    <DispId(12)> Event NetServerClientDisconnected(ByVal sender As Object, ByVal e As REMOTE.NetServerClientEventArgs)
    <DispId(13)> Event PlaybackStarted(ByVal sender As Object, ByVal e As EventArgs)
    <DispId(14)> Event PlaybackStopped(ByVal sender As Object, ByVal e As EventArgs)

End Interface
