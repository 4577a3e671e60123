' Implements the shared behavior for a device that moves bytes in two directions: subclasses do
' the real I/O through Read and Write, and the rest of the class builds on them. Subclasses must
' report each transfer through OnRawDataReceived or OnRawDataWritten. Those methods update
' counters, write raw logs, raise events, forward bytes to the per-direction NetServer and pass
' the bytes to that direction's PacketDefManager for decoding. Recognized packets come back
' through OnPacketDataReceived or OnPacketDataWritten, which count, log and raise packet events.
' Per-direction state (counters, log streams, definition managers) sits in two-slot arrays indexed
' by DIRECTION, and OnStatusChanged resets the counters and log streams whenever the device closes
' or fails.
Imports System.IO

Imports Raldemex.[Interface].Device.Packets
Imports Raldemex.[Interface].Device.REMOTE

''' <summary>
''' Abstract base for every device type; ComSourceInterfaces lets COM clients sink the events
''' declared by IDeviceEvents.
''' </summary>
<System.Runtime.InteropServices.ComSourceInterfaces(GetType(IDeviceEvents))> Public MustInherit Class BaseDevice
    Inherits System.ComponentModel.ExpandableObjectConverter
    Implements IDevice

    Public Event StatusChanged(ByVal sender As Object, ByVal e As StatusChangedEventArgs) Implements IDeviceEvents.StatusChanged
    Public Event RawDataReceived(ByVal sender As Object, ByVal e As RawDataEventArgs) Implements IDeviceEvents.RawDataReceived
    Public Event RawDataWritten(ByVal sender As Object, ByVal e As RawDataEventArgs) Implements IDeviceEvents.RawDataWritten
    Public Event DeviceError(ByVal sender As Object, ByVal e As DeviceErrorEventArgs) Implements IDeviceEvents.DeviceError
    Public Event PacketDataReceived(ByVal sender As Object, ByVal e As PacketDataEventArgs) Implements IDeviceEvents.PacketDataReceived
    Public Event PacketDataWritten(ByVal sender As Object, ByVal e As PacketDataEventArgs) Implements IDeviceEvents.PacketDataWritten
    Public Event DeviceReset(ByVal sender As Object, ByVal e As EventArgs) Implements IDeviceEvents.DeviceReset
    Public Event LogModeChanged(ByVal sender As Object, ByVal e As LogModeChangedEventArgs) Implements IDeviceEvents.LogModeChanged
    Public Event NetServerStarted(ByVal sender As Object, ByVal e As EventArgs) Implements IDeviceEvents.NetServerStarted
    Public Event NetServerStopped(ByVal sender As Object, ByVal e As EventArgs) Implements IDeviceEvents.NetServerStopped
    Public Event NetServerClientConnected(ByVal sender As Object, ByVal e As NetServerClientEventArgs) Implements IDeviceEvents.NetServerClientConnected
    Public Event NetServerClientDisconnected(ByVal sender As Object, ByVal e As NetServerClientEventArgs) Implements IDeviceEvents.NetServerClientDisconnected
    Public Event PlaybackStarted(ByVal sender As Object, ByVal e As EventArgs) Implements IDeviceEvents.PlaybackStarted
    Public Event PlaybackStopped(ByVal sender As Object, ByVal e As EventArgs) Implements IDeviceEvents.PlaybackStopped

    Private _DeviceGroup As IDeviceGroup
    Private _Name As String

    ''' <summary>
    ''' Set first in Dispose so that OnStatusChanged stops raising StatusChanged while the device
    ''' tears itself down.
    ''' </summary>
    Private _Disposing As Boolean

    ''' <summary>
    ''' Starts as CLOSED; subclasses must change it only through OnStatusChanged so that the open
    ''' time, counters and log files stay in step with it.
    ''' </summary>
    Protected pStatus As DEV_STATUS = DEV_STATUS.CLOSED
    Protected pSerial As String = ""
    Protected pDescription As String = ""
    ''' <summary>
    ''' Each two-slot counter array is indexed by DIRECTION, one slot for read and one for write,
    ''' and is zeroed whenever the status becomes CLOSED or PROBLEM.
    ''' </summary>
    Private _TotalBytes(1) As Long
    Private _TotalPackets(1) As Long
    Private _TotalUnknownPacketBytes(1) As Long
    Private _DeviceOpenTime As Date = Nothing
    Private _LogMode As DEV_LOG_MODE = DEV_LOG_MODE.NONE
    ''' <summary>
    ''' Log file stream and writer per direction. Raw logging writes bytes straight to _FS, while
    ''' packet logging and LogFileWrite wrap the same stream in _SW, so both kinds of output end up
    ''' in one file.
    ''' </summary>
    Private _FS(1) As FileStream
    Private _SW(1) As StreamWriter
    Protected pLogFileName(1) As String
    Private _LogTimeStamp As Boolean = False

    Private _PacketDefManager(1) As PacketDefManager
    Private _PacketColManager As PacketColManager
    Private _RxNetServer As NetServer
    Private _TxNetServer As NetServer

    Private _LastError As Integer = 0
    Private _Resource As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
    Private _Tag As Object

    ''' <summary>
    ''' Last packet decoded in the read direction; ReadPacketDef clears it and polls for it to
    ''' become set again.
    ''' </summary>
    Private _ReadPacket As Packet

    Public MustOverride Function Reset() As Integer Implements IDevice.Reset
    Public MustOverride Function Purge(ByVal Buffer As DEVICE_PURGE_BUFFER) As Integer Implements IDevice.Purge
    Public Overloads MustOverride Function Read(ByRef Buffer() As Byte, ByVal BytesToRead As Integer, Optional ByRef BytesRead As Integer = Nothing) As Integer Implements IDevice.Read
    Public Overloads MustOverride Function Write(ByVal Buffer() As Byte, Optional ByRef BytesWritten As Integer = Nothing) As Integer Implements IDevice.Write

    Protected MustOverride Sub Disposing()

#Region "Properties"
    Public Property Name() As String Implements IDevice.Name
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public ReadOnly Property DeviceGroup() As IDeviceGroup Implements IDevice.DeviceGroup
        Get
            Return _DeviceGroup
        End Get
    End Property

    Public ReadOnly Property Type() As DEV_TYPE Implements IDevice.Type
        Get
            Return _DeviceGroup.Type
        End Get
    End Property

    Public ReadOnly Property Serial() As String Implements IDevice.Serial
        Get
            Return pSerial
        End Get
    End Property


    Public ReadOnly Property Description() As String Implements IDevice.Description
        Get
            Return pDescription
        End Get
    End Property

    Public ReadOnly Property Status() As DEV_STATUS Implements IDevice.Status
        Get
            Return pStatus
        End Get
    End Property

    Public ReadOnly Property TotalBytesRead() As Long Implements IDevice.TotalBytesRead
        Get
            Return _TotalBytes(DIRECTION.READ)
        End Get
    End Property

    Public ReadOnly Property TotalBytesWritten() As Long Implements IDevice.TotalBytesWritten
        Get
            Return _TotalBytes(DIRECTION.WRITE)
        End Get
    End Property

    Public ReadOnly Property TotalPacketsRead() As Long Implements IDevice.TotalPacketsRead
        Get
            Return _TotalPackets(DIRECTION.READ)
        End Get
    End Property

    Public ReadOnly Property TotalPacketsWritten() As Long Implements IDevice.TotalPacketsWritten
        Get
            Return _TotalPackets(DIRECTION.WRITE)
        End Get
    End Property

    Public ReadOnly Property TotalUnknownPacketBytesRead() As Long Implements IDevice.TotalUnknownPacketBytesRead
        Get
            Return _TotalUnknownPacketBytes(DIRECTION.READ)
        End Get
    End Property

    Public ReadOnly Property TotalUnknownPacketBytesWritten() As Long Implements IDevice.TotalUnknownPacketBytesWritten
        Get
            Return _TotalUnknownPacketBytes(DIRECTION.WRITE)
        End Get
    End Property

    Public ReadOnly Property DeviceOpenDuration() As Long Implements IDevice.DeviceOpenDuration
        Get
            ' Reports 0 unless the device is open; otherwise gives whole seconds since the open,
            ' measured from the time stamped in OnStatusChanged.
            If pStatus <> DEV_STATUS.OPEN Or _DeviceOpenTime.Equals(CObj(Nothing)) Then Return Nothing
            Return DateDiff(DateInterval.Second, _DeviceOpenTime, Now)
        End Get
    End Property

    Public ReadOnly Property AverageBytesRead() As Long Implements IDevice.AverageBytesRead
        Get
            ' The guard also covers the first second after opening, when the duration is still 0,
            ' so no division by zero reaches the Long conversion.
            If DeviceOpenDuration = Nothing Then Return Nothing
            ' The Double result of / is rounded to a Long, e.g. 1000 bytes over 3 seconds gives
            ' 333.33, returned as 333.
            Return _TotalBytes(DIRECTION.READ) / DeviceOpenDuration
        End Get
    End Property

    Public ReadOnly Property AverageBytesWritten() As Long Implements IDevice.AverageBytesWritten
        Get
            If DeviceOpenDuration = Nothing Then Return Nothing
            Return _TotalBytes(DIRECTION.WRITE) / DeviceOpenDuration
        End Get
    End Property

    Public Property LogMode() As DEV_LOG_MODE Implements IDevice.LogMode
        Get
            Return _LogMode
        End Get
        Set(ByVal Value As DEV_LOG_MODE)
            ' Switching to NONE closes both log files at once; the event is raised even if the
            ' mode did not change.
            _LogMode = Value
            If _LogMode = DEV_LOG_MODE.NONE Then StopLogging()
            RaiseEvent LogModeChanged(Me, New LogModeChangedEventArgs(_LogMode))
        End Set
    End Property

    Public Property LogTimeStamp() As Boolean Implements IDevice.LogTimeStamp
        Get
            Return _LogTimeStamp
        End Get
        Set(ByVal Value As Boolean)
            _LogTimeStamp = Value
        End Set
    End Property

#Region "Extended Properties"
    Public ReadOnly Property LastError() As Integer Implements IDevice.LastError
        Get
            Return _LastError
        End Get
    End Property

    Public Property LogFileNameRead() As String Implements IDevice.LogFileNameRead
        Get
            Return pLogFileName(DIRECTION.READ)
        End Get
        Set(ByVal Value As String)
            ' A new file name is ignored while the device is open and logging, so an open log
            ' stream is never detached from the name it was created with.
            If pStatus = DEV_STATUS.OPEN And _LogMode <> DEV_LOG_MODE.NONE Then
            Else
                pLogFileName(DIRECTION.READ) = Value
            End If
        End Set
    End Property

    Public Property LogFileNameWrite() As String Implements IDevice.LogFileNameWrite
        Get
            Return pLogFileName(DIRECTION.WRITE)
        End Get
        Set(ByVal Value As String)
            ' Same rule as the read-side name: a new name is taken only when the device is closed
            ' or logging is off.
            If pStatus = DEV_STATUS.OPEN And _LogMode <> DEV_LOG_MODE.NONE Then
            Else
                pLogFileName(DIRECTION.WRITE) = Value
            End If
        End Set
    End Property

    Public ReadOnly Property PacketDefManager(ByVal Direction As DIRECTION) As PacketDefManager Implements IDevice.PacketDefManager
        Get
            Return _PacketDefManager(Direction)
        End Get
    End Property

    Public ReadOnly Property PacketColManager() As PacketColManager Implements IDevice.PacketColManager
        Get
            Return _PacketColManager
        End Get
    End Property

    Public ReadOnly Property RxNetServer() As REMOTE.NetServer Implements IDevice.RxNetServer
        Get
            Return _RxNetServer
        End Get
    End Property

    Public ReadOnly Property TxNetServer() As REMOTE.NetServer Implements IDevice.TxNetServer
        Get
            Return _TxNetServer
        End Get
    End Property

    Public Property Tag() As Object Implements IDevice.Tag
        Get
            Return _Tag
        End Get
        Set(ByVal Value As Object)
            _Tag = Value
        End Set
    End Property
#End Region
#End Region

#Region "Overloads"
#Region "Input"
    ''' <summary>
    ''' Wraps the single byte in a one-element buffer and copies it back, so the abstract Read sees
    ''' the same call shape as a block read.
    ''' </summary>
    Public Overloads Function Read(ByRef SingleByte As Byte, Optional ByRef BytesRead As Integer = Nothing) As Integer Implements IDevice.Read
        Dim Buffer(0) As Byte

        Buffer(0) = SingleByte
        Read = Read(Buffer, 1, BytesRead)
        SingleByte = Buffer(0)
    End Function

    Public Overloads Function Read(ByRef Str As String, ByVal BytesToRead As Integer, Optional ByRef BytesRead As Integer = Nothing) As Integer Implements IDevice.Read
        Dim b() As Byte
        Dim Ret As Integer

        ' Code page 1252 maps each byte to exactly one character, so the string length equals the
        ' byte count read.
        With System.Text.Encoding.GetEncoding(1252)
            ' b is passed ByRef as Nothing, so the overriding Read must supply the array whenever
            ' it returns 0 for success.
            b = Nothing
            Ret = Read(b, BytesToRead, BytesRead)
            ' A nonzero result is an error code; Str is left untouched in that case.
            If Ret = Nothing Then
                Str = .GetString(b)
                Return Nothing
            End If
        End With

        Return Ret
    End Function

    Public Overloads Function ReadPacketDef(ByRef Name As String, ByRef Data() As Byte, Optional ByRef DataBytesRead As Integer = Nothing) As Integer Implements IDevice.ReadPacketDef
        Dim SingleByte As Byte
        Dim Count As Integer

        ' Cleared first so that only a packet decoded during this call can end the loop;
        ' OnPacketDataReceived is the only place in this class that sets it.
        _ReadPacket = Nothing

        Read(SingleByte, Count)
        ' Reads one byte at a time until a read returns no byte or a packet has been decoded. This
        ' relies on the subclass Read calling OnRawDataReceived, which feeds the read-side
        ' decoder.
        While Count <> Nothing And _ReadPacket Is Nothing
            Read(SingleByte, Count)
        End While

        ' The function result stays 0 either way; a found packet shows only in the ByRef outputs,
        ' which are otherwise left unchanged.
        If Not _ReadPacket Is Nothing Then
            Name = _ReadPacket.PacketDef.Name
            Data = _ReadPacket.Data
            DataBytesRead = _ReadPacket.Data.Length
        End If
    End Function

    Public Overloads Function ReadPacketDef(ByRef Name As String, ByRef Data As String) As Integer Implements IDevice.ReadPacketDef
        Dim b() As Byte
        Dim Ret As Integer

        With System.Text.Encoding.GetEncoding(1252)
            b = Nothing
            Ret = ReadPacketDef(Name, b)
            ' A packet with no payload yields an empty Data string rather than Nothing.
            If Ret = Nothing Then
                If b Is Nothing Then
                    Data = ""
                Else
                    Data = .GetString(b)
                End If
                Return Nothing
            End If
        End With

        Return Ret
    End Function
#End Region

#Region "Output"
    Public Overloads Function Write(ByVal SingleByte As Byte, Optional ByRef BytesWritten As Integer = Nothing) As Integer Implements IDevice.Write
        Dim Buffer(0) As Byte

        Buffer(0) = SingleByte
        Write = Write(Buffer, BytesWritten)
    End Function

    Public Overloads Function Write(ByVal Str As String, Optional ByRef BytesWritten As Integer = Nothing) As Integer Implements IDevice.Write
        With System.Text.Encoding.GetEncoding(1252)
            ' Characters are encoded with code page 1252, giving one byte per character, to match
            ' the string Read overload.
            Write = Write(.GetBytes(Str), BytesWritten)
        End With
    End Function

    Public Overloads Function WritePacketDef(ByVal Name As String, ByVal Data() As Byte) As Integer Implements IDevice.WritePacketDef
        Dim Def As PacketDef
        Dim BufferHeader() As Byte
        Dim Buffer() As Byte

        ' Write-side packets are looked up in the read definitions first, through GetPacketDef.
        Def = GetPacketDef(Name)
        ' Neither the read nor the write definitions have this name.
        If Def Is Nothing Then Return DEV_ERROR.PACKET_NAME_NOT_FOUND

        ' The packet is built as header, then payload, then the terminator if the definition is
        ' TERMINATED. For example, a 2-byte header and 3 data bytes give 5 bytes, or 6 with a
        ' terminator.
        BufferHeader = Def.Header
        If Not Data Is Nothing Then
            ReDim Buffer(BufferHeader.Length + Data.Length - 1)
            Array.Copy(BufferHeader, 0, Buffer, 0, BufferHeader.Length)
            Array.Copy(Data, 0, Buffer, BufferHeader.Length, Data.Length)
        Else
            ReDim Buffer(BufferHeader.Length - 1)
            Array.Copy(BufferHeader, 0, Buffer, 0, BufferHeader.Length)
        End If
        If Def.Type = DEFINITION_FORMAT.TERMINATED Then
            ' The new upper bound equals the old length, so the array grows by exactly one slot
            ' for the terminator.
            ReDim Preserve Buffer(Buffer.Length)
            Buffer(Buffer.Length - 1) = Def.Terminator
        End If

        WritePacketDef = Write(Buffer)
    End Function

    Public Overloads Function WritePacketDef(ByVal Name As String) As Integer Implements IDevice.WritePacketDef
        Return WritePacketDef(Name, Nothing)
    End Function

    Public Overloads Function WritePacketCol(ByVal Name As String) As Integer Implements IDevice.WritePacketCol
        Return WritePacketCol(Name, Nothing)
    End Function

    Public Overloads Function WritePacketCol(ByVal Name As String, ByVal ParameterData() As Byte) As Integer Implements IDevice.WritePacketCol
        Dim Col As PacketCol

        ' The collection's own Write produces the result; this method only maps an unknown name to
        ' OBJECT_NOT_IN_COLLECTION.
        Col = _PacketColManager(Name)
        ' No collection has this name.
        If Col Is Nothing Then Return DEV_ERROR.OBJECT_NOT_IN_COLLECTION

        WritePacketCol = Col.Write(ParameterData)
    End Function

    Public Overloads Function WriteFile(ByVal FileName As String, ByVal PacketDef As String, Optional ByVal Interval As Integer = Nothing) As Integer Implements IDevice.WriteFile
        ' Only write-side definitions are searched here, unlike WritePacketDef, which also falls
        ' back to read-side ones.
        Dim Def As Packets.PacketDef = _PacketDefManager(DIRECTION.WRITE).GetPacketDef(PacketDef)
        Dim File As New Packets.File(FileName, Def, Interval)
        Return File.Write()
    End Function

    Public Overloads Function WriteFile(ByVal FileName As String, ByVal ChunkSize As Integer, Optional ByVal Interval As Integer = Nothing) As Integer Implements IDevice.WriteFile
        ' This overload passes the device itself and a chunk size to the File helper instead of a
        ' packet definition.
        Dim File As New Packets.File(Me, FileName, ChunkSize, Interval)
        Return File.Write()
    End Function
#End Region

#Region "Logging"
    Public Function LogFileWrite(ByVal Direction As DIRECTION, ByVal Text As String) As Integer Implements IDevice.LogFileWrite
        ' Returns CANNOT_WRITE_TO_FILE unless a packet log mode is active. Text is only written in the same modes
        ' that LogPacketData uses.
        If _LogMode = DEV_LOG_MODE.NONE Or _LogMode = DEV_LOG_MODE.RAW_READ Or _LogMode = DEV_LOG_MODE.RAW_READ_WRITE Or _LogMode = DEV_LOG_MODE.RAW_WRITE Then Return DEV_ERROR.CANNOT_WRITE_TO_FILE

        If _SW(Direction) Is Nothing Then
            Try
                ' FileMode.Create truncates any existing file. The stream and writer are
                ' shared with LogPacketData, so free text and packet lines go into the same
                ' file. A file that raw logging opened gets its writer here.
                If _FS(Direction) Is Nothing Then _FS(Direction) = New FileStream(_DeviceGroup.DeviceManager.LogPath & pLogFileName(Direction), FileMode.Create)
                _SW(Direction) = New StreamWriter(_FS(Direction))
            Catch ex As Exception
                OnDeviceError(DEV_ERROR.CANNOT_CREATE_FILE, "Cannot Create Log File")
                ' Returns 0 even though the file could not be created. The failure is reported
                ' only through CANNOT_CREATE_FILE and LastError.
                Return Nothing
            End Try
        End If

        ' Trimming happens before the escape sequences are expanded, so a trailing literal \n
        ' survives as a real line break.
        Text = Text.Trim
        ' Replaces the two-character text sequences \n and \t, not real control characters, with
        ' CRLF and tab.
        Text = Text.Replace("\n", vbCrLf)
        Text = Text.Replace("\t", vbTab)

        ' The stamp is the time elapsed since the device was opened, and it is prefixed to every
        ' line of the text.
        If _LogTimeStamp = True Then
            Dim Stamp As String
            Dim Span As TimeSpan

            Span = Now.Subtract(_DeviceOpenTime)
            Stamp = Span.ToString & vbTab
            Text = Stamp & Text
            Text = Text.Replace(vbCrLf, vbCrLf & Stamp)
            ' Removes the stamp left after a final line break. For example, with stamp S, "a\nb\n"
            ' becomes "S a CRLF S b CRLF S", and the cut at the last S leaves "S a CRLF S b CRLF".
            If Text.EndsWith(vbCrLf & Stamp) Then Text = Text.Substring(0, InStrRev(Text, Stamp) - 1)
        End If

        If Not _SW(Direction) Is Nothing Then _SW(Direction).Write(Text)

        Return Nothing
    End Function

    Public Function LogFileFlush(ByVal Direction As DIRECTION) As Integer Implements IDevice.LogFileFlush
        ' The writer is flushed before the stream so that buffered text reaches the stream and
        ' then the file.
        If Not _SW(Direction) Is Nothing Then _SW(Direction).Flush()
        If Not _FS(Direction) Is Nothing Then _FS(Direction).Flush()
        Return Nothing
    End Function
#End Region

#Region "Extended Functions"
    Public Function GetPacketDef(ByVal Name As String) As PacketDef Implements IDevice.GetPacketDef
        ' Read definitions are searched before write definitions, so a name defined in both
        ' directions resolves to the read definition.
        GetPacketDef = _PacketDefManager(DIRECTION.READ).GetPacketDef(Name)
        If Not GetPacketDef Is Nothing Then Return GetPacketDef
        GetPacketDef = _PacketDefManager(DIRECTION.WRITE).GetPacketDef(Name)
    End Function
#End Region
#End Region

#Region "Public"
    ''' <summary>
    ''' The base only signals the status change; overrides open the hardware first and are expected
    ''' to call this or OnStatusChanged.
    ''' </summary>
    Public Overridable Function Open() As Integer Implements IDevice.Open
        OnStatusChanged(DEV_STATUS.OPEN)
        Return Nothing
    End Function

    ''' <summary>
    ''' Reaching CLOSED through OnStatusChanged also zeroes the counters and closes the log files.
    ''' </summary>
    Public Overridable Function Close(Optional ByVal Force As Boolean = False) As Integer Implements IDevice.Close
        OnStatusChanged(DEV_STATUS.CLOSED)
        Return Nothing
    End Function

    ''' <summary>
    ''' Any device with no serial shows as "Unknown".
    ''' </summary>
    Public NotOverridable Overrides Function ToString() As String Implements IDevice.ToString
        'Overridden so it cannot change
        If pSerial = "" Then Return "Unknown"
        Return pSerial
    End Function
#End Region

#Region "Protected"
    Protected Sub OnStatusChanged(ByVal Status As DEV_STATUS)
        'Must be manually called when device status changes

        If Status = pStatus Then Exit Sub

        ' Opening stamps the time used for durations, averages and log timestamps; closing or
        ' failing clears it, zeroes every counter and closes both log files.
        Select Case Status
            Case DEV_STATUS.OPEN
                _DeviceOpenTime = Now
            Case DEV_STATUS.CLOSED, DEV_STATUS.PROBLEM
                _DeviceOpenTime = Nothing
                _TotalBytes(DIRECTION.READ) = Nothing
                _TotalBytes(DIRECTION.WRITE) = Nothing
                _TotalPackets(DIRECTION.READ) = Nothing
                _TotalPackets(DIRECTION.WRITE) = Nothing
                _TotalUnknownPacketBytes(DIRECTION.READ) = Nothing
                _TotalUnknownPacketBytes(DIRECTION.WRITE) = Nothing
                StopLogging()
        End Select

        ' The status is stored before the event is raised, so handlers that read Status see the
        ' new value.
        pStatus = Status

        If _Disposing Then Return
        RaiseEvent StatusChanged(Me, New StatusChangedEventArgs(Status))
    End Sub

    Protected Sub OnRawDataReceived(ByRef Buffer() As Byte, ByVal BytesReceived As Integer) Implements IDevice.OnRawDataReceived
        'Must be manually called after data is read
        'BytesReceived can be less than Buffer.Length

        If BytesReceived <= 0 Then Exit Sub
        ' The order matters: count, raw log, raw event, network forward, then decode. Packet
        ' events from decoding therefore arrive after the raw event for the same bytes.
        _TotalBytes(DIRECTION.READ) += BytesReceived
        LogRawData(DIRECTION.READ, Buffer, BytesReceived)
        RaiseEvent RawDataReceived(Me, New RawDataEventArgs(Buffer, BytesReceived))
        If Not _RxNetServer Is Nothing Then
            ' Only the first BytesReceived bytes are forwarded, since the buffer may be larger
            ' than the data.
            If _RxNetServer.Running Then _RxNetServer.Write(Buffer, BytesReceived)
        End If
        ' Decoding is skipped entirely when no read definitions are loaded.
        If _PacketDefManager(DIRECTION.READ).Count > 0 Then _PacketDefManager(DIRECTION.READ).DecodeData(Buffer, BytesReceived)
    End Sub

    Protected Sub OnRawDataWritten(ByRef Buffer() As Byte, ByVal BytesWritten As Integer) Implements IDevice.OnRawDataWritten
        'Must be manually called after data is written
        'BytesWritten can be less than Buffer.Length

        If BytesWritten <= 0 Then Exit Sub
        _TotalBytes(DIRECTION.WRITE) += BytesWritten
        LogRawData(DIRECTION.WRITE, Buffer, BytesWritten)
        RaiseEvent RawDataWritten(Me, New RawDataEventArgs(Buffer, BytesWritten))
        If Not _TxNetServer Is Nothing Then
            ' Written bytes go to the separate transmit server, so remote listeners can tell the
            ' two directions apart.
            If _TxNetServer.Running Then _TxNetServer.Write(Buffer, BytesWritten)
        End If
        If _PacketDefManager(DIRECTION.WRITE).Count > 0 Then _PacketDefManager(DIRECTION.WRITE).DecodeData(Buffer, BytesWritten)
    End Sub

    Protected Sub OnPacketDataReceived(ByVal Def As PacketDef, ByRef Data() As Byte, ByVal Count As Integer) Implements IDevice.OnPacketDataReceived
        'Must be manually called after packet data is extracted
        'If Count > 1 then one handler call is made on the last receipt

        Dim Packet As New Packet(Def, Data, "")

        If Not Def Is Nothing Then
            _TotalPackets(DIRECTION.READ) += Count

            If Def.LogEnabled Then LogPacketData(DIRECTION.READ, Packet, Count)

            ' Stored before the EventEnabled check, so ReadPacketDef still sees packets whose
            ' events are turned off.
            _ReadPacket = Packet

            If Not Def.EventEnabled Then Return
            RaiseEvent PacketDataReceived(Me, New PacketDataEventArgs(Packet, Count))
        Else
            ' Data that matched no definition goes to the separate unknown-data log, not to the
            ' packet log.
            LogUnknownData(DIRECTION.READ, Data, Count)
        End If
    End Sub

    Protected Sub OnPacketDataWritten(ByVal Def As PacketDef, ByRef Data() As Byte, ByVal Count As Integer) Implements IDevice.OnPacketDataWritten
        'Must be manually called after packet data is decoded
        'If Count > 1 then only one handler call is made but multiple packets _TotalPackets still incremented

        Dim Packet As New Packet(Def, Data, "")

        If Not Def Is Nothing Then
            _TotalPackets(DIRECTION.WRITE) += Count

            If Def.LogEnabled Then LogPacketData(DIRECTION.WRITE, Packet, Count)

            ' Logging and counting have already happened, so turning off events hides only the
            ' event.
            If Not Def.EventEnabled Then Return
            RaiseEvent PacketDataWritten(Me, New PacketDataEventArgs(Packet, Count))
        Else
            LogUnknownData(DIRECTION.WRITE, Data, Count)
        End If
    End Sub

    Public Sub OnUnknownPacketByteReceived() Implements IDevice.OnUnknownPacketByteReceived
        'Must be Manually Called when an Unknown Byte is Received
        _TotalUnknownPacketBytes(DIRECTION.READ) += 1
    End Sub

    Public Sub OnUnknownPacketByteWritten() Implements IDevice.OnUnknownPacketByteWritten
        'Must be Manually Called when an Unknown Byte is Written
        _TotalUnknownPacketBytes(DIRECTION.WRITE) += 1
    End Sub

    Protected Sub OnDeviceError(ByVal [Error] As Long, ByVal ErrorString As String)
        'Must be manually called when an error occurs
        _LastError = [Error]
        RaiseEvent DeviceError(Me, New DeviceErrorEventArgs([Error], ErrorString))
    End Sub

    Protected Sub OnDeviceReset()
        'Must be manually called when a device has been reset
        'Tasks specific to device models should be completed prior to calling this
        RaiseEvent DeviceReset(Me, New EventArgs)
    End Sub

    Protected Sub OnNetServerStarted() Implements IDevice.OnNetServerStarted
        'Must be manually called when a NetServer is started
        RaiseEvent NetServerStarted(Me, New EventArgs)
    End Sub

    Protected Sub OnNetServerStopped() Implements IDevice.OnNetServerStopped
        'Must be manually called when a NetServer has been stopped
        RaiseEvent NetServerStopped(Me, New EventArgs)
    End Sub

    Protected Sub OnNetServerClientConnected(ByRef NetClient As NetClient) Implements IDevice.OnNetServerClientConnected
        'Must be manually called when a NetClient connects to a NetServer
        RaiseEvent NetServerClientConnected(Me, New NetServerClientEventArgs(NetClient))
    End Sub

    Protected Sub OnNetServerClientDisconnected(ByRef NetClient As NetClient) Implements IDevice.OnNetServerClientDisconnected
        'Must be manually called when a NetClient has disconnected from a NetServer
        RaiseEvent NetServerClientDisconnected(Me, New NetServerClientEventArgs(NetClient))
    End Sub

    Protected Sub OnPlaybackStarted() Implements IDevice.OnPlaybackStarted
        'Must be manually called when a playback starts
        RaiseEvent PlaybackStarted(Me, New EventArgs)
    End Sub

    Protected Sub OnPlaybackStopped() Implements IDevice.OnPlaybackStopped
        'Must be manually called when a playback stops
        RaiseEvent PlaybackStopped(Me, New EventArgs)
    End Sub
#End Region

#Region "Internal"
    Friend Overridable Function LoadXML(ByRef xmlrd As System.Xml.XmlTextReader) As Integer
        'Specific properties and methods should be overridden and executed prior to calling the base

        With xmlrd
            ' A name of "*" leaves the current name unchanged.
            If Not .GetAttribute("name") Is Nothing AndAlso .GetAttribute("name") <> "*" Then _Name = .GetAttribute("name")
            ' The attribute strings are converted implicitly to the enum, Boolean and port types.
            If Not .GetAttribute("logmode") Is Nothing Then _LogMode = .GetAttribute("logmode")
            If Not .GetAttribute("logtimestamp") Is Nothing Then _LogTimeStamp = .GetAttribute("logtimestamp")
            ' Net server settings are skipped for REMOTE.Device instances.
            If Not .GetAttribute("rxport") Is Nothing And Not TypeOf Me Is REMOTE.Device Then _RxNetServer.Port = .GetAttribute("rxport")
            If Not .GetAttribute("txport") Is Nothing And Not TypeOf Me Is REMOTE.Device Then _TxNetServer.Port = .GetAttribute("txport")
            If Not .GetAttribute("netstart") Is Nothing And Not TypeOf Me Is REMOTE.Device Then
                _RxNetServer.Running = .GetAttribute("netstart")
                _TxNetServer.Running = .GetAttribute("netstart")
            End If

            ' Opening is the last step, so the log mode and net settings read above are already in
            ' place when the device opens.
            If Not .GetAttribute("open") Is Nothing AndAlso .GetAttribute("open") Then Open()
        End With

        Return Nothing
    End Function
#End Region

#Region "Private"
    Private Sub LogRawData(ByVal Direction As DIRECTION, ByRef Buffer() As Byte, ByVal ByteCount As Integer)
        ' Raw modes write the bytes unchanged, with no timestamps or line breaks, in the
        ' directions that the mode names.
        If _LogMode = DEV_LOG_MODE.RAW_READ And Direction = DIRECTION.READ Or _
            _LogMode = DEV_LOG_MODE.RAW_READ_WRITE Or _
            _LogMode = DEV_LOG_MODE.RAW_WRITE And Direction = DIRECTION.WRITE Then

            If _FS(Direction) Is Nothing Then
                Try
                    ' FileMode.Create truncates any earlier file of the same name on the first
                    ' write after logging starts.
                    _FS(Direction) = New FileStream(_DeviceGroup.DeviceManager.LogPath & pLogFileName(Direction), FileMode.Create)
                Catch ex As Exception
                    OnDeviceError(DEV_ERROR.CANNOT_CREATE_FILE, "Cannot Create Log File")
                    Return
                End Try
            End If

            ' Only ByteCount bytes are written, since the buffer may be larger than the data.
            _FS(Direction).Write(Buffer, 0, ByteCount)
        End If
    End Sub

    Private Sub LogPacketData(ByVal Direction As DIRECTION, ByVal Packet As Packet, ByVal Count As Integer)
        Dim Str As String = ""

        If _LogMode = DEV_LOG_MODE.PACKET_READ And Direction = DIRECTION.READ Or _
            _LogMode = DEV_LOG_MODE.PACKET_READ_WRITE Or _
            _LogMode = DEV_LOG_MODE.PACKET_WRITE And Direction = DIRECTION.WRITE Then

            ' A file that raw logging opened has no writer yet, so one is made on it.
            If _SW(Direction) Is Nothing Then
                Try
                    If _FS(Direction) Is Nothing Then _FS(Direction) = New FileStream(_DeviceGroup.DeviceManager.LogPath & pLogFileName(Direction), FileMode.Create)
                    _SW(Direction) = New StreamWriter(_FS(Direction))
                Catch ex As Exception
                    OnDeviceError(DEV_ERROR.CANNOT_CREATE_FILE, "Cannot Create Log File")
                    Return
                End Try
            End If

            ' Each packet line has the form [elapsed time TAB] name TAB then either the repeat
            ' count or the payload.
            If _LogTimeStamp Then
                Dim Span As TimeSpan
                Span = Now.Subtract(_DeviceOpenTime)
                Str = Span.ToString & vbTab
            End If
            Str &= Packet.Name & vbTab

            ' A repeated packet logs its count instead of its data.
            If Count > 1 Then
                Str &= Count & vbTab
            Else
                If Not Packet.Data Is Nothing Then
                    If _PacketDefManager(Direction).DefinitionType = DEFINITION_TYPE.ASCII Then
                        With New System.Text.ASCIIEncoding
                            Str &= .GetString(Packet.Data, 0, Packet.Data.Length)
                        End With
                    Else
                        For i As Integer = 0 To Packet.Data.Length - 1
                            ' Each byte becomes two uppercase hex digits followed by a space, e.g.
                            ' bytes 10 and 255 give "0A FF" after the final trim.
                            Str &= Hex(Packet.Data(i)).PadLeft(2, "0") & " "
                        Next
                    End If
                End If
            End If

            _SW(Direction).Write(Str.Trim & vbCrLf)
        End If
    End Sub

    Private Sub LogUnknownData(ByVal Direction As DIRECTION, ByRef Data() As Byte, ByVal Count As Integer)
        Dim FS As FileStream
        Dim SW As StreamWriter
        Dim Str As String = ""
        Dim LogFileName As String

        ' The unknown-data log sits beside the main log, e.g. "rx.log" becomes "rx_UNKNOWN.log".
        LogFileName = pLogFileName(Direction).Replace(".log", "_UNKNOWN.log")

        ' Any log mode other than NONE turns this on, raw modes included, but only while
        ' definitions are loaded for that direction.
        If _LogMode <> DEV_LOG_MODE.NONE And _PacketDefManager(Direction).Count > 0 Then
            Try
                ' Opened in Append mode and closed after every line, so this file keeps growing
                ' across sessions and holds no open handle between writes.
                FS = New FileStream(_DeviceGroup.DeviceManager.LogPath & LogFileName, FileMode.Append)
                SW = New StreamWriter(FS)
            Catch ex As Exception
                OnDeviceError(DEV_ERROR.CANNOT_CREATE_FILE, "Cannot Create Log File")
                Return
            End Try

            For i As Integer = 0 To Data.Length - 1
                Str &= Hex(Data(i)).PadLeft(2, "0") & " "
            Next

            SW.Write(Str.Trim & vbCrLf)
            SW.Close()
            FS.Close()
        End If
    End Sub

    Private Sub StopLogging()
        If Not _FS(DIRECTION.READ) Is Nothing Then
            ' Closing the writer also closes its FileStream; the stream's own Close that follows
            ' then has no further effect. The BaseStream check skips a writer whose stream is
            ' already closed.
            If Not _SW(DIRECTION.READ) Is Nothing AndAlso Not _SW(DIRECTION.READ).BaseStream Is Nothing AndAlso _SW(DIRECTION.READ).BaseStream.CanWrite Then
                _SW(DIRECTION.READ).Close()
                _SW(DIRECTION.READ) = Nothing
            End If
            _FS(DIRECTION.READ).Close()
            _FS(DIRECTION.READ) = Nothing
        End If
        If Not _FS(DIRECTION.WRITE) Is Nothing Then
            If Not _SW(DIRECTION.WRITE) Is Nothing AndAlso Not _SW(DIRECTION.WRITE).BaseStream Is Nothing AndAlso _SW(DIRECTION.WRITE).BaseStream.CanWrite Then
                _SW(DIRECTION.WRITE).Close()
                _SW(DIRECTION.WRITE) = Nothing
            End If
            _FS(DIRECTION.WRITE).Close()
            _FS(DIRECTION.WRITE) = Nothing
        End If
    End Sub
#End Region

#Region "IDisposable"
    Public Sub Dispose() Implements IDisposable.Dispose
        'Make sure nothing is done from here on

        _Disposing = True
        ' The subclass releases its own resources first, then Close(True) moves the status to
        ' CLOSED.
        Disposing()
        Close(True)
        ' Called again in case the overriding Close never reached OnStatusChanged.
        StopLogging()
        If Not _RxNetServer Is Nothing Then _RxNetServer.Dispose()
        If Not _TxNetServer Is Nothing Then _TxNetServer.Dispose()

        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "New"
    Public Sub New(ByRef DeviceGroup As IDeviceGroup)
        _DeviceGroup = DeviceGroup
        ' One definition manager per direction, so read and write packets are decoded against
        ' separate definition sets.
        _PacketDefManager(DIRECTION.READ) = New PacketDefManager(Me, DIRECTION.READ)
        _PacketDefManager(DIRECTION.WRITE) = New PacketDefManager(Me, DIRECTION.WRITE)
        _PacketColManager = New PacketColManager(Me)
        ' REMOTE groups get no net servers, so _RxNetServer and _TxNetServer stay Nothing, and
        ' every use of them checks for that.
        If _DeviceGroup.Type <> DEV_TYPE.REMOTE Then
            _RxNetServer = New NetServer(Me)
            _TxNetServer = New NetServer(Me)
        End If
    End Sub
#End Region
End Class
