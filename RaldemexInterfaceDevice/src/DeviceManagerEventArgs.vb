''' <summary>
''' Event data for manager events: it carries the device group that was added or removed.
''' </summary>
Public Class DeviceManagerEventArgs

    Private _DeviceGroup As IDeviceGroup

    Public ReadOnly Property DeviceGroup() As IDeviceGroup
        Get
            Return _DeviceGroup
        End Get
    End Property

    Public Sub New(ByRef DeviceGroup As IDeviceGroup)
        _DeviceGroup = DeviceGroup
    End Sub

End Class
