Imports Raldemex.Interface.Device
Imports Xunit

Public Class DeviceManagerTests

    ''' <summary>
    ''' PING is a fixed-length packet whose header A5 is followed by two data bytes, and TEXT runs
    ''' from header B0 up to its 0D terminator. The packet data the tests assert leaves out the
    ''' header byte but keeps the terminator, as in "PING 01-02" and "TEXT 48-49-0D".
    ''' </summary>
    Private Const DefsBody As String = "<packetdef name=""PING"" header=""A5"" datalength=""2""/><packetdef name=""TEXT"" header=""B0"" type=""2"" terminator=""0D""/>"
    Private Const Defs As String = "<packetdefmanager definitiontype=""0"">" & DefsBody & "</packetdefmanager>"

    ''' <summary>
    ''' L6: an emulated device decodes the bytes written to it and the bytes fed to it into packet
    ''' events.
    ''' </summary>
    <Fact>
    Public Sub EmulatedDeviceDecodesWrittenAndFedBytes()
        Dim Manager As New DeviceManager
        ' The serial is given here, so the group does not number the device itself.
        Dim Device As EMULATION.Device = Manager.AddDeviceGroup(DEV_TYPE.EMULATION).AddDevice("000001")
        Dim Seen As New List(Of String)
        ' TestFiles.Write returns the full path of the file it wrote, and that path is what Load
        ' takes.
        Dim File As String = TestFiles.Write("defs.xml", Defs)

        ' Load returns 0 on success. Loading the same file for both directions lets the written
        ' and the fed bytes be decoded by the same definitions.
        Assert.Equal(0, Device.PacketDefManager(DIRECTION.READ).Load(File))
        Assert.Equal(0, Device.PacketDefManager(DIRECTION.WRITE).Load(File))
        AddHandler Device.PacketDataReceived, Sub(s, e) Seen.Add("rx " & e.Packet.Name & " " & BitConverter.ToString(e.Packet.Data))
        AddHandler Device.PacketDataWritten, Sub(s, e) Seen.Add("tx " & e.Packet.Name & " " & BitConverter.ToString(e.Packet.Data))
        ' Without the read monitor, fed bytes wait in the receive queue for Read, as the next test
        ' shows. With it on, they are decoded as they arrive.
        Device.ReadMonitor = True
        Device.Open()

        ' A write raises PacketDataWritten, and RaiseRawDataRecieved passes its bytes with their
        ' count, here all 3, as if they had arrived from outside.
        Device.Write(New Byte() {&HA5, 1, 2})
        Device.RaiseRawDataRecieved(New Byte() {&HA5, 3, 4}, 3)

        ' The order proves that the written packet was reported before the fed one. Each entry
        ' holds only the two data bytes after the A5 header.
        Assert.Equal(New String() {"tx PING 01-02", "rx PING 03-04"}, Seen.ToArray)
        Assert.Equal(1L, Device.TotalPacketsRead)
        Assert.Equal(1L, Device.TotalPacketsWritten)
    End Sub

    <Fact>
    Public Sub EmulatedDevicesQueueReadsAndLeaveTheGroupWithAnEvent()
        ' The group is held as BaseDeviceGroup because the test needs its DeviceRemoved event and
        ' RemoveDevice by index.
        Dim Group As BaseDeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.EMULATION)
        ' With no serial given, the group numbers devices in the order they are added, as six
        ' zero-padded digits: 000001, then 000002.
        Dim First As EMULATION.Device = Group.AddDevice()
        Dim Second As IDevice = Group.AddDevice()
        Dim Removed As IDevice = Nothing
        Dim Buffer() As Byte = Nothing
        Dim Count As Integer

        Assert.Equal("000001", First.Serial)
        Assert.Equal("000002", Second.Serial)
        First.Open()
        ' With no read monitor, the three bytes are queued. Read asks for 2 and fills Buffer with
        ' only the first two.
        First.RaiseRawDataRecieved(New Byte() {1, 2, 3}, 3)
        First.Read(Buffer, 2, Count)
        Assert.Equal(New Byte() {1, 2}, Buffer)
        ' Purging RX drops the third byte still queued, so the next Read reports a Count of 0.
        First.Purge(DEVICE_PURGE_BUFFER.RX)
        First.Read(Buffer, 2, Count)
        Assert.Equal(0, Count)

        AddHandler Group.DeviceRemoved, Sub(s, e) Removed = e.Device
        ' Index 0 is First. Removing it raises DeviceRemoved with that device and also closes it.
        Group.RemoveDevice(0)
        Assert.Same(First, Removed)
        Assert.Equal(DEV_STATUS.CLOSED, First.Status)
        Assert.Equal(1, Group.Count)
        ' After the removal, a lookup with Nothing as the key answers with Second, the only device
        ' left.
        Assert.Same(Second, Group.GetDevice(Nothing))
    End Sub

    ''' <summary>
    ''' L1: groups are added, found, enumerated and removed with their events.
    ''' </summary>
    <Fact>
    Public Sub GroupsAreAddedFoundAndRemovedWithEvents()
        Dim Manager As New DeviceManager
        Dim Events As New List(Of String)
        AddHandler Manager.DeviceGroupAdded, Sub(s, e) Events.Add("+" & e.DeviceGroup.ToString)
        AddHandler Manager.DeviceGroupRemoved, Sub(s, e) Events.Add("-" & e.DeviceGroup.ToString)

        Dim Emulation As IDeviceGroup = Manager.AddDeviceGroup(DEV_TYPE.EMULATION)
        Dim Remote As IDeviceGroup = Manager.AddDeviceGroup(DEV_TYPE.REMOTE)
        ' A second group of a type already present is refused, and the call returns Nothing.
        Assert.Null(Manager.AddDeviceGroup(DEV_TYPE.EMULATION))
        Dim Device As IDevice = Remote.AddDevice("R1")
        Device.Name = "Remote unit"
        Emulation.AddDevice("E1").Open()

        Assert.Same(Emulation, Manager(DEV_TYPE.EMULATION))
        ' Groups are indexed in the order they were added, so index 1 is the REMOTE group.
        Assert.Same(Remote, Manager(1))
        ' The string indexer finds a device by serial across all groups. GetDevice finds the same
        ' device by its Name.
        Assert.Same(Device, Manager("R1"))
        Assert.Same(Device, Manager.GetDevice("Remote unit"))
        Assert.Equal(DEV_TYPE.REMOTE, Device.Type)
        Assert.Equal(2, Manager.Count)
        Manager.Refresh()
        Assert.Equal(0, Manager.CloseAllDevices())
        Assert.Equal(DEV_STATUS.CLOSED, Manager("E1").Status)

        ' Removal by type returns 0 and raises DeviceGroupRemoved; no second event is seen because
        ' REMOTE stays.
        Assert.Equal(0, Manager.RemoveDeviceGroup(DEV_TYPE.EMULATION))
        Assert.Null(Manager(DEV_TYPE.EMULATION))
        Assert.Equal(New String() {"+EMULATION", "+REMOTE", "-EMULATION"}, Events.ToArray)
        ' Errors come back as Integer, hence the CType. A type never added cannot be removed.
        Assert.Equal(DEV_ERROR.CANNOT_REMOVE_OBJECT_FROM_COLLECTION, CType(Manager.RemoveDeviceGroup(DEV_TYPE.VISA), DEV_ERROR))
    End Sub

    ''' <summary>
    ''' L2: a configuration file sets up the groups, devices, definitions (inline and by file),
    ''' collections and the emulator, whose response answers a written packet on another device.
    ''' </summary>
    <Fact>
    Public Sub ConfigurationLoadsDevicesDefinitionsCollectionsAndEmulator()
        Dim Manager As New DeviceManager
        Dim Answers As New List(Of String)
        TestFiles.Write("tx.xml", Defs)
        TestFiles.Write("cols.xml", "<packetcolmanager><packetcol name=""hello""><item name=""PING"" data=""0102""/></packetcol></packetcolmanager>")
        Dim Config As String = TestFiles.Write("config.xml", _
            "<devicemanager logpath=""" & TestFiles.Folder & """>" & _
            "<packetdefmanager name=""rx"" direction=""read"">" & DefsBody & "</packetdefmanager>" & _
            "<packetdefmanager name=""tx"" direction=""write"" file=""tx.xml""/>" & _
            "<packetcolmanager name=""cols"" file=""cols.xml""/>" & _
            "<devicegroup type=""0"" retries=""1"">" & _
            "<device serial=""000001"" name=""Unit"" logmode=""4"" writepacketdef=""tx"" packetcol=""cols"" open=""true""/>" & _
            "<device serial=""000002"" name=""Other"" readpacketdef=""rx""/>" & _
            "<device serial=""*"" readmonitor=""true"" logtimestamp=""true""/>" & _
            "</devicegroup>" & _
            "<emulator enabled=""true""><monitor devicename=""Unit"" direction=""write"">" & _
            "<response todef=""PING"" withdef=""TEXT,PING"" withdata=""4849,0909"" devicename=""Other"" delay=""1"" loop=""2""/>" & _
            "</monitor></emulator></devicemanager>")

        ' A successful Load records the file name and takes LogPath from the logpath attribute.
        Assert.Equal(0, Manager.Load(Config))
        Assert.Equal(Config, Manager.FileName)
        Assert.Equal(TestFiles.Folder, Manager.LogPath)
        Dim Unit As IDevice = Manager.GetDevice("Unit")
        Dim Other As IDevice = Manager.GetDevice("Other")
        Assert.Equal(DEV_STATUS.OPEN, Unit.Status)
        Assert.Equal(DEV_STATUS.CLOSED, Other.Status)
        ' logmode 4 in the file is read as PACKET_READ.
        Assert.Equal(DEV_LOG_MODE.PACKET_READ, Unit.LogMode)
        Assert.True(Other.LogTimeStamp)
        Assert.True(CType(Other, EMULATION.Device).ReadMonitor)
        ' Unit writes with tx.xml's definitions, which hold PING and TEXT, hence 2.
        Assert.Equal(2, Unit(DIRECTION.WRITE).Count)
        Assert.Equal(2, Other(DIRECTION.READ).Count)

        ' Answers is locked because the emulator's responses can arrive while the test thread is
        ' reading its count in the loop below.
        AddHandler Other.PacketDataReceived, Sub(s, e)
                                                 SyncLock Answers
                                                     Answers.Add(e.Packet.Name & " " & BitConverter.ToString(e.Packet.Data))
                                                 End SyncLock
                                             End Sub
        ' The "hello" collection's single item is PING with data 0102, so Unit writes A5 01 02.
        ' This matches the monitor's todef and sets off the response.
        Assert.Equal(0, Unit.WritePacketCol("hello"))
        ' The loop polls at most 200 times at 10 ms, about 2 seconds, for the four expected
        ' answers.
        For i As Integer = 1 To 200
            If Answers.Count = 4 Then Exit For
            Threading.Thread.Sleep(10)
        Next
        ' Each loop sends TEXT with data 4849, to which the definition's 0D terminator is added,
        ' then PING 0909. Two loops give four packets in this order.
        Assert.Equal(New String() {"TEXT 48-49-0D", "PING 09-09", "TEXT 48-49-0D", "PING 09-09"}, Answers.ToArray)
    End Sub

    <Fact>
    Public Sub BadConfigurationsGiveTheirErrorNumbersAndMessages()
        Dim Manager As New DeviceManager
        ' "gadget" is not an element a device group accepts. In the second file, the type
        ' attribute "zero" is not a number.
        Dim Unknown As String = TestFiles.Write("unknown.xml", "<devicemanager><devicegroup type=""0""><gadget/></devicegroup></devicemanager>")
        Dim Malformed As String = TestFiles.Write("malformed.xml", "<devicemanager><devicegroup type=""zero""/></devicemanager>")

        Assert.Equal(DEV_ERROR.MALFORMED_XML, CType(Manager.Load(Unknown), DEV_ERROR))
        ' The stored message names both the element and the file of the failed Load.
        Assert.Equal("An invalid XML element (gadget) has been found in the XML file (" & Unknown & ").", Manager.GetErrorInfo(18))
        Assert.Equal(DEV_ERROR.MALFORMED_XML, CType(Manager.Load(Malformed), DEV_ERROR))
        ' Each Load replaces the stored message, so it now names the second file.
        Assert.Equal("The XML (" & Malformed & ") is not well formed.", Manager.GetErrorInfo(18))
        ' The folder path already ends in a separator, so plain concatenation forms the file path.
        Assert.Equal(DEV_ERROR.FILE_NOT_FOUND, CType(Manager.Load(TestFiles.Folder & "missing.xml"), DEV_ERROR))
        Assert.Equal(DEV_ERROR.COMMAND_NOT_FOUND, CType(Manager.Execute("nothing"), DEV_ERROR))
        Manager.ClearErrorInfo()
        ' ClearErrorInfo empties the message. FileName is still Nothing because none of the loads
        ' above succeeded.
        Assert.Equal("", Manager.GetErrorInfo(18))
        Assert.Null(Manager.FileName)
    End Sub

    <Fact>
    Public Sub EmptySelfClosingRootsLoad()
        Dim Manager As New DeviceManager
        Dim Device As IDevice = Manager.AddDeviceGroup(DEV_TYPE.EMULATION).AddDevice("000001")

        ' Each kind of manager accepts a self-closing root with no children and returns 0.
        Assert.Equal(0, Manager.Load(TestFiles.Write("empty.xml", "<devicemanager/>")))
        Assert.Equal(0, Device.PacketDefManager(DIRECTION.READ).Load(TestFiles.Write("emptydefs.xml", "<packetdefmanager/>")))
        Assert.Equal(0, Device.PacketColManager.Load(TestFiles.Write("emptycols.xml", "<packetcolmanager/>")))
        Assert.Equal(0, Manager.CommandManager.Load(TestFiles.Write("emptycommands.xml", "<commandmanager/>")))
        Assert.Equal(0, Manager.Emulator.Load(TestFiles.Write("emptyemulator.xml", "<emulator/>")))
    End Sub

    <Fact>
    Public Sub ClearRemovesEveryGroupType()
        Dim Manager As New DeviceManager
        Manager.AddDeviceGroup(DEV_TYPE.EMULATION)
        Manager.AddDeviceGroup(DEV_TYPE.SERIAL)

        ' Clear removes groups of both types, not only one.
        Manager.Clear()
        Assert.Equal(0, Manager.Count)
    End Sub

    <Fact>
    Public Sub AReferencedFileWithADeclarationLoads()
        Dim Manager As New DeviceManager
        ' An XML declaration and a comment come before the root element of the referenced file.
        TestFiles.Write("declared.xml", "<?xml version=""1.0""?>" & vbLf & "<!-- read definitions -->" & vbLf & Defs)

        Assert.Equal(0, Manager.Load(TestFiles.Write("uses-declared.xml", "<devicemanager><packetdefmanager name=""rx"" direction=""read"" file=""declared.xml""/>" & _
            "<devicegroup type=""0""><device serial=""000001"" readpacketdef=""rx""/></devicegroup></devicemanager>")))
        ' The device's DIRECTION.READ indexer gives its read definitions, both loaded from
        ' declared.xml.
        Assert.Equal(2, Manager("000001")(DIRECTION.READ).Count)
    End Sub

    ''' <summary>
    ''' L6: the monitors of a reloaded or cleared emulator no longer answer.
    ''' </summary>
    <Fact>
    Public Sub AReloadedEmulatorAnswersOnceAndAClearedOneNotAtAll()
        Dim Manager As New DeviceManager
        Dim Device As EMULATION.Device = Manager.AddDeviceGroup(DEV_TYPE.EMULATION).AddDevice("000001")
        Dim Answers As Integer
        Dim File As String = TestFiles.Write("emulated.xml", Defs)
        ' The first monitor names no device here, and is passed over whole.
        Dim Emulator As String = TestFiles.Write("emulator.xml", "<emulator enabled=""true""><monitor devicename=""Nobody""><response todef=""PING""/></monitor>" & _
            "<monitor devicename=""Unit"" direction=""write"">" & _
            "<response todef=""PING"" withdef=""PING"" withdata=""0909"" devicename=""Unit""/></monitor></emulator>")
        ' The name must be "Unit" for the second monitor's devicename to match this device.
        Device.Name = "Unit"
        Device.PacketDefManager(DIRECTION.READ).Load(File)
        Device.PacketDefManager(DIRECTION.WRITE).Load(File)
        AddHandler Device.PacketDataReceived, Sub(s, e) Threading.Interlocked.Increment(Answers)
        Device.ReadMonitor = True
        Device.Open()

        Assert.Equal(0, Manager.Emulator.Load(Emulator))
        Assert.Equal(0, Manager.Emulator.Load(Emulator))
        ' The written PING itself raises only PacketDataWritten. The single PacketDataReceived
        ' counted is the emulator's PING 0909 response, fed back to the same device.
        Device.Write(New Byte() {&HA5, 1, 2})
        ' The response arrives asynchronously, so the test waits 300 ms before counting.
        Threading.Thread.Sleep(300)
        Assert.Equal(1, Answers)
        ' After Clear, the same write gets no response, and the count stays at 1.
        Manager.Emulator.Clear()
        Device.Write(New Byte() {&HA5, 1, 2})
        Threading.Thread.Sleep(300)
        Assert.Equal(1, Answers)
    End Sub

End Class
