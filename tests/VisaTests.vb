Imports Raldemex.Interface.Device
Imports Xunit

''' <summary>
''' L10 through the VISA stand-in, which lists the resources VISA_RESOURCES names.
''' </summary>
Public Class VisaTests

    <Fact>
    Public Sub InstrumentsAreListedOpenedWrittenAndRead()
        ' Three resources are set up: a GPIB, a USB and a TCPIP instrument.
        Environment.SetEnvironmentVariable("VISA_RESOURCES", "GPIB0::12::INSTR,USB0::0x1234::0x0012::SN01::INSTR,TCPIP0::127.0.0.1::inst0::INSTR")
        Dim Group As VISA.DeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.VISA)
        Dim Text As String = Nothing

        Assert.True(Group.DriverAvailable)
        Assert.Equal(0, Group.Refresh())
        Assert.Equal(3, Group.Count)
        ' The index looks the device up by the serial part of its USB resource string.
        Dim Usb As VISA.Device = Group("SN01")
        Assert.Equal("USB0::0x1234::0x0012::SN01::INSTR", Usb.Resource)

        Assert.Equal(0, Usb.Open())
        Assert.Equal(0, Usb.Write("MEAS:VOLT?" & vbLf))
        ' Reading after a write returns the written text itself.
        Assert.Equal(0, Usb.Read(Text, 100))
        Assert.Equal("MEAS:VOLT?" & vbLf, Text)
        Usb.Write("*IDN?" & vbLf)
        ' A count of 5 limits the text returned to five characters.
        Assert.Equal(0, Usb.Read(Text, 5))
        Assert.Equal("Stand", Text)
        ' Opening a device that is already open returns 14.
        Assert.Equal(14, Usb.Open())
        Assert.Equal(0, Usb.Close())
        ' Writing after Close returns 13.
        Assert.Equal(13, Usb.Write("*RST"))
    End Sub

    <Fact>
    Public Sub AnInstrumentNoLongerListedFailsToOpen()
        Environment.SetEnvironmentVariable("VISA_RESOURCES", "GPIB0::7::INSTR")
        Dim Group As IDeviceGroup = New DeviceManager().AddDeviceGroup(DEV_TYPE.VISA)
        Group.Refresh()
        Dim Device As IDevice = Group(0)
        Dim Status As Integer
        AddHandler Device.DeviceError, Sub(s, e) Status = e.Error

        ' The group keeps the old device, but the resource list no longer contains it.
        Environment.SetEnvironmentVariable("VISA_RESOURCES", "GPIB0::8::INSTR")
        Assert.Equal(DEV_ERROR.DEVICE_OPEN_FAILED, CType(Device.Open(), DEV_ERROR))
        Assert.Equal(DEV_STATUS.PROBLEM, Device.Status)
        ' DeviceError carries a different number from Open's return value. The hex literal is an
        ' Integer in VB, so it compares directly with Status.
        Assert.Equal(&HBFFF0011, Status)
    End Sub

End Class
