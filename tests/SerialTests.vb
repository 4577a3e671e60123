Imports Raldemex.Interface.Device
Imports Xunit

''' <summary>
''' L9 through the kernel32 stand-in, which maps COM ports to paths named by SERIAL_PORTS: here
''' one end of a pseudo-terminal pair that socat makes.
''' </summary>
Public Class SerialTests

    ''' <summary>
    ''' Deletes stale links, starts socat, waits for both links, then points SERIAL_PORTS at ttyA.
    ''' Each test calls it first and kills the returned process in its Finally block.
    ''' </summary>
    Private Shared Function Pair() As Process
        ' Old links are removed first, so the wait loop below succeeds only after this socat has
        ' made fresh ones. File.Delete does not throw when the file is absent.
        IO.File.Delete(TestFiles.Folder & "ttyA")
        IO.File.Delete(TestFiles.Folder & "ttyB")
        ' With raw and echo=0, bytes written to one pty come out of the other unchanged and are
        ' not echoed back.
        Dim Socat As Process = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & TestFiles.Folder & "ttyA pty,raw,echo=0,link=" & TestFiles.Folder & "ttyB") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' Waits up to 100 × 20 ms = 2 s. If the links never appear, the loop just ends and the
        ' test goes on to fail later.
        For i As Integer = 1 To 100
            If IO.File.Exists(TestFiles.Folder & "ttyA") AndAlso IO.File.Exists(TestFiles.Folder & "ttyB") Then Exit For
            Threading.Thread.Sleep(20)
        Next
        ' Two entries are mapped, so Refresh lists two ports; both name the ttyA end, and ttyB is
        ' left for the test to drive.
        Environment.SetEnvironmentVariable("SERIAL_PORTS", "COM1=" & TestFiles.Folder & "ttyA,COM2=" & TestFiles.Folder & "ttyA")
        Return Socat
    End Function

    <Fact>
    Public Sub BytesGoBothWaysThroughAMappedPort()
        Dim Socat As Process = Pair()
        ' Reading and writing take a stream each: one stream that does both rewrites what it read.
        Dim OtherEnd As New IO.FileStream(TestFiles.Folder & "ttyB", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite, 1)
        ' A buffer size of 1 keeps FileStream from holding written bytes back, so each Write
        ' reaches socat once flushed.
        Dim OtherEndIn As New IO.FileStream(TestFiles.Folder & "ttyB", IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite, 1)
        Try
            Dim Group As IDeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.SERIAL)
            Dim Received As New List(Of Byte), Got(2) As Byte
            Assert.Equal(0, Group.Refresh())
            ' Each mapped name from SERIAL_PORTS shows up as a device's Serial, in index order.
            Assert.Equal(New String() {"COM1", "COM2"}, New String() {Group(0).Serial, Group(1).Serial})
            Dim Port As SERIAL.Device = Group("COM1")
            ' The event may be raised off the test thread, so appends to Received are locked.
            AddHandler Port.RawDataReceived, Sub(s, e)
                                                 SyncLock Received
                                                     ' e.Bytes can be longer than the data received, so
                                                     ' only the first e.Count bytes are kept.
                                                     Received.AddRange(e.Bytes.Take(e.Count))
                                                 End SyncLock
                                             End Sub
            Port.BaudRate = 19200
            Port.Parity = DATA_PARITY.EVEN_PARITY
            Port.DataBits = 7
            Port.StopBit = DATA_STOP_BITS.STOP_BIT_2
            Port.ReadMonitor = True

            Assert.Equal(0, Port.Open())
            ' The test expects &HFF to reach ttyB intact even with DataBits set to 7.
            Assert.Equal(0, Port.Write(New Byte() {&H41, &H42, &HFF}))
            ' All three bytes are expected from a single Read call.
            Assert.Equal(3, OtherEnd.Read(Got, 0, 3))
            Assert.Equal(New Byte() {&H41, &H42, &HFF}, Got)
            OtherEndIn.Write(New Byte() {1, 2, 3}, 0, 3)
            OtherEndIn.Flush()
            ' Polls for up to 2 s until the handler has collected the three bytes written to ttyB.
            For i As Integer = 1 To 100
                If Received.Count = 3 Then Exit For
                Threading.Thread.Sleep(20)
            Next
            Assert.Equal(New Byte() {1, 2, 3}, Received.ToArray)

            Port.Rts = True
            Port.Dtr = True
            Assert.Equal(0, Port.Purge(DEVICE_PURGE_BUFFER.BOTH))
            Assert.Equal(0, Port.Close())
        Finally
            ' Disposing both streams and killing socat removes the ptys before the next test calls
            ' Pair again.
            OtherEnd.Dispose()
            OtherEndIn.Dispose()
            Socat.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub APortThatIsNoLongerMappedFailsToOpen()
        Dim Socat As Process = Pair()
        Try
            Dim Group As IDeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.SERIAL)
            Group.Refresh()
            Dim Port As IDevice = Group("COM2")
            Dim Errors As New List(Of Integer)
            AddHandler Port.DeviceError, Sub(s, e) Errors.Add(e.Error)

            ' The group still holds COM2 from the earlier Refresh, but the mapping no longer names
            ' it, so Open cannot resolve a path.
            Environment.SetEnvironmentVariable("SERIAL_PORTS", "COM1=" & TestFiles.Folder & "ttyA")
            Assert.Equal(DEV_ERROR.DEVICE_OPEN_FAILED, CType(Port.Open(), DEV_ERROR))
            Assert.Equal(DEV_STATUS.PROBLEM, Port.Status)
            ' The failure is also raised once through DeviceError, with the same code that Open
            ' returned.
            Assert.Equal(New Integer() {DEV_ERROR.DEVICE_OPEN_FAILED}, Errors.ToArray)
            ' Reset on the failed port is expected to return 13.
            Assert.Equal(13, Port.Reset())
        Finally
            Socat.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ADirectReadIsCountedAndDecoded()
        Dim Socat As Process = Pair()
        Dim OtherEndIn As New IO.FileStream(TestFiles.Folder & "ttyB", IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite, 1)
        Try
            Dim Group As IDeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.SERIAL)
            Group.Refresh()
            Dim Port As IDevice = Group("COM1")
            Dim Raw As New List(Of String), Name As String = Nothing, Data() As Byte = Nothing
            AddHandler Port.RawDataReceived, Sub(s, e) Raw.Add(BitConverter.ToString(e.Bytes, 0, e.Count))
            ' The definition file names a packet STATUS that begins with header byte A5 and
            ' carries 2 data bytes.
            Assert.Equal(0, Port(DIRECTION.READ).Load(TestFiles.Write("serialdefs.xml", "<packetdefmanager><packetdef name=""STATUS"" header=""A5"" datalength=""2""/></packetdefmanager>")))
            Assert.Equal(0, Port.Open())
            ' A5 01 02 is the header followed by exactly the two data bytes the definition asks
            ' for.
            OtherEndIn.Write(New Byte() {&HA5, 1, 2}, 0, 3)
            OtherEndIn.Flush()
            ' A fixed 100 ms pause gives the port time to receive the bytes before the direct
            ' read.
            Threading.Thread.Sleep(100)

            ' Name and Data come back through ByRef arguments. The header is stripped, so Data
            ' holds only 01 02.
            Port.ReadPacketDef(Name, Data)
            Assert.Equal("STATUS", Name)
            Assert.Equal(New Byte() {1, 2}, Data)
            ' The count includes the header byte: 1 + 2 = 3.
            Assert.Equal(3L, Port.TotalBytesRead)
            ' BitConverter.ToString joins the bytes of one event with dashes. Three separate
            ' entries therefore mean three one-byte events, whereas a single event would have
            ' given {"A5-01-02"}.
            Assert.Equal(New String() {"A5", "01", "02"}, Raw.ToArray)
            Assert.Equal(0, Port.Close())
        Finally
            OtherEndIn.Dispose()
            Socat.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub APortOpensWithSpaceParity()
        Dim Socat As Process = Pair()
        Try
            Dim Group As IDeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.SERIAL)
            Group.Refresh()
            Dim Port As SERIAL.Device = Group("COM1")
            ' Parity is set before Open, and the test only checks that opening and closing succeed
            ' with it.
            Port.Parity = DATA_PARITY.SPACE_PARITY

            Assert.Equal(0, Port.Open())
            Assert.Equal(0, Port.Close())
        Finally
            Socat.Kill()
        End Try
    End Sub

End Class
