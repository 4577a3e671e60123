Option Explicit On

Namespace SERIAL
Public Class DeviceGroup
    Inherits BaseDeviceGroup

#Region " Public Properties "

    ''' <summary>
    ''' Returns DEV_TYPE.SERIAL
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Overrides ReadOnly Property Type() As DEV_TYPE
        Get
            Return DEV_TYPE.SERIAL
        End Get
    End Property

#End Region
#Region " Constructor "

    Public Sub New(ByRef DeviceManager As DeviceManager)
        MyBase.New(DeviceManager)
        ' Refresh finds the ports, so manual add and remove are refused.
        pAllowAddRemove = False
    End Sub

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Creates a new Device and adds it to our collection of Devices
    ''' </summary>
    Public Overrides Function AddDevice(Optional ByVal Serial As String = "") As IDevice
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes a Device from our collection of Devices
    ''' </summary>
    Public Overrides Function RemoveDevice(ByVal Device As IDevice) As Integer
        Return DEV_ERROR.CANNOT_REMOVE_OBJECT_FROM_COLLECTION
    End Function

    ''' <summary>
    ''' Loop through serial ports 1-4 and create devices
    ''' </summary>
    Public Overrides Function Refresh() As Integer

        Dim Configuration As New API.COMMCONFIG
        ' Size of the structure including Padding. It is copied into dwSize on each pass because
        ' GetDefaultCommConfig overwrites size.
        Dim size As Integer = System.Runtime.InteropServices.Marshal.SizeOf(Configuration)
        Dim valid As Boolean
        Dim NewDevice As Device

        'Disconnect all existing devices
        Do While pDevices.Count > 0
            ' The loop relies on OnDevice_Removed taking pDevices(0) out of the collection;
            ' otherwise it never ends.
            pDevices(0).Close()
            Me.OnDevice_Removed(CType(pDevices(0), IDevice))
        Loop

        'Clear collection
        pDevices.Clear()

        'Detect all available ports
        Dim port As Byte = 1

        Do
            Configuration.dwSize = size
            ' Only COM1 to COM4 are probed, so COM5 to COM9 in COM_PORT are never detected here.
            valid = API.GetDefaultCommConfig("COM" & port.ToString, Configuration, size)
            ' CInt(True) is -1, so any successful call gives a nonzero value.
            If CInt(valid) <> 0 Then
                NewDevice = New Device(Me, CType(port, COM_PORT))
                Me.OnDevice_Added(NewDevice)
            End If
            port += CByte(1)
        Loop Until port > 4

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
