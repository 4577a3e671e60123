''' <summary>
''' Declares the event handler signatures for devices, device groups, the device manager and the
''' network servers. Each takes a sender and an event-args object. Events that carry no data beyond
''' the sender, such as reset, open, server start and stop, and playback start and stop, use plain
''' EventArgs.
''' </summary>
Public Delegate Sub DeviceAddedEventHandler(ByVal sender As Object, ByVal e As DeviceGroupEventArgs)
Public Delegate Sub DeviceErrorEventHandler(ByVal sender As Object, ByVal e As DeviceErrorEventArgs)
''' <summary>
''' Group added and removed share DeviceManagerEventArgs, which carries the affected group, just as
''' device added and removed share DeviceGroupEventArgs.
''' </summary>
Public Delegate Sub DeviceGroupAddedEventHandler(ByVal sender As Object, ByVal e As DeviceManagerEventArgs)
Public Delegate Sub DeviceGroupRemovedEventHandler(ByVal sender As Object, ByVal e As DeviceManagerEventArgs)
Public Delegate Sub DeviceRemovedEventHandler(ByVal sender As Object, ByVal e As DeviceGroupEventArgs)
Public Delegate Sub DeviceResetEventHandler(ByVal sender As Object, ByVal e As EventArgs)
Public Delegate Sub LogModeChangedEventHandler(ByVal sender As Object, ByVal e As LogModeChangedEventArgs)
Public Delegate Sub NetServerClientConnectedEventHandler(ByVal sender As Object, ByVal e As REMOTE.NetServerClientEventArgs)
Public Delegate Sub NetServerClientDisconnectedEventHandler(ByVal sender As Object, ByVal e As REMOTE.NetServerClientEventArgs)
Public Delegate Sub NetServerStartedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
Public Delegate Sub NetServerStoppedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
Public Delegate Sub OpenEventHandler(ByVal sender As Object, ByVal e As EventArgs)
''' <summary>
''' Received and written handlers share one args type (PacketDataEventArgs or RawDataEventArgs), so
''' one method can serve both directions.
''' </summary>
Public Delegate Sub PacketDataReceivedEventHandler(ByVal sender As Object, ByVal e As PacketDataEventArgs)
Public Delegate Sub PacketDataWrittenEventHandler(ByVal sender As Object, ByVal e As PacketDataEventArgs)
Public Delegate Sub PlaybackStartedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
Public Delegate Sub PlaybackStoppedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
Public Delegate Sub RawDataReceivedEventHandler(ByVal sender As Object, ByVal e As RawDataEventArgs)
Public Delegate Sub RawDataWrittenEventHandler(ByVal sender As Object, ByVal e As RawDataEventArgs)
Public Delegate Sub StatusChangedEventHandler(ByVal sender As Object, ByVal e As StatusChangedEventArgs)
