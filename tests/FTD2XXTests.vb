Imports Raldemex.Interface.Device
Imports Xunit

''' <summary>
''' L8 through the FTD2XX driver stand-in, which run-tests.sh sets up with devices FT0001 and
''' FT0002 and a folder for their files.
''' </summary>
Public Class FTD2XXTests

    ''' <summary>
    ''' The folder holds the files behind each device, FT0002.in for input and FT0002.out for
    ''' output. A "/" is appended so that names can be concatenated.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Environment.GetEnvironmentVariable("FTD2XX_DIR") & "/"

    ''' <summary>
    ''' Appending keeps any earlier bytes in the file. Bytes added here are what the device then
    ''' receives.
    ''' </summary>
    Private Shared Sub Feed(ByVal ParamArray Bytes() As Byte)
        Using Input As New IO.FileStream(Folder & "FT0002.in", IO.FileMode.Append)
            Input.Write(Bytes, 0, Bytes.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Received-data events may fire on a reader thread, so every addition to the shared list is
    ''' made under a lock.
    ''' </summary>
    Private Shared Sub Note(ByVal Seen As List(Of String), ByVal Text As String)
        SyncLock Seen
            Seen.Add(Text)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The list is polled every 10 ms for up to 200 tries, about 2 seconds. If the count is never
    ''' reached, it returns whatever was seen, so the assertion shows what is missing.
    ''' </summary>
    Private Shared Function WaitFor(ByVal Seen As List(Of String), ByVal Count As Integer) As String()
        For i As Integer = 1 To 200
            SyncLock Seen
                If Seen.Count >= Count Then Return Seen.ToArray
            End SyncLock
            Threading.Thread.Sleep(10)
        Next
        Return Seen.ToArray
    End Function

    <Fact>
    Public Sub DevicesAreListedOpenedWrittenAndRead()
        Dim Group As FTD2XX.DeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.FTD2XX)
        Dim Seen As New List(Of String)
        Dim Buffer() As Byte = Nothing, Count As Integer

        Assert.True(Group.DriverAvailable)
        ' Refresh returns 0 and lists the two devices, FT0001 and FT0002.
        Assert.Equal(0, Group.Refresh())
        Assert.Equal(2, Group.Count)
        Dim Device As FTD2XX.Device = Group("FT0002")
        Assert.Equal("Traffic Generator B", Device.Description)
        ' F7 has only a header, so the single byte F7 forms a whole packet.
        Assert.Equal(0, Device.PacketDefManager(DIRECTION.READ).Load(TestFiles.Write("ftdefs.xml", "<packetdefmanager><packetdef name=""F7"" header=""F7""/></packetdefmanager>")))
        AddHandler Device.RawDataReceived, Sub(s, e) Note(Seen, BitConverter.ToString(e.Bytes, 0, e.Count))
        AddHandler Device.PacketDataReceived, Sub(s, e) Note(Seen, e.Packet.Name)
        AddHandler Device.DeviceReset, Sub(s, e) Note(Seen, "reset")

        Assert.Equal(0, Device.Open())
        Assert.Equal(FTD2XX.Device.FT_TYPE.FT_232I, Device.FTType)
        Assert.Equal(FTD2XX.Device.FT_EEPROM.OK, Device.EEPROM_Status)
        Assert.Equal(0, Device.Write(New Byte() {&HF0, 0, &H80, &H9D, &HFF}))
        ' The five written bytes appear in FT0002.out exactly, in order.
        Assert.Equal(New Byte() {&HF0, 0, &H80, &H9D, &HFF}, IO.File.ReadAllBytes(Folder & "FT0002.out"))

        Device.ReadMonitor = True
        ' No definition starts with 41, so only RawDataReceived fires for these two bytes.
        Feed(&H41, &H42)
        Assert.Equal(New String() {"41-42"}, WaitFor(Seen, 1))
        Feed(&HF7)
        ' F7 is reported first as raw data and then as an F7 packet, hence two entries.
        Assert.Equal(New String() {"41-42", "F7", "F7"}, WaitFor(Seen, 3))
        Device.ReadMonitor = False
        ' With the monitor off, the pause lets reading stop, so the next bytes stay in the receive
        ' queue for Read.
        Threading.Thread.Sleep(50)

        Feed(&H80, &H9D, &HFF)
        ' All three fed bytes are queued. Read takes 2, and the third stays until the purge.
        Assert.Equal(3L, Device.RxQueueSize)
        Assert.Equal(0, Device.Read(Buffer, 2, Count))
        Assert.Equal(2, Count)
        Assert.Equal(New Byte() {&H80, &H9D}, Buffer)
        Assert.Equal(0, Device.Purge(DEVICE_PURGE_BUFFER.RX))
        Assert.Equal(0L, Device.RxQueueSize)
        Assert.Equal(0L, Device.TxQueueSize)
        Assert.Equal(0, Device.Reset())
        ' Reset raises DeviceReset, so "reset" is the last entry noted.
        Assert.Equal("reset", Seen(Seen.Count - 1))
        Device.ReadTimeout = 200
        Device.LatencyTimer = 4
        ' LatencyTimer reads back as a Byte, hence CByte(4) in the comparison.
        Assert.Equal(CByte(4), Device.LatencyTimer)

        ' The new product ID, manufacturer and description are read back only after a Close and a
        ' fresh Open.
        Assert.Equal(0, Device.EEPROM_Program(&H403, &H6010, "Acme", "AC", "Programmed", "FT0002"))
        Assert.Equal(0, Device.Close())
        Assert.Equal(0, Device.Open())
        Assert.Equal(&H6010, Device.ProductID)
        Assert.Equal("Acme", Device.Manufacturer)
        Assert.Equal("Programmed", Device.Description)
        Assert.Equal(0, Device.EEPROM_Erase())
        ' After an erase, the EEPROM status reads NOT_PROGRAMMED.
        Assert.Equal(FTD2XX.Device.FT_EEPROM.NOT_PROGRAMMED, Device.EEPROM_Status)
        Assert.Equal(0, Device.Close())
    End Sub

    <Fact>
    Public Sub ClosedAndReopenedDevicesAreRefused()
        Dim Group As FTD2XX.DeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.FTD2XX)
        Group.Refresh()
        Dim Device As FTD2XX.Device = Group("FT0002")
        ' A second manager builds its own group and its own object for the same FT0002 device.
        Dim OtherGroup As IDeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.FTD2XX)
        OtherGroup.Refresh()
        Dim Other As FTD2XX.Device = OtherGroup("FT0002")
        Dim Errors As New List(Of Integer)
        AddHandler Other.DeviceError, Sub(s, e) Errors.Add(e.Error)

        ' The device has not been opened, so Write, Read, Reset and Close each return 13, and
        ' EEPROM_Erase returns 102.
        Assert.Equal(13, Device.Write(New Byte() {1}))
        Assert.Equal(13, Device.Read(New Byte() {}, 1))
        Assert.Equal(13, Device.Reset())
        Assert.Equal(13, Device.Close())
        Assert.Equal(102, Device.EEPROM_Erase())

        Assert.Equal(0, Device.Open())
        ' Opening the same object twice returns 14.
        Assert.Equal(14, Device.Open())
        ' Another object for an already open device gets 10, a PROBLEM status and one DeviceError
        ' with error 3.
        Assert.Equal(10, Other.Open())
        Assert.Equal(DEV_STATUS.PROBLEM, Other.Status)
        Assert.Equal(New Integer() {3}, Errors.ToArray)
        ' Closing here releases the device for the other tests.
        Assert.Equal(0, Device.Close())
    End Sub

    ''' <summary>
    ''' A read monitor set while the device is closed, as a configuration sets it, starts one
    ''' reader at Open, which reports each arrival once.
    ''' </summary>
    <Fact>
    Public Sub AReadMonitorSetWhileClosedReadsEachArrivalOnceFromOpen()
        Dim Group As IDeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.FTD2XX)
        Group.Refresh()
        Dim Device As FTD2XX.Device = Group("FT0002")
        Dim Seen As New List(Of String), Expected As New List(Of String)
        AddHandler Device.DeviceError, Sub(s, e) Note(Seen, "error " & e.ErrorString)
        AddHandler Device.RawDataReceived, Sub(s, e) Note(Seen, BitConverter.ToString(e.Bytes, 0, e.Count))

        ' The read monitor is set before Open, the order a configuration uses.
        Device.ReadMonitor = True
        Threading.Thread.Sleep(100)
        Assert.Equal(0, Device.Open())
        ' Each pass feeds two bytes and expects exactly i entries. A second reader, or an arrival
        ' reported twice, would add an entry and fail the equality.
        For i As Byte = 1 To 10
            Feed(i, &HF7)
            Expected.Add(BitConverter.ToString(New Byte() {i, &HF7}))
            Assert.Equal(Expected.ToArray, WaitFor(Seen, i))
        Next
        Assert.Equal(0, Device.Close())
    End Sub

End Class
