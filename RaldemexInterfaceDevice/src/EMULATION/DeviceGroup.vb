' Provides a device group whose emulated devices can be created and removed on demand. AddDevice
' makes a serial when none is given, builds a Device linked back to this group and hands it to
' OnDevice_Added. RemoveDevice force-closes the device before OnDevice_Removed.
Imports System.ComponentModel
Imports Raldemex.[Interface].Device

Namespace EMULATION
Public Class DeviceGroup
    Inherits BaseDeviceGroup


    ''' <summary>
    ''' Hidden from property grids; the type is fixed and always EMULATION.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides ReadOnly Property Type() As DEV_TYPE
        Get
            Return DEV_TYPE.EMULATION
        End Get
    End Property

#Region " Construction "


    Public Sub New(ByRef DeviceManager As DeviceManager)
        MyBase.New(DeviceManager)
        ' Turns on adding and removing for this group.
        pAllowAddRemove = True
    End Sub

#End Region


#Region " Add / Remove "


    Public Overrides Function AddDevice(Optional ByVal Serial As String = "") As IDevice
        Dim Device As Device

        ' The default serial is the count plus one, padded to six digits: with two devices it is
        ' "000003".
        If Serial = "" Then Serial = (pDevices.Count + 1).ToString.PadLeft(6, "0"c)

        Device = New Device(Me, Serial)
        OnDevice_Added(Device)
        Return Device

    End Function

    Public Overrides Function RemoveDevice(ByVal Device As IDevice) As Integer
        ' The device is closed before the removal event, so handlers see it already shut.
        Device.Close(True)
        OnDevice_Removed(Device)
    End Function


#End Region


#Region " Methods "

    Public Overrides Function Refresh() As Integer


    End Function

#End Region


#Region " Destruction "

    Protected Overrides Sub Disposing()
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
End Namespace
