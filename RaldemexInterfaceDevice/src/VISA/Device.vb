Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace VISA
Partial Public Class Device
    Inherits BaseDevice

#Region " Private Attributes "

    ''' <summary>
    ''' The device's GPIB connection address
    ''' </summary>
    Private _GPIBAddress As String

    ''' <summary>
    ''' The device's TCPIP connection address
    ''' </summary>
    Private _TCPIPAddress As String

    ''' <summary>
    ''' The VISA handle to this device
    ''' </summary>
    Private _Vi As Integer

    ''' <summary>
    ''' The VISA device's connection method.
    ''' </summary>
    Private _ConnectionType As CONNECTION_TYPE

    ''' <summary>
    ''' The VISA device's connection number. for the given connection type.
    ''' </summary>
    Private _ConnectionNumber As Byte

    'The device's Vendor ID
    Private _VendorID As Integer

    'The device's Product ID
    Private _ProductID As Integer

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Takes the connection type, number and addresses from the resource string, which ends at
    ''' its first null.
    ''' </summary>
    Friend Sub New(ByVal DeviceGroup As IDeviceGroup, ByVal Resource As String)
        MyBase.New(DeviceGroup)

        Dim Parts() As String = Resource.Split(CChar(vbNullChar))(0).Trim.Split(New String() {"::"}, StringSplitOptions.None)
        Dim Name As String = Parts(0).TrimEnd("0123456789".ToCharArray)

        If [Enum].IsDefined(GetType(CONNECTION_TYPE), Name.ToUpper) Then _ConnectionType = CType([Enum].Parse(GetType(CONNECTION_TYPE), Name.ToUpper), CONNECTION_TYPE)
        _ConnectionNumber = CByte(Val(Parts(0).Substring(Name.Length)))
        pSerial = Resource.Split(CChar(vbNullChar))(0).Trim

        Select Case _ConnectionType
            Case CONNECTION_TYPE.GPIB
                _GPIBAddress = Parts(1)
            Case CONNECTION_TYPE.USB
                _VendorID = Convert.ToInt32(Parts(1), 16)
                _ProductID = Convert.ToInt32(Parts(2), 16)
                pSerial = Parts(3)
            Case CONNECTION_TYPE.TCPIP
                _TCPIPAddress = Parts(1)
        End Select
        pLogFileName(DIRECTION.READ) = pSerial & "_rx.log"
        pLogFileName(DIRECTION.WRITE) = pSerial & "_tx.log"
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' The VISA device's connection method
    ''' </summary>
    ''' <remarks></remarks>
    <Category("VISA"), _
    Description("The VISA device's connection method")> _
    Public ReadOnly Property ConnectionType() As CONNECTION_TYPE
        Get
            Return _ConnectionType
        End Get
    End Property

    ''' <summary>
    ''' The VISA device's connection number. 
    ''' </summary>
    ''' <remarks></remarks>
    <Category("VISA"), _
    Description("The VISA device's connection number")> _
    Public ReadOnly Property ConnectionNumber() As Byte
        Get
            Return _ConnectionNumber
        End Get
    End Property

    ''' <summary>
    ''' The device's Vendor ID
    ''' </summary>
    <Category("VISA"), _
    Description("The device's Vendor ID")> _
    Public ReadOnly Property VendorID() As Integer
        Get
            Return _VendorID
        End Get
    End Property

    ''' <summary>
    ''' The device's Product ID
    ''' </summary>
    <Category("VISA"), _
    Description("The device's Product ID")> _
    Public ReadOnly Property ProductID() As Integer
        Get
            Return _ProductID
        End Get
    End Property

    ''' <summary>
    ''' The device's GPIB connection address
    ''' </summary>
    ''' <remarks></remarks>
    <Category("VISA"), _
    Description("The device's GPIB connection address")> _
    Public ReadOnly Property GPIBAddress() As String
        Get
            Return _GPIBAddress
        End Get
    End Property

    ''' <summary>
    ''' The device's TCPIP connection address
    ''' </summary>
    ''' <remarks></remarks>
    <Category("VISA"), _
    Description("The device's TCPIP connection address")> _
    Public ReadOnly Property TCPIPAddress() As String
        Get
            Return _TCPIPAddress
        End Get
    End Property

    ''' <summary>
    ''' VISA Resource string used when connecting to the device
    ''' </summary>
    ''' <remarks></remarks>
    <Category("VISA"), _
    Description(" VISA Resource string used when connecting to the device")> _
    Public ReadOnly Property Resource() As String
        Get
            Select Case _ConnectionType
                Case CONNECTION_TYPE.GPIB
                    ' For example, board 0 and address 12 give "GPIB0::12::INSTR".
                    Return "GPIB" & Me._ConnectionNumber _
                        & "::" & Me._GPIBAddress & "::INSTR"
                Case CONNECTION_TYPE.USB
                    ' Hex pads the IDs to four uppercase digits: VendorID 4660 gives "0x1234" and
                    ' ProductID 18 gives "0x0012". The serial number comes last.
                    Return "USB" & Me._ConnectionNumber _
                        & "::0x" & Hex(Me._VendorID).PadLeft(4, CChar("0")) _
                        & "::0x" & Hex(Me._ProductID).PadLeft(4, CChar("0")) _
                        & "::" & Me.pSerial & "::INSTR"
                Case CONNECTION_TYPE.TCPIP
                    Return "TCPIP" & Me._ConnectionNumber _
                        & "::" & Me._TCPIPAddress & "::inst0::INSTR"
                Case CONNECTION_TYPE.ASRL
                    Return "ASRL" & Me._ConnectionNumber _
                        & "::INSTR"
                Case Else
                    ' An unknown connection type yields an empty resource string, so viOpen fails.
                    Return ""
            End Select
        End Get
    End Property

#End Region

#Region " Open, Close & Reset "

    ''' <summary>
    ''' Opens the connection to the very low frequency device.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Open() As Integer

        Dim RetCount As Integer

        If pStatus = DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_CLOSED

        'Attempt to Open up this item.
        Dim Result As Integer

        'Opens a session to the Input Output resource.
        Result = API.viOpen( _
            DirectCast(Me.DeviceGroup, DeviceGroup)._Session, _
            Me.Resource, 0, 0, Me._Vi _
        )

        ' VISA returns 0 for plain success; any other status, including positive completion codes,
        ' counts as failure here. The identify write below sends 6 bytes: "*IDN?" plus the line
        ' feed.
        If Result = 0 Then

            'Issue on the device to identify itself.
            Result = API.viWrite(Me._Vi, "*IDN?" & Chr(10), 6, RetCount)

            If Result = 0 Then

                'Read from the device.
                Dim Buffer As IntPtr = Marshal.AllocCoTaskMem(1024)
                ' The reply is read into a 1024-byte unmanaged buffer, and RetCount gives the
                ' length actually received.
                Result = API.viRead(Me._Vi, Buffer, 1024, RetCount)

                If Result = 0 Then

                    ' The identification reply becomes the device description, including any
                    ' terminator the instrument sent.
                    pDescription = Marshal.PtrToStringAnsi(Buffer, RetCount)

                    System.Runtime.InteropServices.Marshal.FreeCoTaskMem(Buffer)

                    Return MyBase.Open()

                End If
                System.Runtime.InteropServices.Marshal.FreeCoTaskMem(Buffer)
            End If
            ' The session opened above is closed again, as Close refuses a device that is not open.
            API.viClose(Me._Vi)
        End If

        ' Reached after any failed step; Result holds the status of the step that failed.
        Me.OnStatusChanged(DEV_STATUS.PROBLEM)
        Me.OnDeviceError(Result, "Error Opening VI Device")

        Return DEV_ERROR.DEVICE_OPEN_FAILED

    End Function

    ''' <summary>
    ''' Closes the connection on the very low frequency device.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Close(Optional ByVal Force As Boolean = False) As Integer

        Dim Result As Integer

        If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN

        Result = API.viClose(Me._Vi)

        ' With Force, a viClose failure is ignored and the base Close still runs.
        If (Result <> 0) AndAlso (Not Force) Then
            Me.OnStatusChanged(DEV_STATUS.PROBLEM)
            Me.OnDeviceError(Result, "Error Closing VI Device")
            Return DEV_ERROR.DEVICE_CLOSE_FAILED
        End If

        Return MyBase.Close()

    End Function

    ''' <summary>
    ''' Performs a device reset.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Reset() As Integer

        If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN
        ' Sends the standard *RST command and returns the Write result.
        Return Me.Write("*RST")

    End Function

#End Region
#Region " Read, Write & Purge "

    ''' <summary>
    ''' Purges the VI Read and Write Buffer
    ''' </summary>
    ''' <param name="Buffer"></param>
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
    ''' Writes data to the very low frequency device.
    ''' </summary>
    ''' <param name="Buffer"></param>
    ''' <remarks></remarks>
    Public Overrides Function Write(ByVal Buffer() As Byte, _
        Optional ByRef BytesWritten As Integer = 0) As Integer

        Dim Result As Integer
        ' Code page 1252 is single-byte, so each byte becomes one character and WriteBuffer.Length
        ' equals Buffer.Length.
        Dim Ascii As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

        If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN

        Dim WriteBuffer As String = Ascii.GetString(Buffer)

        Result = API.viWrite(Me._Vi, WriteBuffer, WriteBuffer.Length, BytesWritten)

        If Result <> 0 Then
            ProcessError(Result, "Error Writing to VI Device")
            Return DEV_ERROR.WRITE_FAILED
        Else
            Me.OnRawDataWritten(Buffer, BytesWritten)
            Return DEV_ERROR.OK
        End If

    End Function

    Public Overrides Function Read(ByRef Buffer() As Byte, _
        ByVal BytesToRead As Integer, _
        Optional ByRef BytesRead As Integer = 0) As Integer

        Dim Result As Integer
        Dim Ascii As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

        If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN

        Dim ReadBuffer As IntPtr = Marshal.AllocCoTaskMem(BytesToRead)

        'Try the read operation. piggybackt on any timeout error here because
        'devices can be dumb.
        Result = API.viRead(Me._Vi, ReadBuffer, BytesToRead, BytesRead)

        ' -1073807339 is the VISA timeout status, so a read that times out still returns the bytes
        ' that arrived, reported as success. Positive statuses are successes too, such as a read
        ' that filled the count before the end of the message.
        If Result < 0 And Not (Result = -1073807339) Then
            Marshal.FreeCoTaskMem(ReadBuffer)
            ProcessError(Result, "Error Reading from VI Device")
            Return DEV_ERROR.READ_FAILED
        Else

            ' Only BytesRead bytes are converted; the rest of the unmanaged buffer is ignored.
            Dim Received As String = Marshal.PtrToStringAnsi(ReadBuffer, BytesRead)
            Marshal.FreeCoTaskMem(ReadBuffer)

            ' Buffer is replaced with a new array; the caller's array is not filled in place.
            Buffer = Ascii.GetBytes(Received)

            Me.OnRawDataReceived(Buffer, BytesRead)
            Return DEV_ERROR.OK

        End If

    End Function

#End Region
#Region " LoadXML "

    Friend Overrides Function LoadXML(ByRef xmlrd As System.Xml.XmlTextReader) As Integer

        Call MyBase.LoadXML(xmlrd)

        With xmlrd

        End With

        Return DEV_ERROR.OK

    End Function

#End Region
#Region " Helper Functions "

    Private Sub ProcessError(ByVal ErrorCode As Integer, ByVal ErrorString As String)
        Dim ErrCode As Integer = ErrorCode
        Me.OnDeviceError(ErrorCode, ErrorString)
    End Sub

#End Region
#Region " Dispose "

    Protected Overloads Overrides Sub Disposing()

    End Sub

#End Region

End Class
End Namespace
