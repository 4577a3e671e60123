Imports Raldemex.Interface.Device

Module Example
    Sub Main()
        Dim Manager As New DeviceManager
        Dim Group As IDeviceGroup = Manager.AddDeviceGroup(DEV_TYPE.EMULATION)
        Dim Device As EMULATION.Device = Group.AddDevice("000001")

        ' The read definitions are loaded before Open and before any bytes arrive, because
        ' decoding only runs when read definitions exist.
        Device.PacketDefManager(DIRECTION.READ).Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "packets.xml"))
        ' BitConverter.ToString writes the data as hyphen-separated hex pairs, for example
        ' "01-02".
        AddHandler Device.PacketDataReceived, Sub(sender, e) Console.WriteLine(e.Packet.Name & " " & BitConverter.ToString(e.Packet.Data))
        Device.ReadMonitor = True
        Device.Open()

        Device.RaiseRawDataRecieved(New Byte() {&HA5, &H1, &H2, &HB0, &H48, &H49, &HD}, 7)
        Manager.CloseAllDevices()
    End Sub
End Module
