Option Strict On
Option Explicit On

Imports System.Xml
Imports System.Threading

Namespace REMOTE
Partial Public Class Device
    Inherits BaseDevice

#Region " Network Attributes "

    ''' <summary>
    ''' Represents a TCP/IP client used for processing data sent by the device. 
    ''' </summary>
    ''' <remarks></remarks>
    Dim WithEvents _RxClient As NetClient

    ''' <summary>
    ''' Represents a TCP/IP client used for processing data received by the device. The TX port 
    ''' of the remote unit is a blocking TCP socket, meaning that it cannot receive data back from 
    ''' the central reader. 
    ''' </summary>
    ''' <remarks></remarks>
    Dim WithEvents _TxClient As NetClient

#End Region

#Region " Constructor "

    Public Sub New(ByVal DeviceGroup As IDeviceGroup, ByVal Serial As String)
        MyBase.New(DeviceGroup)
        pSerial = Serial
        pLogFileName(DIRECTION.READ) = pSerial & "_rx.log"
        pLogFileName(DIRECTION.WRITE) = pSerial & "_tx.log"
        _RxClient = New NetClient(CType(Me, IDevice), NETCLIENT_TYPE.RX)
        _TxClient = New NetClient(CType(Me, IDevice), NETCLIENT_TYPE.TX)
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Represents a TCP/IP client used for processing data sent by the device. 
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
    <System.ComponentModel.CategoryAttribute("Network")> _
    <System.ComponentModel.DescriptionAttribute("The Net Client for rx data.")> _
    Public ReadOnly Property RxNetClient() As NetClient
        Get
            Return _RxClient
        End Get
    End Property

    ''' <summary>
    ''' Represents a TCP/IP client used for processing data received by the device. The TX port 
    ''' of the remote unit is a blocking TCP socket, meaning that it cannot receive data back from 
    ''' the central reader. 
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
    <System.ComponentModel.CategoryAttribute("Network")> _
    <System.ComponentModel.DescriptionAttribute("The Net Client for tx data.")> _
    Public ReadOnly Property TxNetClient() As NetClient
        Get
            Return _TxClient
        End Get
    End Property

#End Region

#Region " Open, Close & Reset "

    ''' <summary>
    ''' Open the connection with the Device
    ''' </summary>
    Public Overrides Function Open() As Integer
        'Checks to see if the device is already open
        If pStatus = DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_CLOSED

        'Attempt to connect both TCP Clients. 
        If _RxClient.Connect Or _TxClient.Connect Then
            ' Or evaluates both operands, so both Connect calls always run. The device opens when
            ' either client connects.
            Return MyBase.Open
        Else
            ' The status becomes PROBLEM only when neither client connected.
            Me.OnStatusChanged(DEV_STATUS.PROBLEM)
            Return DEV_ERROR.DEVICE_OPEN_FAILED
        End If

    End Function

    ''' <summary>
    ''' Closes the interface with the Device
    ''' </summary>
    Public Overrides Function Close(Optional ByVal Force As Boolean = False) As Integer
        If pStatus = DEV_STATUS.CLOSED Then Return DEV_ERROR.DEVICE_NOT_OPEN

        ' If the Rx disconnect throws, the Tx client stays connected and the base Close is
        ' skipped, so the device keeps its current status.
        Try
            _RxClient.Disconnect()
            _TxClient.Disconnect()
        Catch ex As Exception
            Return DEV_ERROR.DEVICE_CLOSE_FAILED
        End Try

        Return MyBase.Close

    End Function

    ''' <summary>
    ''' Performs a software reset. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Reset() As Integer
        'Check to see if the device is open.
        If pStatus <> DEV_STATUS.OPEN Then
            Return DEV_ERROR.DEVICE_NOT_OPEN
        End If

        'Simply invoke the DeviceReset event.
        Me.OnDeviceReset()

        Return DEV_ERROR.OK

    End Function

#End Region
    
#Region " Read, Write & Purge "

    ''' <summary>
    ''' Clears the read and/or transmit buffer
    ''' </summary>
    ''' <param name="Buffer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Purge(ByVal Buffer As DEVICE_PURGE_BUFFER) As Integer
        If Buffer = DEVICE_PURGE_BUFFER.BOTH _
            Or Buffer = DEVICE_PURGE_BUFFER.RX _
        Then
        End If

        If Buffer = DEVICE_PURGE_BUFFER.BOTH _
            Or Buffer = DEVICE_PURGE_BUFFER.TX _
        Then
        End If

        Return DEV_ERROR.OK

    End Function

    ''' <summary>
    ''' Sends data to the device via the network client
    ''' </summary>
    ''' <param name="Buffer">The data that is to be sent to the device</param>
    ''' <returns>A DEV_ERROR code</returns>
    ''' <remarks></remarks>
    Public Overrides Function Write(ByVal Buffer() As Byte, _
        Optional ByRef BytesWritten As Integer = 0) As Integer

        ' Status is checked first so a closed device never reaches the network client.
        If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN

        'Loads data into the buffer. This buffer will then be
        'pushed through to the remote unit. 
        If Me.CheckNetClient Then
            Try
                ' Writes go out through the Rx client; per the field notes the Tx socket cannot
                ' take data back from the central reader.
                _RxClient.Write(Buffer, Buffer.Length)
            Catch ex As Exception
                Return DEV_ERROR.WRITE_FAILED
            End Try

            OnRawDataWritten(Buffer, BytesWritten)
            Return DEV_ERROR.OK
        Else
            Return DEV_ERROR.WRITE_FAILED
        End If

    End Function

    ''' <summary>
    ''' Read Data from the network client
    ''' </summary>
    ''' <param name="Buffer">A byte array with the specified amout of data</param>
    ''' <param name="BytesToRead">The number of bytes to read</param>
    ''' <returns>A DEV_ERROR code</returns>
    ''' <remarks></remarks>
    Public Overrides Function Read(ByRef Buffer() As Byte, ByVal BytesToRead As Integer, _
        Optional ByRef BytesRead As Integer = 0) As Integer
        If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN

        'Reads data from the remote unit into the buffer.
        If Me.CheckNetClient Then
            Try
                ' The Rx client also serves reads, so it carries traffic in both directions.
                Me._RxClient.Read(Buffer, BytesToRead, BytesRead)
            Catch ex As Exception
                Return DEV_ERROR.READ_FAILED
            End Try

            OnRawDataReceived(Buffer, BytesRead)
            Return DEV_ERROR.OK
        Else
            Return DEV_ERROR.READ_FAILED
        End If

    End Function

#End Region

#Region " LoadXML "

    ''' <summary>
    ''' Each attribute is optional. A missing one leaves that client setting unchanged.
    ''' </summary>
    Friend Overrides Function LoadXML(ByRef xmlrd As System.Xml.XmlTextReader) As Integer

        With xmlrd

            'Network settings
            If Not (.GetAttribute("rxipaddress") Is Nothing) Then _RxClient.RemoteIP = .GetAttribute("rxipaddress")
            ' CInt throws on a non-numeric port value, so a bad rxport or txport aborts the load
            ' before the base settings are read.
            If Not (.GetAttribute("rxport") Is Nothing) Then _RxClient.RemotePort = CInt(.GetAttribute("rxport"))
            If Not (.GetAttribute("txipaddress") Is Nothing) Then _TxClient.RemoteIP = .GetAttribute("txipaddress")
            If Not (.GetAttribute("txport") Is Nothing) Then _TxClient.RemotePort = CInt(.GetAttribute("txport"))

        End With

        ' Base settings are read after the network attributes, from the same reader position.
        Call MyBase.LoadXML(xmlrd)

        Return DEV_ERROR.OK

    End Function

#End Region
#Region " Helper Functions "

    ''' <summary>
    ''' Checks the status of the network client. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    '''  Primarilly used to pick up on the event that a device was disconnected from another
    '''  thread. 
    ''' </remarks>
    Private Function CheckNetClient() As Boolean

        ' A dropped Rx socket while the status is OPEN means the link was lost elsewhere. Close
        ' runs first so the status ends as PROBLEM rather than CLOSED.
        If Not (_RxClient.Connected) And pStatus = DEV_STATUS.OPEN Then
            ' The device was disconnected from another thread/process.
            Me.Close()
            Me.OnStatusChanged(DEV_STATUS.PROBLEM)
            Return False
        Else
            ' Also true when the status is not OPEN; Read and Write check the status before
            ' calling this.
            Return True 'We're good!
        End If

    End Function

#End Region
#Region " Dispose "


    Protected Overloads Overrides Sub Disposing()
        ' On a device that is already closed, Close just returns DEVICE_NOT_OPEN, so disposing
        ' twice changes nothing.
        Me.Close()
        
    End Sub

#End Region

End Class
End Namespace
