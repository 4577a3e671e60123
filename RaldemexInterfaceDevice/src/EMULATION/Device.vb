' Emulates a device without hardware. Bytes written are counted and reported through the
' raw-written event, and go nowhere else. Incoming bytes enter through RaiseRawDataRecieved. They
' either go straight to the raw-received event when ReadMonitor is on, or wait in a byte queue
' until Read drains them. Purge clears that queue, and LoadXML can turn the monitor on from saved
' settings.
Imports System.ComponentModel
Imports Raldemex.[Interface].Device.Packets
Imports System.Xml

Namespace EMULATION
Partial Public Class Device
    Inherits BaseDevice

    Private _ReadMonitor As Boolean = False
    ''' <summary>
    ''' Holds single bytes between RaiseRawDataRecieved and Read, in first-in first-out order.
    ''' </summary>
    Private _ReadQueue As New Queue

    Public Sub New(ByVal DeviceGroup As IDeviceGroup, ByVal Serial As String)
        MyBase.New(DeviceGroup)
        pSerial = Serial
        ' Log names come from the serial, for example "000001" gives "000001_rx.log" and
        ' "000001_tx.log"; DIRECTION is the array index.
        pLogFileName(DIRECTION.READ) = pSerial & "_rx.log"
        pLogFileName(DIRECTION.WRITE) = pSerial & "_tx.log"
    End Sub

#Region " Properties "
    <Category("Read Monitor"), Description("The read monitor listens for incoming data and raises a DataReceived event for processing.")> _
    Public Property ReadMonitor() As Boolean
        Get
            Return _ReadMonitor
        End Get
        Set(ByVal Value As Boolean)
            _ReadMonitor = Value
        End Set
    End Property



#End Region


#Region " Open, Close, Reset, Purge "


    Public Overrides Function Open() As Integer
        Return MyBase.Open()
    End Function

    Public Overrides Function Close(Optional ByVal Force As Boolean = False) As Integer
        Return MyBase.Close(False)
    End Function

    ''' <summary>
    ''' Reset only raises the DeviceReset event; the read queue is left untouched.
    ''' </summary>
    Public Overrides Function Reset() As Integer

        'Fail if device isn't open
        If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN

        OnDeviceReset()
        Return DEV_ERROR.OK

    End Function

    ''' <summary>
    ''' TX alone does nothing, because writes never keep any data to clear.
    ''' </summary>
    Public Overrides Function Purge(ByVal Buffer As DEVICE_PURGE_BUFFER) As Integer

        'If Buffer is either RX or Both...
        If Buffer = DEVICE_PURGE_BUFFER.BOTH Or Buffer = DEVICE_PURGE_BUFFER.RX Then _
        _ReadQueue.Clear()

        Return DEV_ERROR.OK

    End Function

#End Region


#Region " Working with Raw Data "


    Public Overrides Function Write(ByVal Buffer() As Byte, Optional ByRef BytesWritten As Integer = 0) As Integer

        ' Every byte always counts as written, since no transport exists to refuse any of them.
        BytesWritten = Buffer.Length
        OnRawDataWritten(Buffer, BytesWritten)

        Return DEV_ERROR.OK

    End Function

    ''' <summary>
    ''' Buffer is resized to BytesToRead even when fewer bytes are queued. For example, with 3 bytes
    ''' queued and BytesToRead 5, BytesRead is 3 and the last two slots stay 0. An empty queue gives
    ''' BytesRead 0, and the event still fires.
    ''' </summary>
    Public Overrides Function Read(ByRef Buffer() As Byte, ByVal BytesToRead As Integer, Optional ByRef BytesRead As Integer = 0) As Integer

        Dim BytesLeftToRead As Integer = BytesToRead
        ReDim Buffer(BytesToRead - 1)
        BytesRead = 0

        While _ReadQueue.Count > 0 And BytesLeftToRead > 0
            Buffer(BytesRead) = CByte(_ReadQueue.Dequeue)
            BytesRead += 1
            BytesLeftToRead -= 1
        End While

        OnRawDataReceived(Buffer, BytesRead)

    End Function

    ''' <summary>
    ''' With the monitor on, the bytes bypass the queue, so a later Read will not see them.
    ''' </summary>
    Public Sub RaiseRawDataRecieved(ByRef Buffer As Byte(), ByVal BytesReceived As Integer)

        If _ReadMonitor Then
            OnRawDataReceived(Buffer, BytesReceived)
            Exit Sub
        End If

        For i As Integer = 0 To BytesReceived - 1
            _ReadQueue.Enqueue((Buffer(i)))
        Next


    End Sub

#End Region


#Region " XML Persistence "

    Friend Overrides Function LoadXML(ByRef xmlrd As XmlTextReader) As Integer

        ' Base settings load first, then the emulation's own attribute; when the attribute is
        ' absent, the current value is kept.
        MyBase.LoadXML(xmlrd)

        With xmlrd

            If Not .GetAttribute("readmonitor") Is Nothing Then _
            _ReadMonitor = CType(.GetAttribute("readmonitor"), Boolean)

        End With

    End Function

#End Region


#Region " Destruction "

    Protected Overrides Sub Disposing()
        Close(False)
    End Sub

#End Region


End Class
End Namespace
