' Wraps one USB device reached through the FTD2XX driver. Open gets a driver handle by serial
' number, reads the chip type, IDs and EEPROM strings, pushes the stored timeouts and transfer
' sizes, and can start a background read thread. Settings changed while the device is closed are
' only stored and take effect at the next Open; while it is open they go to the driver at once.
' Read and the read thread both hand received bytes to OnRawDataReceived, and Write hands sent
' bytes to OnRawDataWritten. Driver failures in the open, close, reset, purge, read and write
' paths go through ProcessError, which closes the device on an I/O error.
Imports System.Xml
Imports System.ComponentModel
Imports System.Threading
Imports System.Text

Namespace FTD2XX

    Public Class Device : Inherits BaseDevice

#Region "Public Enumerations"
        ''' <summary>
        ''' Values 14 and 15 equal the driver return codes that EEPROM_Read tests against, which
        ''' ProcessError names EEPROM Not Present and EEPROM Not Programmed. UNKNOWN is set by
        ''' EEPROM_Initialise and stays for any other return code.
        ''' </summary>
        Public Enum FT_EEPROM
            UNKNOWN = 0
            OK = 2
            NOT_PRESENT = 14
            NOT_PROGRAMMED = 15
        End Enum

        ''' <summary>
        ''' Passed to FT_GetDeviceInfo in Open and set back to FT_UNKNOWN by Close. EEPROM_Program
        ''' uses FT_2232C to choose the EEPROM version.
        ''' </summary>
        Public Enum FT_TYPE As Byte
            FT_2232C = 6
            FT_232I = 5
            FT_232BM = 4
            FT_UNKNOWN = 3
        End Enum
#End Region

#Region "Private Variables"
        ''' <summary>
        ''' Image of the EEPROM structure. EEPROM_Initialise resets it, FT_EE_ReadEx fills it and
        ''' FT_EE_ProgramEx writes it back.
        ''' </summary>
        Private _EEPROM As New FT_EEPROM_DATA()
        Private _EEPROMStatus As FT_EEPROM

        Private _FTType As FT_TYPE = FT_TYPE.FT_UNKNOWN
        Private _VendorID As Integer
        Private _ProductID As Integer
        Private _Manufacturer As String
        Private _ManufacturerID As String

        ''' <summary>
        ''' Driver handle. It is 0 whenever the device is closed or an open or close has failed.
        ''' </summary>
        Private _Handle As Integer
        ''' <summary>
        ''' Defaults in milliseconds. Open applies them, and so do the setters while the device is
        ''' open.
        ''' </summary>
        Private _ReadTimeout As Integer = 1000
        Private _WriteTimeout As Integer = 1000
        ''' <summary>
        ''' Sizes in bytes sent with FT_SetUSBParameters, by Open or by the setters while the device
        ''' is open.
        ''' </summary>
        Private _InTransferSize As Integer = 4096
        Private _OutTransferSize As Integer = 4096

        Private _ReadMonitor As Boolean = False
        ''' <summary>
        ''' Upper bound for one read by the read thread. It is also the exact request size when
        ''' _ReadMonitorFixedBuffer is set.
        ''' </summary>
        Private _ReadMonitorMaxBufferSize As Long = 1024
        Private _ReadMonitorFixedBuffer As Boolean = False
        Private _ReadThread As Thread
        ''' <summary>
        ''' The driver signals _RX_Event when data is received, and _RX_Stop ends the read thread.
        ''' Both start unsignalled and are manual-reset, so each must be cleared explicitly.
        ''' </summary>
        Private _RX_Event As New ManualResetEvent(False)
        Private _RX_Stop As New ManualResetEvent(False)
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Log file names come from the serial given here. EEPROM_Read and EEPROM_Program can later
        ''' replace pSerial without renaming them.
        ''' </summary>
        Public Sub New(ByVal DeviceGroup As IDeviceGroup, ByVal Serial As String, ByVal Description As String)
            MyBase.New(DeviceGroup)
            pSerial = Serial
            pLogFileName(DIRECTION.READ) = pSerial & "_rx.log"
            pLogFileName(DIRECTION.WRITE) = pSerial & "_tx.log"
            pDescription = Description
        End Sub
#End Region

#Region "Public Properties"
        <Category("FTD2XX"), Description("The status of the device's EEPROM.")> _
        Public ReadOnly Property EEPROM_Status() As FT_EEPROM
            Get
                Return _EEPROMStatus
            End Get
        End Property

        <Category("FTD2XX"), Description("The FTDI chip device type.")> _
        Public ReadOnly Property FTType() As FT_TYPE
            Get
                Return _FTType
            End Get
        End Property

        <Category("FTD2XX"), Description("The device's Vendor ID as stored on the EEPROM")> _
        Public ReadOnly Property VendorID() As Int32
            Get
                Return _VendorID
            End Get
        End Property

        <Category("FTD2XX"), Description("The device's Product ID as stored on the EEPROM")> _
        Public ReadOnly Property ProductID() As Int32
            Get
                Return _ProductID
            End Get
        End Property

        <Category("FTD2XX"), Description("The manufacturer of the device.")> _
        Public ReadOnly Property Manufacturer() As String
            Get
                Return _Manufacturer
            End Get
        End Property

        <Category("FTD2XX"), Description("The manufacturer ID of the device.")> _
        Public ReadOnly Property ManufacturerID() As String
            Get
                Return _ManufacturerID
            End Get
        End Property

        <Category("FTD2XX"), Description("The FTD2XX handle of the device.")> _
        Public ReadOnly Property Handle() As Int32
            Get
                Return _Handle
            End Get
        End Property

        <Category("Timeouts"), Description("The read timeout (in milliseconds) of the device.")> _
        Public Property ReadTimeout() As Long
            Get
                Return _ReadTimeout
            End Get
            Set(ByVal value As Long)
                ' Both timeouts go to the driver together, so changing one resends the other.
                ' While the device is closed the value is only stored for Open.
                _ReadTimeout = value
                If pStatus = DEV_STATUS.OPEN Then
                    API.FT_SetTimeouts(_Handle, _ReadTimeout, _WriteTimeout)
                End If
            End Set
        End Property

        <Category("Timeouts"), Description("The write timeout (in milliseconds) of the device.")> _
        Public Property WriteTimeout() As Long
            Get
                Return _WriteTimeout
            End Get
            Set(ByVal value As Long)
                _WriteTimeout = value
                If pStatus = DEV_STATUS.OPEN Then
                    API.FT_SetTimeouts(_Handle, _ReadTimeout, _WriteTimeout)
                End If
            End Set
        End Property

        <Category("Queue Sizes"), Description("The current size (in bytes) of the FTD2XX receive buffer.")> _
        Public ReadOnly Property RxQueueSize() As Long
            Get
                Dim RxBytes As Long
                If pStatus = DEV_STATUS.OPEN Then
                    ' Only the receive count is read. A closed device reports 0 instead of calling
                    ' the driver with handle 0.
                    API.FT_GetQueueStatus(_Handle, RxBytes)
                Else
                    RxBytes = 0
                End If
                Return RxBytes
            End Get
        End Property

        <Category("Queue Sizes"), Description("The current size (in bytes) of the FTD2XX transmit buffer.")> _
        Public ReadOnly Property TxQueueSize() As Long
            Get
                Dim TxBytes As Long
                Dim EventStatus As Long
                Dim RxBytes As Long
                If pStatus = DEV_STATUS.OPEN Then
                    ' FT_GetStatus also fills the receive count and event status, which are
                    ' discarded here.
                    API.FT_GetStatus(_Handle, RxBytes, TxBytes, EventStatus)
                Else
                    TxBytes = 0
                End If
                Return TxBytes
            End Get
        End Property

        <Category("USB Parameters"), Description("Sets/Gets the USB IN request transfer size.")> _
        Public Property InTransferSize() As Integer
            Get
                Return _InTransferSize
            End Get
            Set(ByVal Value As Integer)
                ' As with the timeouts, both sizes are sent together and only while the device is
                ' open. Open applies the stored pair.
                _InTransferSize = Value
                If pStatus = DEV_STATUS.OPEN Then
                    API.FT_SetUSBParameters(_Handle, _InTransferSize, _OutTransferSize)
                End If
            End Set
        End Property

        <Category("USB Parameters"), Description("Sets/Gets the USB OUT request transfer size.")> _
        Public Property OutTransferSize() As Integer
            Get
                Return _OutTransferSize
            End Get
            Set(ByVal Value As Integer)
                _OutTransferSize = Value
                If pStatus = DEV_STATUS.OPEN Then
                    API.FT_SetUSBParameters(_Handle, _InTransferSize, _OutTransferSize)
                End If
            End Set
        End Property

        <Category("USB Parameters"), Description("Sets/Gets the USB OUT request transfer size.")> _
        Public Property LatencyTimer() As Byte
            Get
                ' The latency timer has no backing field. The getter returns 0 while the device is
                ' closed, and a value set while closed, including one from LoadXML, is not kept.
                Dim b As Byte = 0
                If pStatus = DEV_STATUS.OPEN Then
                    API.FT_GetLatencyTimer(_Handle, b)
                End If
                Return b
            End Get
            Set(ByVal Value As Byte)
                If pStatus = DEV_STATUS.OPEN Then
                    API.FT_SetLatencyTimer(_Handle, Value)
                End If
            End Set
        End Property


        <Category("Read Monitor"), Description("The read monitor listens for incoming data and raises a DataReceived event for processing.")> _
        Public Property ReadMonitor() As Boolean
            Get
                Return _ReadMonitor
            End Get
            Set(ByVal value As Boolean)
                ' A read monitor already running is kept, so only one thread reads.
                If value = True And _ReadMonitor And pStatus = DEV_STATUS.OPEN Then Return
                _ReadMonitor = value
                If value = True Then
                    ' While the device is closed, Open starts the thread.
                    If pStatus = DEV_STATUS.OPEN Then StartReadThread()
                Else
                    ' This also runs when no thread exists. It only signals _RX_Stop, and
                    ' StartReadThread clears that signal before the next thread starts.
                    StopReadThread()
                End If
            End Set
        End Property

        <Category("Read Monitor"), Description("The maximum amount (in bytes) that the Read Monitor takes from the FTD2XX receive buffer at any one time.")> _
        Public Property ReadMonitorMaxBufferSize() As Long
            Get
                Return _ReadMonitorMaxBufferSize
            End Get
            Set(ByVal value As Long)
                ' Zero or negative sizes are ignored, which keeps the read thread's buffer at
                ' least one byte long.
                If value > 0 Then
                    _ReadMonitorMaxBufferSize = value
                End If
            End Set
        End Property

        <Category("Read Monitor"), Description("A fixed buffer is used by the Read Monitor to take data from the FTD2XX receive buffer.")> _
        Public Property ReadMonitorFixedBuffer() As Boolean
            Get
                Return _ReadMonitorFixedBuffer
            End Get
            Set(ByVal value As Boolean)
                _ReadMonitorFixedBuffer = value
            End Set
        End Property
#End Region

#Region "Public Methods"
        Public Overrides Function Open() As Int32
            Dim lID As Long
            Dim ptrDescription As IntPtr
            Dim ptrSerial As IntPtr
            Dim lRet As Long

            If pStatus = DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_CLOSED

            ' Opens by serial number. The flag value 1 is the same one DeviceGroup uses when it
            ' probes newly plugged devices.
            lRet = API.FT_OpenEx(pSerial, 1, _Handle)
            If lRet <> 0 Then
                ' A failed open leaves the handle at 0 and reports PROBLEM before ProcessError
                ' raises the error text.
                _Handle = 0
                OnStatusChanged(DEV_STATUS.PROBLEM)
                ProcessError(lRet)
                Return DEV_ERROR.DEVICE_OPEN_FAILED
            End If

            ' The device ID holds the vendor in its high 16 bits and the product in its low 16:
            ' &H12345678 gives VendorID &H1234 and ProductID &H5678. On failure the IDs keep their
            ' previous values, which Close set to 0.
            lRet = API.FT_GetDeviceInfo(_Handle, _FTType, lID, ptrSerial, ptrDescription, Nothing)
            If lRet = 0 Then
                _VendorID = CInt(lID >> 16)
                _ProductID = CInt(lID And &HFFFF)
            End If

            ' Replaces Manufacturer, ManufacturerID, pDescription and pSerial with the EEPROM
            ' strings and sets EEPROM_Status. Its return code is not used, so an unprogrammed
            ' EEPROM does not stop the open.
            EEPROM_Read()

            API.FT_SetTimeouts(_Handle, _ReadTimeout, _WriteTimeout)
            API.FT_SetUSBParameters(_Handle, _InTransferSize, _OutTransferSize)

            ' Setting ReadMonitor while the device was closed only recorded the choice; the thread
            ' is created here, before MyBase.Open runs.
            If _ReadMonitor Then
                StartReadThread()
            End If

            Return MyBase.Open()

        End Function

        ''' <summary>
        ''' With Force, a failed FT_Close is ignored and the cleanup below still runs. ProcessError
        ''' relies on this for I/O errors.
        ''' </summary>
        Public Overrides Function Close(Optional ByVal Force As Boolean = False) As Int32
            Dim lRet As Long

            If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN

            lRet = API.FT_Close(_Handle)

            If (lRet <> 0) AndAlso (Not Force) Then
                _Handle = 0
                OnStatusChanged(DEV_STATUS.PROBLEM)
                ProcessError(lRet)
                Return DEV_ERROR.DEVICE_CLOSE_FAILED
            End If

            ' Identity fields and the EEPROM image go back to their closed state. Manufacturer and
            ' ManufacturerID are left as they were.
            _Handle = 0
            _FTType = FT_TYPE.FT_UNKNOWN
            _VendorID = 0
            _ProductID = 0
            EEPROM_Initialise()

            ' Signals the read thread after the handle is released; the thread is not waited for.
            StopReadThread()

            Return MyBase.Close()

        End Function

        Public Overrides Function Reset() As Int32
            Dim lRet As Long

            If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN

            ' OnDeviceReset is raised only when the driver reset succeeds. A failure returns
            ' DEVICE_RESET_FAILED after ProcessError.
            lRet = API.FT_ResetDevice(_Handle)
            If lRet <> 0 Then
                ProcessError(lRet)
                Return DEV_ERROR.DEVICE_RESET_FAILED
            End If

            OnDeviceReset()

            Return 0

        End Function

        Public Overrides Function Purge(ByVal Buffer As DEVICE_PURGE_BUFFER) As Int32
            Dim Mask As Int32
            Dim iResult As Int32

            ' A closed device returns 0 here, the Int32 default, where the other methods return
            ' DEVICE_NOT_OPEN.
            If pStatus <> DEV_STATUS.OPEN Then Exit Function

            ' BOTH uses 3, which is 1 Or 2. Any other value leaves Mask at 0.
            Select Case Buffer
                Case DEVICE_PURGE_BUFFER.RX
                    Mask = 1
                Case DEVICE_PURGE_BUFFER.TX
                    Mask = 2
                Case DEVICE_PURGE_BUFFER.BOTH
                    Mask = 3
            End Select

            ' The raw driver code is returned, not a DEV_ERROR value.
            iResult = API.FT_Purge(_Handle, Mask)
            If iResult <> 0 Then
                ProcessError(iResult)
            End If

            Return iResult

        End Function

        Public Overrides Function Write(ByVal Buffer() As Byte, Optional ByRef BytesWritten As Integer = 0) As Int32
            Dim lRet As Long

            If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN

            ' The whole array is sent. BytesWritten receives the count the driver reports, and
            ' OnRawDataWritten gets that count together with the full buffer.
            lRet = API.FT_Write(_Handle, Buffer, Buffer.Length, BytesWritten)

            If lRet <> 0 Then
                ProcessError(lRet)
                Return DEV_ERROR.WRITE_FAILED
            End If

            OnRawDataWritten(Buffer, BytesWritten)

            Return 0

        End Function

        Public Overrides Function Read(ByRef Buffer() As Byte, ByVal BytesToRead As Integer, Optional ByRef BytesRead As Integer = 0) As Int32
            Dim lRet As Long

            If pStatus <> DEV_STATUS.OPEN Then Return DEV_ERROR.DEVICE_NOT_OPEN

            ' Both a read and an empty queue return 0. When nothing is queued, Buffer and
            ' BytesRead are left unchanged, so BytesRead is what shows whether data arrived.
            If RxQueueSize > 0 Then

                ' The caller's array is replaced by a new one of exactly BytesToRead bytes.
                ReDim Buffer(BytesToRead - 1)
                lRet = API.FT_Read(_Handle, Buffer, BytesToRead, BytesRead)

                If (lRet <> 0) Then
                    ProcessError(lRet)
                    Return DEV_ERROR.READ_FAILED
                End If

                ' Buffer is BytesToRead bytes long. Only the first BytesRead bytes hold received
                ' data.
                OnRawDataReceived(Buffer, BytesRead)

                Return 0

            Else
                Return 0
            End If

        End Function
#End Region

#Region "Public EEPROM Methods"
        ''' <summary>
        ''' Writes a new EEPROM image through the handle and updates the cached identity only on
        ''' success, so the properties match the chip without a re-read. The signature fields take
        ''' the same values EEPROM_Initialise uses. The version is 1 for FT_2232C and 0 otherwise.
        ''' The raw driver code is returned.
        ''' </summary>
        Public Function EEPROM_Program(ByVal VendorID As Int16, ByVal ProductID As Int16, ByVal Manufacturer As String, ByVal ManufacturerID As String, ByVal Description As String, ByVal Serial As String) As Int32
            Dim lRet As Int32

            _EEPROM.Signature1 = 0
            _EEPROM.Signature2 = -1
            If _FTType = FT_TYPE.FT_2232C Then
                _EEPROM.Version = 1
            Else
                _EEPROM.Version = 0
            End If
            _EEPROM.VendorID = VendorID
            _EEPROM.ProductID = ProductID

            lRet = API.FT_EE_ProgramEx(_Handle, _EEPROM, Manufacturer, ManufacturerID, Description, Serial)
            If lRet = 0 Then
                _EEPROMStatus = FT_EEPROM.OK
                _VendorID = VendorID
                _ProductID = ProductID
                _Manufacturer = Manufacturer
                _ManufacturerID = ManufacturerID
                pDescription = Description
                pSerial = Serial
                Return 0
            Else
                Return lRet
            End If

        End Function

        Public Function EEPROM_Erase() As Int32
            Dim lRet As Int32 = 0

            ' The erase runs only when the last read or program left the status OK; otherwise the
            ' driver is not called and 102 is returned. A successful erase blanks the cached
            ' strings and IDs.
            If _EEPROMStatus = FT_EEPROM.OK Then
                lRet = API.FT_EraseEE(_Handle)
                If lRet = 0 Then
                    _EEPROMStatus = FT_EEPROM.NOT_PROGRAMMED
                    _VendorID = 0
                    _ProductID = 0
                    _Manufacturer = ""
                    _ManufacturerID = ""
                    pDescription = ""
                    pSerial = ""
                    Return 0
                Else
                    Return lRet
                End If
            Else
                Return 102
            End If

        End Function
#End Region

#Region "INI Methods"
        ''' <summary>
        ''' Every attribute is optional: a missing one gives Nothing and the current value is kept.
        ''' Values are strings that Visual Basic converts implicitly, so text that is not numeric or
        ''' Boolean throws. They go through the public properties, so they reach the driver at once
        ''' if the device is already open.
        ''' </summary>
        Friend Overrides Function LoadXML(ByRef xmlrd As XmlTextReader) As Int32

            'First, let the base class load the appropriate settings
            MyBase.LoadXML(xmlrd)

            With xmlrd
                If Not .GetAttribute("readtimeout") Is Nothing Then Me.ReadTimeout = .GetAttribute("readtimeout")
                If Not .GetAttribute("writetimeout") Is Nothing Then Me.WriteTimeout = .GetAttribute("writetimeout")

                ' This starts the read thread only if the device is already open; otherwise Open
                ' starts it.
                If Not .GetAttribute("readmonitor") Is Nothing Then Me.ReadMonitor = .GetAttribute("readmonitor")
                If Not .GetAttribute("readmonitormaxbuffersize") Is Nothing Then Me.ReadMonitorMaxBufferSize = .GetAttribute("readmonitormaxbuffersize")
                If Not .GetAttribute("readmonitorfixedbuffer") Is Nothing Then Me.ReadMonitorFixedBuffer = .GetAttribute("readmonitorfixedbuffer")

                If Not .GetAttribute("intransfersize") Is Nothing Then Me.InTransferSize = .GetAttribute("intransfersize")
                If Not .GetAttribute("outtransfersize") Is Nothing Then Me.OutTransferSize = .GetAttribute("outtransfersize")

                If Not .GetAttribute("latencytimer") Is Nothing Then Me.LatencyTimer = CByte(.GetAttribute("latencytimer"))

            End With

            Return 0

        End Function
#End Region

#Region "Read Thread Procedures and Methods"
        Private Sub StartReadThread()

            ' Clearing the stop signal first keeps a signal left by an earlier StopReadThread from
            ' ending the new thread at once.
            _RX_Stop.Reset()

            _ReadThread = New Thread(AddressOf ProcessReadThread)
            _ReadThread.Name = pSerial & " FTD2XX Rx Thread"
            ' As a background thread, it does not keep the process alive if it is never stopped.
            _ReadThread.IsBackground = True
            _ReadThread.Start()

        End Sub

        ''' <summary>
        ''' Loop of the read monitor. It waits for the receive event or the stop event, sizes a read
        ''' from the queue, reads, and passes the bytes to OnRawDataReceived, until _RX_Stop is
        ''' signalled.
        ''' </summary>
        Private Sub ProcessReadThread()
            Dim lBytesRead As Long
            Dim lBytesToRead As Long
            Dim iResult As Int32
            Dim bBuffer() As Byte

            ' Stop comes first because WaitAny returns the lowest index when both handles are
            ' signalled, so a stop wins over pending data.
            Dim [handles](1) As WaitHandle
            [handles](0) = _RX_Stop
            [handles](1) = _RX_Event

            ' Registers _RX_Event with the driver so that incoming data signals it. A failure is
            ' reported and the loop still starts.
            iResult = API.FT_SetEventNotification(_Handle, 1, _RX_Event.Handle.ToInt32)

            If iResult <> 0 Then
                ProcessError(iResult)
            End If

            Do

                ' Bytes queued before notification began, or whose signal was cleared by the Reset
                ' below, are still picked up because a non-empty queue sets the event here and the
                ' wait returns at once.
                If RxQueueSize > 0 Then
                    _RX_Event.Set()
                End If

                If WaitHandle.WaitAny([handles]) = 0 Then Exit Sub
                ' The driver sets the event again when more bytes arrive.
                _RX_Event.Reset()

                ' With the default of 1024, 3000 queued bytes give a read of 1024 and the rest
                ' come on later passes. 200 queued bytes give a read of 200, or 1024 with the
                ' fixed buffer; lBytesRead then holds the count actually read.
                If _ReadMonitorFixedBuffer OrElse (RxQueueSize > _ReadMonitorMaxBufferSize) Then
                    lBytesToRead = _ReadMonitorMaxBufferSize
                Else
                    lBytesToRead = RxQueueSize
                End If

                ' A new array is allocated for every read, so an array already passed to
                ' OnRawDataReceived is not overwritten by the next read.
                ReDim bBuffer(CInt(lBytesToRead) - 1)
                iResult = API.FT_Read(_Handle, bBuffer, CInt(lBytesToRead), lBytesRead)

                If iResult <> 0 Then
                    ProcessError(iResult)
                    ' After a failed read the loop returns to the queue check. On an I/O error,
                    ' ProcessError has already closed the device, which signals the stop event.
                    Continue Do
                End If

                If lBytesRead > 0 Then
                    ' Only the first lBytesRead bytes hold received data.
                    OnRawDataReceived(bBuffer, lBytesRead)
                End If

            Loop

        End Sub

        ''' <summary>
        ''' Only signals the stop event; it neither waits for the thread to exit nor clears
        ''' _ReadThread.
        ''' </summary>
        Private Sub StopReadThread()

            If Not _RX_Stop Is Nothing Then
                _RX_Stop.Set()
            End If

        End Sub
#End Region

#Region "Private Procedures for Device CLass"
        Private Sub ProcessError(ByVal ErrorCode As Int32)
            Dim sError As String = ""

            ' Codes outside 1 to 17 reach OnDeviceError with an empty message.
            Select Case ErrorCode
                Case 1
                    sError = "Invalid Handle"
                Case 2
                    sError = "Device Not Found"
                Case 3
                    sError = "Device Not Opened"
                Case 4
                    sError = "IO Error"
                    ' An I/O error forces a close that ignores a failed FT_Close, so the handle
                    ' and the read thread are released.
                    Me.Close(True)
                Case 5
                    sError = "Insuffiecient Resources"
                Case 6
                    sError = "Invalid Parameter"
                Case 7
                    sError = "Invalid Baud Rate"
                Case 8
                    sError = "Device Not Open for Erase"
                Case 9
                    sError = "Device Not Open for Write"
                Case 10
                    sError = "Failed to Write Device"
                Case 11
                    sError = "EEPROM Read Failed"
                Case 12
                    sError = "EEPROM Write Failed"
                Case 13
                    sError = "EEPROM Erase Failed"
                Case 14
                    sError = "EEPROM Not Present"
                Case 15
                    sError = "EEPROM Not Programmed"
                Case 16
                    sError = "Invalid Arguments"
                Case 17
                    sError = "Other Error"
            End Select

            OnDeviceError(ErrorCode, sError)

        End Sub

        Protected Overrides Sub Disposing()

            ' Disposal only signals the read thread; it does not close the handle.
            StopReadThread()

        End Sub
#End Region

#Region "Private Procedures for EEPROM Access"
        ''' <summary>
        ''' Resets the image to default IDs with zero strings and flags and marks the status
        ''' UNKNOWN. EEPROM_Read calls it first, so a failed read leaves defaults in place of the
        ''' previous data.
        ''' </summary>
        Private Function EEPROM_Initialise() As Int32

            _EEPROM.Signature1 = 0
            _EEPROM.Signature2 = -1
            _EEPROM.Version = 0
            _EEPROM.VendorID = &H403
            _EEPROM.ProductID = &H6001

            _EEPROM.Manufacturer = 0
            _EEPROM.ManufacturerID = 0
            _EEPROM.Description = 0
            _EEPROM.SerialNumber = 0

            _EEPROM.MaxPower = 0
            _EEPROM.PnP = 0
            _EEPROM.SelfPowered = 0
            _EEPROM.RemoteWakeup = 0

            _EEPROM.Rev4 = 0
            _EEPROM.IsoIn = 0
            _EEPROM.IsoOut = 0
            _EEPROM.PullDownEnable = 0
            _EEPROM.SerNumEnable = 0
            _EEPROM.USBVersionEnable = 0
            _EEPROM.USBVersion = 0

            _EEPROM.Rev5 = 0
            _EEPROM.IsoInA = 0
            _EEPROM.IsoInB = 0
            _EEPROM.IsoOutA = 0
            _EEPROM.IsoOutB = 0
            _EEPROM.PullDownEnable5 = 0
            _EEPROM.SerNumEnable5 = 0
            _EEPROM.USBVersionEnable5 = 0
            _EEPROM.USBVersion5 = 0
            _EEPROM.AIsHighCurrent = 0
            _EEPROM.BIsHighCurrent = 0
            _EEPROM.IFAIsFifo = 0
            _EEPROM.IFAIsFifoTar = 0
            _EEPROM.IFAIsFastSer = 0
            _EEPROM.AIsVCP = 0
            _EEPROM.IFBIsFifo = 0
            _EEPROM.IFBIsFifoTar = 0
            _EEPROM.IFBIsFastSer = 0
            _EEPROM.BIsVCP = 0

            _EEPROMStatus = FT_EEPROM.UNKNOWN

        End Function

        Private Function EEPROM_Read() As Int32
            Dim lRet As Int32
            ' The strings are passed pre-filled to 32, 16, 64 and 16 characters. Null padding and
            ' spaces are stripped afterwards.
            Dim sMF As New String(" "c, 32)
            Dim sMFID As New String(" "c, 16)
            Dim sDesc As New String(" "c, 64)
            Dim sSN As New String(" "c, 16)

            EEPROM_Initialise()

            lRet = API.FT_EE_ReadEx(_Handle, _EEPROM, sMF, sMFID, sDesc, sSN)

            ' Any other return code leaves the status at UNKNOWN, and the caller gets the raw
            ' code.
            Select Case lRet
                Case 0
                    _EEPROMStatus = FT_EEPROM.OK
                Case FT_EEPROM.NOT_PRESENT
                    _EEPROMStatus = FT_EEPROM.NOT_PRESENT
                Case FT_EEPROM.NOT_PROGRAMMED
                    _EEPROMStatus = FT_EEPROM.NOT_PROGRAMMED
            End Select

            _Manufacturer = sMF.Replace(vbNullChar, "").Trim
            _ManufacturerID = sMFID.Replace(vbNullChar, "").Trim
            pDescription = sDesc.Replace(vbNullChar, "").Trim
            pSerial = sSN.Replace(vbNullChar, "").Trim

            Return lRet

        End Function
#End Region

    End Class

End Namespace
