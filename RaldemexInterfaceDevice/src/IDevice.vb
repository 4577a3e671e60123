''' <summary>
''' Defines the contract every device meets: identity, status, byte and packet counters, logging,
''' packet definitions, and the network servers for receive and transmit. Open, Close, Reset, Purge
''' and the Read and Write overloads return Integer result codes. The emulated device returns
''' DEV_ERROR values, for example DEVICE_NOT_OPEN from Reset. Because it inherits IDeviceEvents,
''' each implementer raises the same events. The public On methods are the way in for raising them,
''' for example the emulated device calls OnRawDataWritten after each Write.
''' </summary>
Public Interface IDevice
    Inherits IDisposable, IDeviceEvents

    Property Name() As String
    ReadOnly Property DeviceGroup() As IDeviceGroup
    ReadOnly Property Type() As DEV_TYPE
    ReadOnly Property Status() As DEV_STATUS
    ReadOnly Property Serial() As String
    ReadOnly Property Description() As String
    ReadOnly Property LastError() As Integer
    Property LogMode() As DEV_LOG_MODE
    Property LogTimeStamp() As Boolean
    ReadOnly Property TotalBytesRead() As Long
    ReadOnly Property TotalBytesWritten() As Long
    ReadOnly Property TotalPacketsRead() As Long
    ReadOnly Property TotalPacketsWritten() As Long
    ReadOnly Property TotalUnknownPacketBytesRead() As Long
    ReadOnly Property TotalUnknownPacketBytesWritten() As Long
    ReadOnly Property DeviceOpenDuration() As Long
    ReadOnly Property AverageBytesRead() As Long
    ReadOnly Property AverageBytesWritten() As Long
    Property LogFileNameRead() As String
    Property LogFileNameWrite() As String
    ''' <summary>
    ''' Default indexer: device(DIRECTION.READ) and device(DIRECTION.WRITE) give separate
    ''' packet-definition managers for each direction.
    ''' </summary>
    Default ReadOnly Property PacketDefManager(ByVal Direction As DIRECTION) As Packets.PacketDefManager
    ReadOnly Property PacketColManager() As Packets.PacketColManager
    ReadOnly Property RxNetServer() As REMOTE.NetServer
    ReadOnly Property TxNetServer() As REMOTE.NetServer
    Property Tag() As Object

    Function Open() As Integer
    ''' <summary>
    ''' Force is optional; the emulated device's Disposing calls Close(False), while its group calls
    ''' Close(True) on removal.
    ''' </summary>
    Function Close(Optional ByVal Force As Boolean = False) As Integer
    Function Reset() As Integer
    Function Purge(ByVal Buffer As DEVICE_PURGE_BUFFER) As Integer

    ''' <summary>
    ''' Byte array, single byte and string overloads; BytesWritten comes back ByRef.
    ''' </summary>
    Function Write(ByVal Buffer() As Byte, Optional ByRef BytesWritten As Integer = 0) As Integer
    Function Write(ByVal SingleByte As Byte, Optional ByRef BytesWritten As Integer = 0) As Integer
    Function Write(ByVal Str As String, Optional ByRef BytesWritten As Integer = 0) As Integer
    Function WritePacketDef(ByVal Name As String, ByVal Data() As Byte) As Integer
    Function WritePacketDef(ByVal Name As String) As Integer
    Function WritePacketCol(ByVal Name As String) As Integer
    Function WritePacketCol(ByVal Name As String, ByVal ParameterData() As Byte) As Integer
    Function WriteFile(ByVal FileName As String, ByVal PacketDef As String, Optional ByVal Interval As Integer = 0) As Integer
    Function WriteFile(ByVal FileName As String, ByVal ChunkSize As Integer, Optional ByVal Interval As Integer = 0) As Integer

    ''' <summary>
    ''' Buffer is ByRef, so the callee may replace the caller's array, as the emulated device does
    ''' when it resizes it.
    ''' </summary>
    Function Read(ByRef Buffer() As Byte, ByVal BytesToRead As Integer, Optional ByRef BytesRead As Integer = 0) As Integer
    Function Read(ByRef SingleByte As Byte, Optional ByRef BytesRead As Integer = 0) As Integer
    Function Read(ByRef Str As String, ByVal BytesToRead As Integer, Optional ByRef BytesRead As Integer = 0) As Integer
    Function ReadPacketDef(ByRef Name As String, ByRef Data() As Byte, Optional ByRef DataBytesRead As Integer = 0) As Integer
    Function ReadPacketDef(ByRef Name As String, ByRef Data As String) As Integer

    Function LogFileWrite(ByVal Direction As DIRECTION, ByVal Text As String) As Integer
    Function LogFileFlush(ByVal Direction As DIRECTION) As Integer

    Function GetPacketDef(ByVal Name As String) As Packets.PacketDef

    ''' <summary>
    ''' Buffers are passed ByRef along with a count; only the first BytesReceived or BytesWritten
    ''' entries are meaningful.
    ''' </summary>
    Sub OnRawDataReceived(ByRef Buffer() As Byte, ByVal BytesReceived As Integer)
    Sub OnRawDataWritten(ByRef Buffer() As Byte, ByVal BytesWritten As Integer)
    Sub OnPacketDataReceived(ByVal Def As Packets.PacketDef, ByRef Data() As Byte, ByVal Count As Integer)
    Sub OnPacketDataWritten(ByVal Def As Packets.PacketDef, ByRef Data() As Byte, ByVal Count As Integer)
    Sub OnUnknownPacketByteReceived()
    Sub OnUnknownPacketByteWritten()
    Sub OnNetServerStarted()
    Sub OnNetServerStopped()
    Sub OnNetServerClientConnected(ByRef NetClient As REMOTE.NetClient)
    Sub OnNetServerClientDisconnected(ByRef NetClient As REMOTE.NetClient)
    Sub OnPlaybackStarted()
    Sub OnPlaybackStopped()

    Function ToString() As String

End Interface
