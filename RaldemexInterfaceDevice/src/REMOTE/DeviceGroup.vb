Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace REMOTE
Public Class DeviceGroup
    Inherits BaseDeviceGroup

#Region " Constructor "

    ''' <summary>
    ''' Initialises a new instance of the DeviceGroup class.
    ''' </summary>
    Public Sub New(ByRef DeviceManager As DeviceManager)
        MyBase.New(DeviceManager)
        ' Remote devices are created by hand through AddDevice, so adding and removing is allowed.
        pAllowAddRemove = True
    End Sub

#End Region
#Region " Public Properties "

    ''' <summary>
    ''' Returns DEV_TYPE.REMOTE
    ''' </summary>
    <Browsable(False)> _
    Public Overrides ReadOnly Property Type() As DEV_TYPE
        Get
            Return DEV_TYPE.REMOTE
        End Get
    End Property

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Creates a new Device and adds it to our collection of Devices
    ''' </summary>
    Public Overrides Function AddDevice(Optional ByVal Serial As String = "") As IDevice

        ' The default serial is the next count padded to six digits. For example, with 3 devices
        ' the new one gets "000004".
        If Serial = "" Then Serial = (pDevices.Count + 1).ToString.PadLeft(6, CChar("0"))
        Dim Device As New Device(Me, Serial)

        Me.OnDevice_Added(Device)
        Return Device

    End Function

    ''' <summary>
    ''' Removes a Device from our collection of Devices
    ''' </summary>
    Public Overrides Function RemoveDevice(ByVal Device As IDevice) As Integer

        ' A forced close runs first so the network clients are disconnected before the device
        ' leaves the collection. Its result is not checked.
        Call Device.Close(True)
        OnDevice_Removed(Device)

        Return DEV_ERROR.OK

    End Function

    ''' <summary>
    ''' Nothing to refresh for remote devices.
    ''' </summary>
    ''' <remarks>No need to refresh the remote devices. </remarks>
    Public Overrides Function Refresh() As Integer

        Return DEV_ERROR.OK

    End Function

#End Region

#Region " Dispose "


    Protected Overloads Overrides Sub Disposing()
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
End Namespace
