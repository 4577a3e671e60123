Imports Raldemex.Interface.Device
Imports Xunit

''' <summary>
''' L7: a REMOTE device reads and writes an emulated device through its net servers. run-tests.sh
''' runs the tests in a network namespace of their own, where this host's address is loopback.
''' </summary>
Public Class RemoteTests

    ''' <summary>
    ''' Polls up to 200 times, 10 ms apart (about 2 s), for at least Times exact matches, and
    ''' returns False if they do not arrive so that Assert.True fails; the lock is needed because
    ''' Note adds entries from event threads.
    ''' </summary>
    Private Shared Function WaitFor(ByVal Seen As List(Of String), ByVal Text As String, Optional ByVal Times As Integer = 1) As Boolean
        For i As Integer = 1 To 200
            SyncLock Seen
                If Seen.FindAll(Function(t) t = Text).Count >= Times Then Return True
            End SyncLock
            Threading.Thread.Sleep(10)
        Next
        Return False
    End Function

    ''' <summary>
    ''' Handlers raised by server and client threads add here, under the same lock WaitFor takes.
    ''' </summary>
    Private Shared Sub Note(ByVal Seen As List(Of String), ByVal Text As String)
        SyncLock Seen
            Seen.Add(Text)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The served device, its servers started by its configuration, and a REMOTE device in another
    ''' manager whose configuration points it at them.
    ''' </summary>
    Private Shared Function Connect(ByVal Seen As List(Of String), ByRef Served As EMULATION.Device) As IDevice
        ' Separate managers for the serving side and the client side.
        Dim Server As New DeviceManager, Client As New DeviceManager
        Served = Server.AddDeviceGroup(DEV_TYPE.EMULATION).AddDevice("S1")
        Dim ServedDevice As EMULATION.Device = Served
        AddHandler Served.NetServerStarted, Sub(s, e) Note(Seen, "started")
        AddHandler Served.NetServerClientConnected, Sub(s, e) Note(Seen, "connected")
        AddHandler Served.NetServerClientDisconnected, Sub(s, e) Note(Seen, "disconnected")
        AddHandler Served.RawDataWritten, Sub(s, e) Note(Seen, "served wrote " & BitConverter.ToString(e.Bytes, 0, e.Count))
        ' netstart starts the served device's Rx and Tx net servers, each raising "started".
        Assert.Equal(0, Server.Load(TestFiles.Write("served.xml", "<devicemanager><devicegroup type=""0""><device serial=""S1"" readmonitor=""true"" netstart=""true"" open=""true""/></devicegroup></devicemanager>")))
        Assert.True(Served.RxNetServer.Running)

        ' Group type 1 holds the REMOTE device R1, pointed at the served device's Rx and Tx server
        ' addresses and ports.
        Assert.Equal(0, Client.Load(TestFiles.Write("remote.xml", "<devicemanager><devicegroup type=""1""><device serial=""R1"" open=""true""" & _
            " netstart=""true"" rxipaddress=""" & Served.RxNetServer.IPAddress & """ rxport=""" & Served.RxNetServer.Port & """" & _
            " txipaddress=""" & Served.TxNetServer.IPAddress & """ txport=""" & Served.TxNetServer.Port & """/></devicegroup></devicemanager>")))
        ' Looked up by the serial given in the configuration.
        Dim Remote As IDevice = Client("R1")
        AddHandler Remote.RawDataReceived, Sub(s, e) Note(Seen, "remote read " & BitConverter.ToString(e.Bytes, 0, e.Count))
        AddHandler Remote.RawDataWritten, Sub(s, e) Note(Seen, "remote wrote " & BitConverter.ToString(e.Bytes, 0, e.Count))
        ' open="true" in the configuration has already opened it.
        Assert.Equal(DEV_STATUS.OPEN, Remote.Status)
        ' One client connects to each of the two servers.
        Assert.True(WaitFor(Seen, "connected", 2))
        Return Remote
    End Function

    <Fact>
    Public Sub BytesGoBothWaysThroughARemoteDevice()
        Dim Seen As New List(Of String), Served As EMULATION.Device = Nothing
        Dim Remote As IDevice = Connect(Seen, Served)

        ' Bytes read by the served device reach the remote device as bytes read.
        Served.RaiseRawDataRecieved(New Byte() {1, 2, 3}, 3)
        Assert.True(WaitFor(Seen, "remote read 01-02-03"))
        ' Bytes written by the served device reach the remote device as bytes written.
        Served.Write(New Byte() {4, 5})
        Assert.True(WaitFor(Seen, "remote wrote 04-05"))
        ' A remote write is carried back and written by the served device.
        Assert.Equal(0, Remote.Write(New Byte() {9, 8}))
        Assert.True(WaitFor(Seen, "served wrote 09-08"))
        ' Each of the two servers started once.
        Assert.Equal(2, Seen.FindAll(Function(t) t = "started").Count)
        Assert.Equal(0, Remote.Close())
        ' Writing to the closed remote device returns 13.
        Assert.Equal(13, Remote.Write(New Byte() {1}))

        ' Reopened at once, with a receive buffer larger than the default, it reads a long block.
        CType(Remote, REMOTE.Device).RxNetClient.BufferSize = 1000
        Assert.Equal(0, Remote.Open())
        ' 4 = the two first connections plus the two made on reopening.
        Assert.True(WaitFor(Seen, "connected", 4))
        Served.RaiseRawDataRecieved(Enumerable.Repeat(CByte(7), 600).ToArray, 600)
        ' All 600 bytes must arrive as a single RawDataReceived entry.
        Assert.True(WaitFor(Seen, "remote read " & BitConverter.ToString(Enumerable.Repeat(CByte(7), 600).ToArray)))
    End Sub

    <Fact>
    Public Sub ARemoteDeviceWhoseServerGoesAwayHasAProblem()
        Dim Seen As New List(Of String), Served As EMULATION.Device = Nothing
        Dim Remote As IDevice = Connect(Seen, Served)
        Dim Result As Integer

        ' Stopping both servers drops the remote device's connections.
        Served.RxNetServer.Running = False
        Served.TxNetServer.Running = False
        Assert.True(WaitFor(Seen, "disconnected"))
        ' Retries up to 50 times, 20 ms apart, until a failing write moves the device to PROBLEM;
        ' Result keeps that write's return value.
        For i As Integer = 1 To 50
            Result = Remote.Write(New Byte() {7})
            If Remote.Status = DEV_STATUS.PROBLEM Then Exit For
            Threading.Thread.Sleep(20)
        Next
        Assert.Equal(DEV_STATUS.PROBLEM, Remote.Status)
        Assert.Equal(DEV_ERROR.WRITE_FAILED, CType(Result, DEV_ERROR))
        ' Each server's client leaves once, also when its pending receive fails afterwards.
        Threading.Thread.Sleep(200)
        ' Two disconnections in total, one per server, even after the wait.
        Assert.Equal(2, Seen.FindAll(Function(t) t = "disconnected").Count)
    End Sub

    ''' <summary>
    ''' An open emulated device whose Rx net server, on a port of its own, relays what it reads.
    ''' </summary>
    Private Shared Function Served(ByVal Seen As List(Of String), ByVal Port As Integer) As EMULATION.Device
        ' A new manager of its own; only the Rx server is started, after Open, on the port given.
        Dim Device As EMULATION.Device = New DeviceManager().AddDeviceGroup(DEV_TYPE.EMULATION).AddDevice("S1")
        AddHandler Device.NetServerClientConnected, Sub(s, e) Note(Seen, "connected")
        AddHandler Device.NetServerClientDisconnected, Sub(s, e) Note(Seen, "disconnected")
        Device.ReadMonitor = True
        Device.Open()
        Device.RxNetServer.Port = Port
        Device.RxNetServer.Running = True
        Return Device
    End Function

    <Fact>
    Public Sub AClientThatHangsUpLeavesTheServer()
        Dim Seen As New List(Of String)
        ' Each test uses its own port, 5790 or 5791, so their servers do not clash.
        Dim Device As EMULATION.Device = Served(Seen, 5790)
        ' A plain TCP client stands in for a remote device.
        Dim Client As New Net.Sockets.TcpClient(Device.RxNetServer.IPAddress, Device.RxNetServer.Port)
        Assert.True(WaitFor(Seen, "connected"))

        Client.Close()
        Assert.True(WaitFor(Seen, "disconnected"))
        ' The hung-up client has been removed from the server's list.
        Assert.Equal(0, Device.RxNetServer.ClientCount)
    End Sub

    <Fact>
    Public Sub RelayingGoesOnToTheClientsThatStay()
        Dim Seen As New List(Of String)
        Dim Device As EMULATION.Device = Served(Seen, 5791)
        ' Two clients; Gone is closed before anything is relayed.
        Dim Gone As New Net.Sockets.TcpClient(Device.RxNetServer.IPAddress, Device.RxNetServer.Port)
        Dim Stays As New Net.Sockets.TcpClient(Device.RxNetServer.IPAddress, Device.RxNetServer.Port)
        Dim Got(4) As Byte, Count, Read As Integer
        Assert.True(WaitFor(Seen, "connected", 2))

        Gone.Close()
        ' Five single bytes, 20 ms apart, each relayed on its own.
        For i As Byte = 1 To 5
            Device.RaiseRawDataRecieved(New Byte() {i}, 1)
            Threading.Thread.Sleep(20)
        Next
        ' A read that stalls for 2 s throws, so the test cannot hang.
        Stays.ReceiveTimeout = 2000
        Do
            ' Reads into Got at offset Count until all 5 bytes arrive or the stream ends, which
            ' Read shows by returning 0.
            Read = Stays.GetStream.Read(Got, Count, 5 - Count)
            Count += Read
        Loop While Read > 0 AndAlso Count < 5
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, Got)
        Stays.Close()
    End Sub

End Class
