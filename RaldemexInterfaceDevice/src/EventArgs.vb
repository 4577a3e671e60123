''' <summary>
''' Carries event data as read-only properties: each class stores the values handed to its
''' constructor and never changes them. DeviceErrorEventArgs pairs an error code with its text.
''' LogModeChangedEventArgs, StatusChangedEventArgs and DeviceGroupEventArgs each carry a single
''' value. PacketDataEventArgs and RawDataEventArgs carry a packet or byte array together with a
''' separate count.
''' </summary>
Public Class DeviceErrorEventArgs

    Private _Error As Integer
    Private _ErrorString As String

    Public ReadOnly Property [Error]() As Integer
        Get
            Return _Error
        End Get
    End Property

    Public ReadOnly Property ErrorString() As String
        Get
            Return _ErrorString
        End Get
    End Property

    Public Sub New(ByVal [Error] As Integer, ByVal ErrorString As String)
        _Error = [Error]
        _ErrorString = ErrorString
    End Sub
End Class

Public Class LogModeChangedEventArgs

    Private _LogMode As DEV_LOG_MODE

    Public ReadOnly Property LogMode() As Raldemex.[Interface].Device.DEV_LOG_MODE
        Get
            Return _LogMode
        End Get
    End Property

    Public Sub New(ByVal LogMode As DEV_LOG_MODE)
        _LogMode = LogMode
    End Sub
End Class

Public Class PacketDataEventArgs

    Private _Packet As Packets.Packet
    Private _Count As Integer

    Public ReadOnly Property Packet() As Packets.Packet
        Get
            Return _Packet
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _Count
        End Get
    End Property

    Public Sub New(ByRef Packet As Packets.Packet, ByVal Count As Integer)
        ' The packet reference itself is stored, so handlers see the same Packet object the sender
        ' passed.
        _Packet = Packet
        _Count = Count
    End Sub
End Class

Public Class RawDataEventArgs

    Private _Bytes() As Byte
    Private _Count As Integer

    Public ReadOnly Property Bytes() As Byte()
        Get
            Return _Bytes
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _Count
        End Get
    End Property

    Public Sub New(ByRef Bytes() As Byte, ByVal Count As Integer)
        ' The array reference is stored, not copied, so later changes to the caller's buffer show
        ' through Bytes; Count is kept apart from Bytes.Length.
        _Bytes = Bytes
        _Count = Count
    End Sub
End Class

Public Class StatusChangedEventArgs

    Private _Status As DEV_STATUS


    Public ReadOnly Property [Status]() As DEV_STATUS
        Get
            Return _Status
        End Get
    End Property

    Public Sub New(ByVal [Status] As DEV_STATUS)
        _Status = [Status]
    End Sub
End Class

Public Class DeviceGroupEventArgs

    Private _Device As IDevice

    Public ReadOnly Property Device() As IDevice
        Get
            Return _Device
        End Get
    End Property

    Public Sub New(ByRef Device As IDevice)
        _Device = Device
    End Sub
End Class
