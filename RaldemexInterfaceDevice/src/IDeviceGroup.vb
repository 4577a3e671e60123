''' <summary>
''' Collection of devices that can be enumerated, counted and looked up by position or by serial
''' string, with add, remove, refresh and close-all.
''' </summary>
Public Interface IDeviceGroup
    Inherits IEnumerable, IDisposable, ICollection, IDeviceGroupEvents

    ReadOnly Property DeviceManager() As DeviceManager
    Default ReadOnly Property Device(ByVal Index As Integer) As IDevice
    Default ReadOnly Property Device(ByVal Serial As String) As IDevice
    ''' <summary>
    ''' An empty serial lets the group choose one; the emulated group pads its count plus one.
    ''' </summary>
    Function AddDevice(Optional ByVal Serial As String = "") As IDevice
    Function RemoveDevice(ByVal Index As Integer) As Integer
    Function RemoveDevice(ByVal Device As IDevice) As Integer
    Function Refresh() As Integer
    Function CloseAll() As Integer
    Function GetDevice(ByVal Name As String) As IDevice
    Function ToString() As String

End Interface
