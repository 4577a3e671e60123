' Keeps the devices of one DEV_TYPE that belong to a DeviceManager, and exposes them to COM
' clients through the DeviceAdded and DeviceRemoved events. Derived classes supply adding,
' removing, refreshing and disposal. They report each change through OnDevice_Added and
' OnDevice_Removed, which are the only shown code that alters pDevices. Devices can be found by
' position, serial or name, and For Each walks the group through Enumerator, which reads items
' back through the default Device(Integer) property. CloseAll and RemoveDevice(Index) build on
' these lookups and leave the device-specific work to the derived class.
Imports System.Collections

<System.Runtime.InteropServices.ComSourceInterfaces(GetType(IDeviceGroupEvents))> _
Partial Public MustInherit Class BaseDeviceGroup

    Implements IDeviceGroup
    Implements IEnumerable
    Implements IDisposable
    Implements ICollection

    ''' <summary>
    ''' Devices in the order they were reported added; positions here are the indices used by
    ''' Device(Index), RemoveDevice(Index) and enumeration.
    ''' </summary>
    Protected pDevices As New ArrayList
    ''' <summary>
    ''' Set by derived classes; the base class only exposes it through AllowAddRemove.
    ''' </summary>
    Protected pAllowAddRemove As Boolean

#Region " Events "
    Public Event DeviceAdded As IDeviceGroupEvents.DeviceAddedEventHandler
    Public Event DeviceRemoved As IDeviceGroupEvents.DeviceRemovedEventHandler
#End Region

#Region " Properties "
    Public MustOverride ReadOnly Property Type() As DEV_TYPE

    Public ReadOnly Property DeviceManager() As DeviceManager Implements IDeviceGroup.DeviceManager
        Get
            Return _DeviceManager
        End Get
    End Property
    Private _DeviceManager As DeviceManager

    Default Public ReadOnly Property Device(ByVal Index As Integer) As IDevice Implements IDeviceGroup.Device
        Get
            ' An index at or past Count gives Nothing rather than an error, e.g. Index 3 in a
            ' group of 3.
            If Index < pDevices.Count Then
                Return pDevices.Item(Index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Default Public ReadOnly Property Device(ByVal Serial As String) As IDevice Implements IDeviceGroup.Device
        Get
            Dim I As Integer
            ' Returns the first device whose Serial matches; if none does, the property ends
            ' without a Return and yields Nothing.
            For I = 0 To pDevices.Count - 1
                If pDevices.Item(I).Serial = Serial Then Return pDevices.Item(I)
            Next
        End Get
    End Property

    Public Function GetDevice(ByVal Name As String) As IDevice _
                Implements IDeviceGroup.GetDevice

        Dim Dev As IDevice
        ' Enumeration goes through Enumerator and the default indexer, so the first device whose
        ' Name matches is returned.
        For Each Dev In Me

            If Dev.Name() = Name Then Return Dev
        Next
        Return Nothing
    End Function

    Public ReadOnly Property Count() As Integer Implements ICollection.Count

        Get
            Return pDevices.Count
        End Get
    End Property

    Public ReadOnly Property AllowAddRemove() As Boolean
        Get
            Return pAllowAddRemove
        End Get
    End Property

#End Region

#Region "Constructor "
    Public Sub New(ByRef DeviceManager As DeviceManager)
        _DeviceManager = DeviceManager

    End Sub
#End Region

#Region " Methods "
    Public MustOverride Function AddDevice(Optional ByVal Serial As String = "") As IDevice _
                Implements IDeviceGroup.AddDevice

    ''' <summary>
    ''' Gives OBJECT_NOT_IN_COLLECTION when the index is past the end. Otherwise it hands the device to the
    ''' overload in the derived class.
    ''' </summary>
    Public Function RemoveDevice(ByVal Index As Integer) As Integer _
                Implements IDeviceGroup.RemoveDevice
        If Index < pDevices.Count Then
            Return RemoveDevice(pDevices.Item(Index))
        Else
            Return DEV_ERROR.OBJECT_NOT_IN_COLLECTION
        End If
    End Function

    Public MustOverride Function RemoveDevice(ByVal Device As IDevice) As Integer _
                Implements IDeviceGroup.RemoveDevice

    Public MustOverride Function Refresh() As Integer _
                Implements IDeviceGroup.Refresh

    Public Function CloseAll() As Integer Implements IDeviceGroup.CloseAll
        CloseAll = 0
        Dim Dev As IDevice
        Dim I As Integer
        ' Close runs on each device in group order and stops at the first failure, leaving later
        ' devices as they were.
        For Each Dev In Me
            I = Dev.Close(False)
            ' DEVICE_NOT_OPEN counts as success, so closing a group whose devices are already
            ' closed returns 0; any other nonzero code is returned at once.
            If (I <> 0) And (I <> DEV_ERROR.DEVICE_NOT_OPEN) Then CloseAll = I : Exit Function
        Next
    End Function

    Public NotOverridable Overrides Function ToString() As String _
                Implements IDeviceGroup.ToString
        ' The text is the name of the group's DEV_TYPE value, and derived classes cannot change
        ' it.
        Return Type.ToString
    End Function

#Region " Event handlers "
    Protected Sub OnDevice_Added(ByVal Device As IDevice)
        ' The device is stored before DeviceAdded fires, so handlers already find it in the group.
        pDevices.Add(Device)
        RaiseEvent DeviceAdded(Me, New DeviceGroupEventArgs(Device))
    End Sub

    Protected Sub OnDevice_Removed(ByVal Device As IDevice)
        ' A device not in the group is ignored, so a repeated removal raises no second event and
        ' disposes nothing.
        If pDevices.IndexOf(Device) = -1 Then Exit Sub
        pDevices.Remove(Device)
        ' DeviceRemoved fires after the device leaves pDevices but before it is disposed, so
        ' handlers see the new Count and can still use the device.
        RaiseEvent DeviceRemoved(Me, New DeviceGroupEventArgs(Device))
        Device.Dispose()
    End Sub
#End Region

#Region " Iterator methods "
    Public Function GetEnumerator() As System.Collections.IEnumerator _
                Implements IEnumerable.GetEnumerator
        ' Each call returns a new enumerator positioned before the first device.
        Return New Enumerator(Me)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' All cleanup is left to the derived class's Disposing.
        Disposing()
    End Sub
    Protected MustOverride Sub Disposing()

    'ICollection methods

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) _
                Implements System.Collections.ICollection.CopyTo

    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean _
                Implements System.Collections.ICollection.IsSynchronized
        Get
            ' Synchronisation is that of the underlying ArrayList.
            Return pDevices.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object _
                Implements System.Collections.ICollection.SyncRoot
        Get
            Return pDevices.SyncRoot
        End Get
    End Property

#End Region

#End Region

End Class
