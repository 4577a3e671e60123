Imports Raldemex.Interface.Device
Imports Xunit

Public Class DeviceManagerTests

    ''' <summary>
    ''' L6: an emulated device decodes the bytes written to it and the bytes fed to it into packet
    ''' events.
    ''' </summary>
    <Fact>
    Public Sub EmulatedDeviceDecodesWrittenAndFedBytes()
        Dim Manager As New DeviceManager
        Dim Device As EMULATION.Device = Manager.AddDeviceGroup(DEV_TYPE.EMULATION).AddDevice("000001")
        Dim Seen As New List(Of String)
        Dim Defs As String = TestFiles.Write("defs.xml", "<packetdefmanager definitiontype=""0""><packetdef name=""PING"" header=""A5"" datalength=""2""/></packetdefmanager>")

        Assert.Equal(0, Device.PacketDefManager(DIRECTION.READ).Load(Defs))
        Assert.Equal(0, Device.PacketDefManager(DIRECTION.WRITE).Load(Defs))
        AddHandler Device.PacketDataReceived, Sub(s, e) Seen.Add("rx " & e.Packet.Name & " " & BitConverter.ToString(e.Packet.Data))
        AddHandler Device.PacketDataWritten, Sub(s, e) Seen.Add("tx " & e.Packet.Name & " " & BitConverter.ToString(e.Packet.Data))
        Device.ReadMonitor = True
        Device.Open()

        Device.Write(New Byte() {&HA5, 1, 2})
        Device.RaiseRawDataRecieved(New Byte() {&HA5, 3, 4}, 3)

        Assert.Equal(New String() {"tx PING 01-02", "rx PING 03-04"}, Seen.ToArray)
        Assert.Equal(1L, Device.TotalPacketsRead)
        Assert.Equal(1L, Device.TotalPacketsWritten)
    End Sub

End Class
