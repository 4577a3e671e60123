' Drives a Windows serial port through kernel32 handle calls, with the port handle in _RS as the
' shared state: any value of zero or less is treated as closed throughout. Open creates an
' overlapped handle, seeds a DCB from the port, rebuilds it from the baud, parity, data and stop
' fields plus the XON/XOFF flag, then sets the queue sizes and timeouts and can start a background
' read thread. Write and Read each build a fresh OVERLAPPED with its own manual-reset event, wait
' for completion and raise the raw-data events. Close releases the handle and signals the read
' thread to stop. Baud, parity, data bits, stop bits and XON/XOFF are only stored by their setters
' and take effect at the next Open, while Timeout is applied at once if the port is open.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Threading
Imports System.Runtime.InteropServices

Namespace SERIAL

Partial Public Class Device
    Inherits BaseDevice

#Region " Attributes "

    ''' <summary>
    ''' Overlapped I/O (FILE_FLAG_OVERLAPPED) or plain blocking I/O on the port handle.
    ''' </summary>
    Friend Enum MODE As Byte
        NON_OVERLAPPED = 0
        OVERLAPPED = 1
    End Enum

    ''' <summary>
    ''' Set once by the constructor; its name, such as "COM3", becomes pSerial, the log file names
    ''' and the "\\.\COM3" path that Open passes to CreateFile.
    ''' </summary>
    Friend _Port As COM_PORT
    ''' <summary>
    ''' Open sets this to OVERLAPPED at its start, and it only decides whether FILE_FLAG_OVERLAPPED
    ''' is passed to CreateFile.
    ''' </summary>
    Friend _Mode As MODE

    'Handle to the serial port
    Friend _RS As IntPtr

    ' Communication parameters
    Friend _ReadMonitor As Boolean
    ''' <summary>
    ''' Used as the read size when Read is asked for 0 bytes, which the read thread always does, and
    ''' as both queue sizes given to SetupComm in Open.
    ''' </summary>
    Friend _ReadMonitorMaxBufferSize As Long = 128
    Friend _ReadMonitorFixedBuffer As Boolean

    ''' <summary>
    ''' Milliseconds, used both as ReadTotalTimeoutConstant and as the wait limit in Read; 500 by
    ''' default.
    ''' </summary>
    Friend _Timeout As Integer
    Friend _Parity As DATA_PARITY
    Friend _StopBits As DATA_STOP_BITS
    Friend _BaudRate As Integer
    Friend _DataBits As Integer
    ''' <summary>
    ''' Decides in Open whether the fOutX and fInX bits of the DCB are set or cleared.
    ''' </summary>
    Private _UseXonXoff As Boolean

#End Region
#Region " Mandatory attributes to be passed to the GCHandle.Alloc method "

    ''' <summary>
    ''' Each Write or Read replaces its structure with a new one, which carries that call's event
    ''' handle until the Finally block closes it.
    ''' </summary>
    Friend _OvlW As API.OVERLAPPED
    Friend _OvlR As API.OVERLAPPED
    ''' <summary>
    ''' Reallocated by every Read to exactly the requested size and handed back as the caller's
    ''' Buffer, so the caller's array is replaced rather than filled.
    ''' </summary>
    Dim _RxBuf() As Byte

#End Region
#Region " Threading Attributes "

    ''' <summary>
    ''' A new thread is created on each StartReadThread; it runs ProcessReadThread.
    ''' </summary>
    Friend _ReadThread As Thread                         'Comumnication Thread for receive data 
    ''' <summary>
    ''' Reset when a read thread starts and Set by StopReadThread; the loop polls it with
    ''' WaitOne(0), and because it auto-resets, the poll that sees it signalled also clears it.
    ''' </summary>
    Private _RX_Stop As New AutoResetEvent(False)       'Sinaling that we should stop the thread
    Private _Disposed As Boolean

#End Region
#Region " Constructor "

    ''' <summary>
    ''' No handle is opened here; the port starts at 9600 baud, 8 data bits, no parity, 1 stop bit
    ''' and a 500 ms timeout.
    ''' </summary>
    Public Sub New(ByVal DeviceGroup As IDeviceGroup, ByVal Port As COM_PORT)
        MyBase.New(DeviceGroup)
        _Port = Port
        pSerial = Port.ToString
        pLogFileName(DIRECTION.READ) = pSerial & "_rx.log"
        pLogFileName(DIRECTION.WRITE) = pSerial & "_tx.log"
        _BaudRate = 9600
        _DataBits = 8
        _Parity = DATA_PARITY.NO_PARITY
        _StopBits = DATA_STOP_BITS.STOP_BIT_1
        _Timeout = 500
    End Sub

#End Region
#Region " Public Properties "

    <Category("Read Monitor"), _
    Description("The read monitor listens for incoming data and raises a DataReceived event for processing.")> _
    Public Property ReadMonitor() As Boolean
        Get
            Return _ReadMonitor
        End Get
        Set(ByVal Value As Boolean)
            _ReadMonitor = Value
        End Set
    End Property

    <Category("Read Monitor"), _
    Description("The maximum amount (in bytes) that the Read Monitor takes from the FTD2XX receive buffer at any one time.")> _
    Public Property ReadMonitorMaxBufferSize() As Long
        Get
            Return _ReadMonitorMaxBufferSize
        End Get
        Set(ByVal Value As Long)
            ' Zero and negative values are ignored, so the size passed to SetupComm and ReDim
            ' stays positive.
            If Value > 0 Then _ReadMonitorMaxBufferSize = Value
        End Set
    End Property

    <Category("Read Monitor"), _
    Description("A fixed buffer is used by the Read Monitor to take data from the FTD2XX receive buffer.")> _
    Public Property ReadMonitorFixedBuffer() As Boolean
        Get
            Return _ReadMonitorFixedBuffer
        End Get
        Set(ByVal Value As Boolean)
            _ReadMonitorFixedBuffer = Value
        End Set
    End Property

    <Category("Serial"), _
     Description("COM Port to which the device is linked.")> _
    Public ReadOnly Property Port() As COM_PORT
        Get
            Return _Port
        End Get
    End Property

    <Category("Serial"), _
     Description("Comunication timeout in seconds.")> _
    Public Overridable Property Timeout() As Integer
        Get
            Return _Timeout
        End Get
        Set(ByVal value As Integer)
            ' A value of 0 becomes 500; SetTimeout returns at once while the port is closed, and
            ' Open applies the value later.
            _Timeout = CInt(IIf(value = 0, 500, value))
            SetTimeout()
        End Set
    End Property

    <Category("Serial"), _
         Description("Comunication parity.")> _
    Public Property Parity() As DATA_PARITY
        Get
            Return _Parity
        End Get
        Set(ByVal value As DATA_PARITY)
            _Parity = value
        End Set
    End Property

    <Category("Serial"), _
         Description("Comunication Stop Bit.")> _
    Public Property StopBit() As DATA_STOP_BITS
        Get
            Return _StopBits
        End Get
        Set(ByVal value As DATA_STOP_BITS)
            _StopBits = value
        End Set
    End Property

    <Category("Serial"), _
     Description("Comunication Baud Rate.")> _
    Public Property BaudRate() As Integer
        Get
            Return _BaudRate
        End Get
        Set(ByVal value As Integer)
            _BaudRate = value
        End Set
    End Property

    <Category("Serial"), _
         Description("Comunication Data Bits.")> _
    Public Property DataBits() As Integer
        Get
            Return _DataBits
        End Get
        Set(ByVal value As Integer)
            _DataBits = value
        End Set
    End Property

    Public WriteOnly Property Rts() As Boolean
        Set(ByVal value As Boolean)

            ' Does nothing while the port is closed, and the value is not remembered for the next
            ' Open.
            If _RS.ToInt32 > 0 Then
                If value Then
                    'set
                    API.EscapeCommFunction(_RS, Win32EscapeCodes.SETRTS)
                Else
                    'clear
                    API.EscapeCommFunction(_RS, Win32EscapeCodes.CLRRTS)
                End If
            End If
        End Set
    End Property

    Public WriteOnly Property Dtr() As Boolean
        Set(ByVal value As Boolean)
            If _RS.ToInt32 > 0 Then
                If value Then
                    'set
                    API.EscapeCommFunction(_RS, Win32EscapeCodes.SETDTR)
                Else
                    'clear
                    API.EscapeCommFunction(_RS, Win32EscapeCodes.CLRDTR)
                End If
            End If
        End Set
    End Property

    <Category("Serial"), _
         Description("Modem Status.")> _
    Public ReadOnly Property ModemStatus() As MODEM_STATUS_BITS
        Get
            Dim StatusValue As Integer = 0

            ' Returns the raw register bits, so several lines at once give a combined value; CTS
            ' and DSR together give &H30, which is no single member. A closed port or a failed
            ' call gives 0.
            If _RS.ToInt32 > 0 Then
                If API.GetCommModemStatus(_RS, StatusValue) Then
                    Return CType(StatusValue, MODEM_STATUS_BITS)
                Else
                    Return 0
                End If
            Else
                Return 0
            End If

        End Get
    End Property

    <Category("Serial"), _
     Description("Set XON/XOFF mode.")> _
    Public Property UseXonXoff() As Boolean
        Get
            Return _UseXonXoff
        End Get
        Set(ByVal value As Boolean)
            _UseXonXoff = value
        End Set
    End Property

    <Category("Serial"), _
     Description("Returns the number of bytes inside Rx buffer.")> _
    Public ReadOnly Property RxQueueSize() As Integer
        Get
            Dim Stat As API.COMSTAT
            Stat.cbInQue = 0

            Dim Err As Integer
            Dim Errors As Integer

            ' ClearCommError fills COMSTAT, whose cbInQue is the count of received bytes not yet
            ' read; the error flags it returns are ignored.
            If _RS.ToInt32 > 0 Then
                Err = API.ClearCommError(_RS, Errors, Stat)
                Return Stat.cbInQue
            Else
                Return 0
            End If

        End Get
    End Property

#End Region
#Region " Open, Close & Reset "

    Public Overrides Function Open() As Integer
        Dim PendingBytes As Integer
        Dim dcb As API.DCB
        _Mode = MODE.OVERLAPPED

        ' With the mode fixed above, this is always FILE_FLAG_OVERLAPPED, which the overlapped
        ' Write and Read rely on.
        Dim CreateFileFlags As Integer = CType(IIf(_Mode = MODE.OVERLAPPED, API.Win32FileAttributes.FILE_FLAG_OVERLAPPED, 0), Integer)

        Dim cmdControlComport As String
        Dim dcbControlComport As String
        Dim retValue As Integer

        ' Every COM_PORT member is 1 to 9, so this rejects only a value of zero.
        If CType(_Port, Integer) > 0 Then
            Try

                ' Create Serial Port File Handle
                _RS = API.CreateFile("\\.\" & _Port.ToString(), _
                    API.Win32FileAccess.GENERIC_READ Or API.Win32FileAccess.GENERIC_WRITE, _
                    0, 0, _
                    API.Win32CreationDispositions.OPEN_EXISTING, _
                    CType(CreateFileFlags, API.Win32FileAttributes), 0)

                ' CreateFile returns -1 on failure, so this test treats both -1 and 0 as a failed
                ' open.
                If _RS.ToInt32 > 0 Then

                    'Read and Purge the DCOM setup
                    retValue = API.ClearCommError(_RS, PendingBytes, Nothing)
                    ' Discards stale bytes in both queues before configuring.
                    retValue = API.PurgeComm(_RS, PURGE_COMM_ERRORS.PURGE_RXCLEAR Or PURGE_COMM_ERRORS.PURGE_TXCLEAR)
                    ' The current state seeds the DCB, so BuildCommDCB only overrides the fields
                    ' named in its string and the rest of the port's settings are kept.
                    retValue = API.GetCommState(_RS, dcb)

                    dcbControlComport = "NOEMS"
                    ' Picks the letter by parity value: 0 gives "N", 1 "O", 2 "E", 3 "M" and 4 "S".
                    dcbControlComport = dcbControlComport.Substring(CInt(_Parity), 1)

                    'build the dcb definition string
                    cmdControlComport = String.Format("baud={0} parity={1} data={2} stop={3}", _BaudRate, dcbControlComport, _DataBits, CInt(_StopBits))

                    'initialize the dcb
                    retValue = API.BuildCommDCB(cmdControlComport, dcb)
                    ' DATA_PARITY uses the Win32 parity codes 0 to 4, so the field can take the
                    ' enum value directly. With the defaults the string above reads "baud=9600
                    ' parity=N data=8 stop=0".
                    dcb.Parity = CType(_Parity, Byte)
                    ' Sets or clears only bits 8 and 9 (768 is &H300), which are fOutX and fInX,
                    ' and keeps every other flag that BuildCommDCB and the port set.
                    If _UseXonXoff Then dcb.Bits1 = dcb.Bits1 Or 768% Else dcb.Bits1 = dcb.Bits1 And Not 768%

                    'set the com state
                    retValue = API.SetCommState(_RS, dcb)

                    ' Only SetCommState's result is checked; the earlier results in retValue are
                    ' overwritten without being acted on.
                    If retValue = 0 Then
                        ' The port is let go, so it is not held open and locked.
                        API.CloseHandle(_RS)
                        _RS = New IntPtr(0)
                        OnStatusChanged(DEV_STATUS.PROBLEM)
                        OnDeviceError(retValue, "Error Setting Comm State")
                        Return DEV_ERROR.DEVICE_OPEN_FAILED
                    Else
                        'Config the serial port internal buffers.
                        retValue = API.SetupComm(_RS, CType(_ReadMonitorMaxBufferSize, Integer), CType(_ReadMonitorMaxBufferSize, Integer))

                        'T/O control struct
                        SetTimeout()

                        'Launch reading thread
                        If _ReadMonitor Then StartReadThread()
                    End If

                Else

                    OnStatusChanged(DEV_STATUS.PROBLEM)
                    OnDeviceError(DEV_ERROR.DEVICE_OPEN_FAILED, "Open Failed")
                    Return DEV_ERROR.DEVICE_OPEN_FAILED

                End If

            Catch ex As Exception
                If _RS.ToInt32 > 0 Then API.CloseHandle(_RS)
                _RS = New IntPtr(0)
                OnStatusChanged(DEV_STATUS.PROBLEM)
                OnDeviceError(DEV_ERROR.DEVICE_OPEN_FAILED, "Open Failed")
                Return DEV_ERROR.DEVICE_OPEN_FAILED
            End Try

        Else

            OnStatusChanged(DEV_STATUS.PROBLEM)
            OnDeviceError(DEV_ERROR.DEVICE_OPEN_FAILED, "Open Failed")
            Return DEV_ERROR.DEVICE_OPEN_FAILED

        End If

        ' Only the fully configured path reaches the base Open; every failure returns
        ' DEVICE_OPEN_FAILED with _RS back at zero.
        Return MyBase.Open

    End Function

    Public Overrides Function Close(Optional ByVal Force As Boolean = False) As Integer

        Dim Result As Boolean

        ' When the port is already closed the handle steps are skipped and only the base Close
        ' runs.
        If _RS.ToInt32 > 0 Then

            Result = API.CloseHandle(_RS)

            If Not (Result) Then
                Return CInt(Result)
            Else

                ' Free the file Handle
                _RS = New IntPtr(0)

                ' Close the Serial communication Queue 
                StopReadThread()

            End If

        End If

        ' Reached after a closed port or a successful CloseHandle; the thread is only signalled,
        ' not waited for.
        Return MyBase.Close
    End Function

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

    Public Overrides Function Purge(ByVal Buffer As DEVICE_PURGE_BUFFER) As Integer

        ' Each direction is aborted and then cleared by separate PurgeComm calls; RXABORT also
        ' ends a read that the read thread is waiting on. A closed port is left alone and still
        ' gets OK.
        If _RS.ToInt32 > 0 Then

            If Buffer = DEVICE_PURGE_BUFFER.BOTH _
            Or Buffer = DEVICE_PURGE_BUFFER.RX _
            Then
                API.PurgeComm(_RS, PURGE_COMM_ERRORS.PURGE_RXABORT)
                API.PurgeComm(_RS, PURGE_COMM_ERRORS.PURGE_RXCLEAR)
            End If

            If Buffer = DEVICE_PURGE_BUFFER.BOTH _
            Or Buffer = DEVICE_PURGE_BUFFER.TX _
            Then
                API.PurgeComm(_RS, PURGE_COMM_ERRORS.PURGE_TXABORT)
                API.PurgeComm(_RS, PURGE_COMM_ERRORS.PURGE_TXCLEAR)
            End If

        End If

        Return DEV_ERROR.OK

    End Function

    Public Overrides Function Write(ByVal Buffer() As Byte, _
        Optional ByRef BytesWritten As Integer = 0) As Integer

        Dim Result As Integer
        Dim ErrNumber As Integer
        Dim Handle As GCHandle = Nothing
        _OvlW = New API.OVERLAPPED

        'Write to the Serial Port
        If _RS.ToInt32 > 0 Then
            Try
                'Pin the control structures
                Handle = GCHandle.Alloc(_OvlW, GCHandleType.Pinned)

                'Create Event for Overlapped I/O
                _OvlW.hEvent = API.CreateEvent(CType(Nothing, System.IntPtr), 1, 0, Nothing)

                ' The event is manual-reset and starts unsignalled; a zero handle means
                ' CreateEvent failed, and the Finally block still runs.
                If _OvlW.hEvent.ToInt32 = 0 Then
                    Return DEV_ERROR.WRITE_FAILED
                End If

                ' A write that completes at once sets BytesWritten here; a pending one gets the
                ' byte count from GetOverlappedResult.
                Result = API.WriteFile(_RS, Buffer, Buffer.Length, BytesWritten, _OvlW)

                ' For an overlapped handle, a zero result with ERROR_IO_PENDING means the write is
                ' under way; any other error code fails at once.
                If Result = 0 Then
                    ErrNumber = Marshal.GetLastWin32Error
                    If CType(ErrNumber, API.ERROR_CODES) <> API.ERROR_CODES.ERROR_IO_PENDING Then
                        Return DEV_ERROR.WRITE_FAILED
                    Else
                        'Wait until it's done.
                        Result = API.GetOverlappedResult(_RS, _OvlW, BytesWritten, 1)
                        ' The wait has no limit of its own and is bounded by the write timeouts
                        ' set in SetTimeout.
                        If Result = 0 Then
                            Return DEV_ERROR.WRITE_FAILED
                        End If
                        ' A partial write, such as one cut short by the write timeout, counts as a
                        ' failure.
                        If BytesWritten <> Buffer.Length Then
                            Return DEV_ERROR.WRITE_FAILED
                        End If
                    End If
                End If
            Finally
                'Release Pinned Memory Handles
                API.CloseHandle(_OvlW.hEvent)
                If Handle.IsAllocated Then Handle.Free()
            End Try

            ' Raised only after a complete write, because each failure returns before this line.
            OnRawDataWritten(Buffer, BytesWritten)

        Else
            Return DEV_ERROR.DEVICE_NOT_OPEN
        End If

        Return DEV_ERROR.OK

    End Function

    Public Overrides Function Read(ByRef Buffer() As Byte, _
        ByVal BytesToRead As Integer, _
        Optional ByRef BytesRead As Integer = 0) As Integer

        Dim Result As Integer
        Dim RetValue As Integer
        Dim ErrNumber As Integer
        Dim Handle As GCHandle = Nothing

        ' A request for 0 bytes reads up to the monitor buffer size, 128 bytes by default.
        If BytesToRead = 0 Then BytesToRead = CInt(_ReadMonitorMaxBufferSize)
        _OvlR = New API.OVERLAPPED

        If _RS.ToInt32 > 0 Then
            Try
                'Pin the control structures
                Handle = GCHandle.Alloc(_OvlR, GCHandleType.Pinned)

                'Create Event for Overlapped I/O
                _OvlR.hEvent = API.CreateEvent(CType(Nothing, System.IntPtr), 1, 0, Nothing)

                If _OvlR.hEvent.ToInt32 = 0 Then
                    Return DEV_ERROR.READ_FAILED
                End If

                ' ReDim takes the upper bound, so BytesToRead - 1 gives exactly BytesToRead bytes;
                ' 128 gives indexes 0 to 127.
                ReDim _RxBuf(BytesToRead - 1)
                Buffer = _RxBuf

                ' Because ReadTotalTimeoutConstant equals _Timeout, the driver can also end the
                ' read after that time with fewer bytes, even zero.
                Result = API.ReadFile(_RS, _RxBuf, BytesToRead, BytesRead, _OvlR)

                If Result = 0 Then
                    ErrNumber = Marshal.GetLastWin32Error
                    If CType(ErrNumber, API.ERROR_CODES) <> API.ERROR_CODES.ERROR_IO_PENDING Then
                        Return DEV_ERROR.READ_FAILED
                    Else
                        'Wait for the reading operation to finish
                        RetValue = API.WaitForSingleObject(_OvlR.hEvent, _Timeout)

                        ' WaitForSingleObject returns 0 once the event is signalled and &H102 when
                        ' the wait times out; GetOverlappedResult then needs no wait, so bWait is
                        ' 0.
                        Select Case RetValue
                            Case 0 'No Time-Out
                                Result = API.GetOverlappedResult(_RS, _OvlR, BytesRead, 0)

                                If Result = 0 Then
                                    Return DEV_ERROR.READ_FAILED
                                Else
                                    ' Buffer keeps its requested length; only the first BytesRead
                                    ' bytes hold data, and the event is told that count.
                                    OnRawDataReceived(Buffer, BytesRead)
                                    Return DEV_ERROR.OK
                                End If

                            Case &H102S 'Time-Out condition found
                                ' The pending read is aborted and waited for, so that nothing
                                ' writes to the buffer or the OVERLAPPED once they are released.
                                API.PurgeComm(_RS, PURGE_COMM_ERRORS.PURGE_RXABORT)
                                API.GetOverlappedResult(_RS, _OvlR, BytesRead, 1)
                                Return DEV_ERROR.READ_TIMEOUT

                            Case Else 'Failure
                                Return DEV_ERROR.READ_FAILED

                        End Select
                    End If
                Else
                    ' The read finished at once, so BytesRead was already set by ReadFile.
                    OnRawDataReceived(Buffer, BytesRead)
                    Return DEV_ERROR.OK
                End If

            Finally
                'Release Pinned Memory Handles
                API.CloseHandle(_OvlR.hEvent)
                If Handle.IsAllocated Then Handle.Free()
            End Try
        Else
            Return DEV_ERROR.DEVICE_NOT_OPEN
        End If

    End Function

#End Region

#Region " LoadXML "

    Friend Overrides Function LoadXML(ByRef xmlrd As System.Xml.XmlTextReader) As Integer

        ' The base settings are read first; a missing readmonitor attribute keeps the current
        ' value, and CBool takes text such as "True" or "False".
        Call MyBase.LoadXML(xmlrd)

        With xmlrd
            'COM Port Settings
            If Not (.GetAttribute("readmonitor") Is Nothing) Then _ReadMonitor = CBool(.GetAttribute("readmonitor"))
        End With

        Return DEV_ERROR.OK

    End Function

#End Region

#Region " Cominucations Thread Routines "

    Private Sub StartReadThread()

        ' Clears a stop signal left from an earlier Close, so the new loop does not exit on its
        ' first check.
        _RX_Stop.Reset()

        _ReadThread = New Thread(AddressOf ProcessReadThread)
        _ReadThread.Name = String.Concat(pSerial, " SERIAL Rx Thread")
        ' A background thread does not keep the process alive after the foreground threads end.
        _ReadThread.IsBackground = True
        _ReadThread.Start()

    End Sub

    'DEV READER process
    Private Sub ProcessReadThread()
        Dim Buffer() As Byte = Nothing
        Dim BytesRead As Integer

        ' Each read waits up to the read timeout, so a stop request is seen within it.
        Do Until _RX_Stop.WaitOne(0)
            BytesRead = 0
            ' Results and errors are ignored; received data reaches listeners only through the
            ' OnRawDataReceived event raised inside Read.
            Read(Buffer, 0, BytesRead)
        Loop
    End Sub

    Private Sub StopReadThread()

        ' Only signals the loop; the thread ends on its next check after the current Read returns.
        If Not (_RX_Stop Is Nothing) Then
            _RX_Stop.Set()
        End If
    End Sub

    Private Sub SetTimeout()

        If _RS.ToInt32 <= 0 Then Exit Sub

        Dim TimeOuts As API.COMMTIMEOUTS

        'Read ops use the configured timeout
        TimeOuts.ReadIntervalTimeout = 0
        ' With a zero multiplier the total read limit is the constant alone, whatever the
        ' requested size.
        TimeOuts.ReadTotalTimeoutMultiplier = 0
        TimeOuts.ReadTotalTimeoutConstant = _Timeout
        ' The write limit is 10 ms per byte plus 100 ms, so a 50-byte write may take up to 600 ms
        ' before it completes short.
        TimeOuts.WriteTotalTimeoutMultiplier = 10
        TimeOuts.WriteTotalTimeoutConstant = 100

        API.SetCommTimeouts(_RS, TimeOuts)

    End Sub

#End Region
#Region " Dispose "

    Protected Overloads Overrides Sub Disposing()

        ' Only an open port is closed here; _Disposed is set in Finally even if Close throws, so a
        ' second call does nothing.
        If Not (_Disposed) AndAlso _RS.ToInt32 > 0 Then
            Try
                Me.Close()
            Finally
                _Disposed = True
                GC.SuppressFinalize(Me)
            End Try
        End If

    End Sub

#End Region

End Class
End Namespace
