Imports Raldemex.Interface.Device
Imports Xunit

''' <summary>
''' Each test builds its own emulated device through NewDevice, feeds bytes in as if read with
''' RaiseRawDataRecieved or sends them with Write, and checks the packet events, counters, written
''' bytes or log files that result.
''' </summary>
Public Class PacketTests

    ''' <summary>
    ''' An open emulated device whose read monitor passes fed bytes straight to its decoder, with
    ''' the packet events it raises listed as "name data xcount" ("?" for unknown bytes).
    ''' </summary>
    Private Shared Function NewDevice(ByVal Defs As String, ByVal Seen As List(Of String)) As EMULATION.Device
        ' A new manager per call, so no device, group or log setting is shared between tests.
        Dim Manager As New DeviceManager
        Dim Device As EMULATION.Device = Manager.AddDeviceGroup(DEV_TYPE.EMULATION).AddDevice()
        ' The definitions are wrapped in a packetdefmanager root with definitiontype 0, and the
        ' GUID file name keeps each call's file apart from every other.
        Dim File As String = TestFiles.Write(Guid.NewGuid.ToString & ".xml", "<packetdefmanager definitiontype=""0"">" & Defs & "</packetdefmanager>")
        ' The same file goes to both directions, so bytes written decode with the definitions used
        ' for bytes read; Load returns 0 on success.
        Assert.Equal(0, Device.PacketDefManager(DIRECTION.READ).Load(File))
        Assert.Equal(0, Device.PacketDefManager(DIRECTION.WRITE).Load(File))
        ' Log file names given later are created under this folder, where the logging test reads
        ' them back.
        Manager.LogPath = TestFiles.Folder
        ' A packet with no PacketDef is shown as "?", and a packet with no data gives an empty hex
        ' part, so a data-less packet reads as "GRP  x1" with two spaces.
        AddHandler Device.PacketDataReceived, Sub(s, e) Seen.Add(If(e.Packet.PacketDef Is Nothing, "?", e.Packet.Name) & " " & BitConverter.ToString(If(e.Packet.Data, New Byte() {})) & " x" & e.Count)
        AddHandler Device.PacketDataWritten, Sub(s, e) Seen.Add("tx " & e.Packet.Name & " " & BitConverter.ToString(If(e.Packet.Data, New Byte() {})))
        ' With the read monitor on, fed bytes raise PacketDataReceived; with it off they wait for
        ' ReadPacketDef.
        Device.ReadMonitor = True
        Device.Open()
        Return Device
    End Function

    ''' <summary>
    ''' L3: fixed, length-byte, terminated and grouped packets and unknown bytes, as read.
    ''' </summary>
    <Fact>
    Public Sub ReadBytesAreDecodedByEachFormat()
        Dim Seen As New List(Of String)
        Dim Device As EMULATION.Device = NewDevice( _
            "<packetdef name=""FIX"" header=""A5"" datalength=""2""/>" & _
            "<packetdef name=""VAR"" header=""C1C2"" type=""1"" lengthbytepos=""2"" lengthbytemask=""3F"" lengthbytemultiplier=""2""/>" & _
            "<packetdef name=""TERM"" header=""B0"" type=""2"" terminator=""0D""/>" & _
            "<packetdef name=""GRP"" header=""E0"" datalength=""1"" group=""3""/>" & _
            "<packetdef name=""QUIET"" header=""D0"" event=""false""/>", Seen)

        ' A5 01 02 is FIX with its 2 data bytes. For VAR the length byte is 0x42: 0x42 AND 0x3F =
        ' 2, times the multiplier 2 gives 4 more bytes, so the data is 09 42 01 02 03 04.
        Device.RaiseRawDataRecieved(New Byte() {&HA5, 1, 2, &HC1, &HC2, 9, &H42, 1, 2, 3, 4}, 11)
        ' B0 48 0D is TERM with the terminator kept in its data; 77 78 79 are unknown; three E0
        ' packets make one GRP event; D0 is QUIET with no data and no event; A5 05 06 is FIX.
        Device.RaiseRawDataRecieved(New Byte() {&HB0, &H48, &HD, &H77, &H78, &H79, &HE0, 1, &HE0, 2, &HE0, 3, &HD0, &HA5, 5, 6}, 16)

        ' The unknown bytes 77 78 79 and the QUIET packet add no entry, and the group is reported
        ' once with count 3 and the data of its last packet.
        Assert.Equal(New String() {"FIX 01-02 x1", "VAR 09-42-01-02-03-04 x1", "TERM 48-0D x1", "GRP 03 x3", "FIX 05-06 x1"}, Seen.ToArray)
        ' 8 = FIX + VAR + TERM + 3 GRP + QUIET + FIX, so grouped and silent packets are still
        ' counted.
        Assert.Equal(8L, Device.TotalPacketsRead)
        ' The lower-case name still finds GRP, and its Count holds the 3 packets of the group.
        Assert.Equal(3, Device.PacketDefManager(DIRECTION.READ).GetPacketDef("grp").Count)
    End Sub

    ''' <summary>
    ''' A partial packet is held until Resync drops it, and with the read monitor off each
    ''' ReadPacketDef call takes one queued packet.
    ''' </summary>
    <Fact>
    Public Sub PartPacketsAreHeldUntilResyncAndReadPacketDefReadsOnePacket()
        Dim Seen As New List(Of String)
        ' FIX needs 3 data bytes; GRP has no data and groups packets in twos.
        Dim Device As EMULATION.Device = NewDevice("<packetdef name=""FIX"" header=""A5"" datalength=""3""/><packetdef name=""GRP"" header=""E0"" group=""2""/>", Seen)
        Dim Name As String = Nothing, Data() As Byte = Nothing, Text As String = Nothing

        ' E0 is a GRP packet with no data; A5 01 is a FIX packet still missing 2 bytes.
        Device.RaiseRawDataRecieved(New Byte() {&HE0, &HA5, 1}, 3)
        ' Without the resync, the held A5 01 would take the A5 04 that follows as its last two
        ' data bytes.
        Device.PacketDefManager(DIRECTION.READ).Resync()
        Device.RaiseRawDataRecieved(New Byte() {&HA5, 4, 5, 6}, 4)
        ' The lone GRP is reported with count 1, ahead of the FIX that follows the resync.
        Assert.Equal(New String() {"GRP  x1", "FIX 04-05-06 x1"}, Seen.ToArray)

        ' From here fed bytes are queued for ReadPacketDef instead of raising events.
        Device.ReadMonitor = False
        Device.RaiseRawDataRecieved(New Byte() {&HA5, 7, 8, 9, &HA5, &H41, &H42, &H43}, 8)
        ' The byte overload returns the first FIX's name and data only; the second packet stays
        ' queued.
        Device.ReadPacketDef(Name, Data)
        Assert.Equal("FIX", Name)
        Assert.Equal(New Byte() {7, 8, 9}, Data)
        ' The string overload returns the data as ASCII text: 41 42 43 becomes "ABC".
        Device.ReadPacketDef(Name, Text)
        Assert.Equal("ABC", Text)
    End Sub

    ''' <summary>
    ''' L3: WritePacketDef sends header, data and terminator, which the write decoder reports.
    ''' </summary>
    <Fact>
    Public Sub WritePacketDefSendsHeaderDataAndTerminator()
        Dim Seen As New List(Of String)
        ' TERM has a two-byte header and ends at 0D.
        Dim Device As EMULATION.Device = NewDevice("<packetdef name=""TERM"" header=""B0B1"" type=""2"" terminator=""0D""/>", Seen)
        Dim Written() As Byte = Nothing
        ' Keeps the buffer of the last raw write.
        AddHandler Device.RawDataWritten, Sub(s, e) Written = e.Bytes

        ' 0 means sent; the data is wrapped with the header B0 B1 and the terminator 0D.
        Assert.Equal(0, Device.WritePacketDef("TERM", New Byte() {&H31, &H32}))
        Assert.Equal(New Byte() {&HB0, &HB1, &H31, &H32, &HD}, Written)
        ' Written bytes go through the write decoder, which reports the terminator inside the
        ' data, as the read decoder does.
        Assert.Equal(New String() {"tx TERM 31-32-0D"}, Seen.ToArray)
        ' A name with no definition returns 7 and writes nothing.
        Assert.Equal(7, Device.WritePacketDef("NONE"))
    End Sub

    ''' <summary>
    ''' L4: a packet collection writes its packets (with parameters), nested collections and files
    ''' in order; WriteFile plays a file by chunk size and by packet definition.
    ''' </summary>
    <Fact>
    Public Sub CollectionsAndFilesAreWrittenInOrder()
        Dim Seen As New List(Of String)
        ' VAR is type 1 with no length-byte settings, which the WriteFile call below depends on.
        Dim Device As EMULATION.Device = NewDevice("<packetdef name=""FIX"" header=""A5"" datalength=""2""/><packetdef name=""VAR"" header=""C1"" type=""1""/>", Seen)
        Dim Data As String = TestFiles.Folder & "play.bin"
        Dim Written As New List(Of String)
        ' Five bytes: A5 01 02 A5 03.
        IO.File.WriteAllBytes(Data, New Byte() {&HA5, 1, 2, &HA5, 3})
        AddHandler Device.RawDataWritten, Sub(s, e) Written.Add(BitConverter.ToString(e.Bytes, 0, e.Count))
        AddHandler Device.PlaybackStarted, Sub(s, e) Written.Add("started")
        AddHandler Device.PlaybackStopped, Sub(s, e) Written.Add("stopped")
        ' inner takes parameters a and b, and {1}{0} puts them in reverse. outer passes 0A0B, so a
        ' = 0A and b = 0B and the item sends A5 0B 0A; its file item plays in 3-byte chunks.
        Assert.Equal(0, Device.PacketColManager.Load(TestFiles.Write("playcols.xml", _
            "<packetcolmanager><packetcol name=""inner"" parameters=""a;b""><item name=""FIX"" data=""{1}{0}"" waitafter=""5""></item></packetcol>" & _
            "<packetcol name=""outer""><item type=""col"" name=""inner"" data=""0A0B""/><item type=""file"" name=""" & Data & """ chunksize=""3""/></packetcol></packetcolmanager>")))

        ' outer writes its nested collection first, then plays the file between started and
        ' stopped: A5 01 02, then the remaining A5 03.
        Assert.Equal(0, Device.WritePacketCol("outer"))
        ' Data passed directly fills the parameters the same way: 0C 0D becomes A5 0D 0C.
        Assert.Equal(0, Device.WritePacketCol("inner", New Byte() {&HC, &HD}))
        Assert.Equal(New String() {"A5-0B-0A", "started", "A5-01-02", "A5-03", "stopped", "A5-0D-0C"}, Written.ToArray)
        Written.Clear()

        ' A file that may not be written to still plays.
        Process.Start("chattr", "+i " & Data).WaitForExit()
        ' Played by definition, the whole file goes out as one VAR packet: header C1, then 05 (the
        ' file's 5 bytes), then the bytes.
        Dim Played As Integer = Device.WriteFile(Data, "VAR")
        Process.Start("chattr", "-i " & Data).WaitForExit()
        Assert.Equal(0, Played)
        Assert.Equal(New String() {"started", "C1-05-A5-01-02-A5-03", "stopped"}, Written.ToArray)
        ' A collection name that is not loaded returns 3.
        Assert.Equal(3, Device.WritePacketCol("missing"))
        ' A file that does not exist returns 8.
        Assert.Equal(8, Device.WriteFile(Data & ".none", 2))
    End Sub

    ''' <summary>
    ''' L5: raw and packet logs with timestamps, the unknown-data log and free text.
    ''' </summary>
    <Fact>
    Public Sub DevicesLogRawDataPacketsAndUnknownBytes()
        Dim Seen As New List(Of String)
        Dim Device As EMULATION.Device = NewDevice("<packetdef name=""FIX"" header=""A5"" datalength=""2""/>", Seen)
        ' Names are relative to LogPath; the unknown-data log takes the read name with _UNKNOWN
        ' added.
        Device.LogFileNameRead = "l5_rx.log"
        Device.LogFileNameWrite = "l5_tx.log"

        ' In RAW_READ mode the read bytes go to the log as they are, with no formatting.
        Device.LogMode = DEV_LOG_MODE.RAW_READ
        Device.RaiseRawDataRecieved(New Byte() {&HA5, 1, 2, &H33, &H34}, 5)
        ' In raw read mode this returns 9, and the final file content shows that "text" was not
        ' written.
        Assert.Equal(9, Device.LogFileWrite(DIRECTION.READ, "text"))
        ' Not logged: l5_tx.log must not exist after Close.
        Device.Write(New Byte() {&HA5, 7, 8})
        ' Packets go on into the file that raw logging opened, and in the read direction alone.
        Device.LogMode = DEV_LOG_MODE.PACKET_READ
        ' Logged as the name, a tab, space-separated hex and CRLF, after the raw bytes already in
        ' the file.
        Device.RaiseRawDataRecieved(New Byte() {&HA5, 5, 6}, 3)
        Device.Write(New Byte() {&HA5, 7, 8})
        Device.Close()
        Assert.Equal(New Byte() {&HA5, 1, 2, &H33, &H34}.Concat(Text.Encoding.ASCII.GetBytes("FIX" & vbTab & "05 06" & vbCrLf)), IO.File.ReadAllBytes(TestFiles.Folder & "l5_rx.log"))
        Assert.False(IO.File.Exists(TestFiles.Folder & "l5_tx.log"))
        ' Only 33 34 were left over after FIX, so the unknown log holds just them.
        Assert.Equal("33 34", IO.File.ReadAllText(TestFiles.Folder & "l5_rx_UNKNOWN.log").Trim)

        ' Reopens after Close so that logging can start again in the write direction.
        Device.Open()
        Device.LogMode = DEV_LOG_MODE.PACKET_WRITE
        ' From here each log line starts with a time and a tab.
        Device.LogTimeStamp = True
        Device.Write(New Byte() {&HA5, &HA, &HFF})
        Device.LogFileWrite(DIRECTION.WRITE, "done\n")
        ' The log file is still open, so it is flushed before being read.
        Device.LogFileFlush(DIRECTION.WRITE)
        Dim Lines() As String = IO.File.ReadAllText(TestFiles.Folder & "l5_tx.log").Split(New String() {vbCrLf}, StringSplitOptions.None)
        Assert.Matches("^\d\d:\d\d:\d\d[.\d]*\tFIX\t0A FF$", Lines(0))
        Assert.Matches("^\d\d:\d\d:\d\d[.\d]*\tdone$", Lines(1))
        Device.LogMode = DEV_LOG_MODE.NONE
        IO.File.Delete(TestFiles.Folder & "l5_tx.log")
    End Sub

    <Fact>
    Public Sub AsciiDefinitionsAreFoundByTheirTextHeader()
        Dim Seen As New List(Of String)
        Dim Device As EMULATION.Device = NewDevice("", Seen)
        ' With definitiontype 1 the header is text, so "HI" matches the bytes 48 49.
        Assert.Equal(0, Device.PacketDefManager(DIRECTION.READ).Load(TestFiles.Write("ascii.xml", "<packetdefmanager definitiontype=""1""><packetdef name=""HELLO"" header=""HI"" datalength=""2""/></packetdefmanager>")))

        Device.RaiseRawDataRecieved(New Byte() {&H48, &H49, &H30, &H31}, 4)
        Assert.Equal(New String() {"HELLO 30-31 x1"}, Seen.ToArray)
    End Sub

    <Fact>
    Public Sub UnknownBytesAreCountedEachWay()
        Dim Device As EMULATION.Device = NewDevice("<packetdef name=""FIX"" header=""A501"" datalength=""1""/>", New List(Of String))

        ' 99 98 97 match no header; A5 01 02 is FIX.
        Device.RaiseRawDataRecieved(New Byte() {&H99, &H98, &H97, &HA5, 1, 2}, 6)
        ' The same bytes written pass through the write decoder and are counted separately.
        Device.Write(New Byte() {&H99, &H98, &H97, &HA5, 1, 2})
        Assert.Equal(3L, Device.TotalUnknownPacketBytesRead)
        Assert.Equal(3L, Device.TotalUnknownPacketBytesWritten)
    End Sub

End Class
