Option Strict On
Option Explicit On 

Imports System
Imports System.Runtime.InteropServices

Namespace SERIAL

''' <summary>
''' Win32 comm declarations. Every structure here is passed ByRef to kernel32, so field order and
''' widths must match the native layout exactly.
''' </summary>
Friend Module API

#Region " Win32 Structures "

    ' Device Control Block
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure DCB
        ''' <summary>
        ''' DCBlength in the native struct. The fields add up to 28 bytes: three Integers (12),
        ''' three Shorts (6), eight Bytes (8) and one Short (2).
        ''' </summary>
        Dim Length As Integer
        Dim BaudRate As Integer
        ''' <summary>
        ''' Packs the native DCB bit fields, lowest first: fBinary, fParity, fOutxCtsFlow,
        ''' fOutxDsrFlow, fDtrControl (2 bits), fDsrSensitivity, fTXContinueOnXoff, fOutX (bit 8),
        ''' fInX (bit 9) and the rest. Open writes 768 (&amp;H300) to set only fOutX and fInX.
        ''' </summary>
        Dim Bits1 As Integer
        Dim wReserved As Short
        ''' <summary>
        ''' XON/XOFF thresholds, consulted only when fOutX or fInX is set in Bits1.
        ''' </summary>
        Dim XonLim As Short
        Dim XoffLim As Short
        ''' <summary>
        ''' Data bits per character, taken from the "data=" part of the definition string.
        ''' </summary>
        Dim ByteSize As Byte
        ''' <summary>
        ''' Same codes as DATA_PARITY (0 none up to 4 space), which lets Open copy the enum value
        ''' directly.
        ''' </summary>
        Dim Parity As Byte
        ''' <summary>
        ''' Same codes as DATA_STOP_BITS: 0, 1 and 2 mean one, one and a half and two stop bits.
        ''' </summary>
        Dim StopBits As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim wReserved1 As Short 'reserved; do not use
    End Structure

    'Serial Port statistics
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure COMSTAT
        ''' <summary>
        ''' Packs the native status flags. Only the queue counts are read here.
        ''' </summary>
        Dim Bits1 As Integer
        ''' <summary>
        ''' Bytes received but not yet read; RxQueueSize returns this value.
        ''' </summary>
        Dim cbInQue As Integer
        Dim cbOutQue As Integer
    End Structure

    ' OVERLAPPED structure for rapid I/O
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure OVERLAPPED
        ''' <summary>
        ''' Internal and InternalHigh are pointer-sized in the native struct. Declared as Integer,
        ''' this layout matches a 32-bit process only.
        ''' </summary>
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim Offset As Integer
        ''' <summary>
        ''' Comm devices ignore the offset fields, and a fresh structure keeps them zero.
        ''' </summary>
        Dim OffsetHigh As Integer
        ''' <summary>
        ''' Manual-reset event that is signalled when the overlapped operation ends. Read waits on
        ''' it with WaitForSingleObject.
        ''' </summary>
        Dim hEvent As IntPtr
    End Structure

    ' Timeout values structure
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure COMMTIMEOUTS
        ''' <summary>
        ''' All values are milliseconds. A read's total limit is ReadTotalTimeoutMultiplier times
        ''' the bytes requested plus ReadTotalTimeoutConstant, and writes use the same formula with
        ''' the Write fields. An interval timeout of 0 turns off the gap limit between bytes.
        ''' </summary>
        Dim ReadIntervalTimeout As Integer
        Dim ReadTotalTimeoutMultiplier As Integer
        Dim ReadTotalTimeoutConstant As Integer
        Dim WriteTotalTimeoutMultiplier As Integer
        Dim WriteTotalTimeoutConstant As Integer
    End Structure

    ' Comm Communications Device Configuration Structure
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure COMMCONFIG

        ''' <summary>
        ''' Must hold the structure size before GetDefaultCommConfig is called; the call reports the
        ''' size it needs through its size argument.
        ''' </summary>
        Dim dwSize As Integer           ' size of this struct in bytes
        Dim wVersion As Short           ' version data(t) of this stuct
        Dim wReserved As Short          ' reserved
        Dim dcb As DCB                  ' contained dcb structure
        Dim dwProviderSubType As Integer
        Dim dwProviderOffset As Integer
        Dim dwProviderSize As Integer
        Dim wcProviderData As String    ' oem defined data
        ''' <summary>
        ''' Extra room beyond the native structure. Marshal.SizeOf includes it, so the size passed
        ''' to GetDefaultCommConfig covers it.
        ''' </summary>
        Dim Padding As Short            ' workaround extra space alloc
    End Structure

#End Region
#Region " Win32 Constants "

    ''' <summary>
    ''' GetLastError codes. Read and Write compare against ERROR_IO_PENDING (997), which means the
    ''' overlapped operation started and is still running, not that it failed.
    ''' </summary>
    Friend Enum ERROR_CODES As Integer
        ERROR_BUSY = 170
        ERROR_DEVICE_NOT_AVAILABLE = 4319
        ERROR_INVALID_HANDLE = 6
        ERROR_INVALID_USER_BUFFER = 1784
        ERROR_IO_DEVICE = 1117
        ERROR_IO_PENDING = 997
        ERROR_NOACCESS = 998
        ERROR_NO_MORE_FILES = 18
        ERROR_NOT_READY = 21
        ERROR_OPERATION_ABORTED = 995
        ERROR_SEM_TIMEOUT = 121
        ERROR_TOO_MANY_CMDS = 56
        ERROR_BAD_DEVICE = 1200
        ERROR_INVALID_DATA = 13
        ERROR_PATH_NOT_FOUND = 3
        ERROR_FILE_NOT_FOUND = 2
        ERROR_IMPLEMENTATION = 120
        ERROR_ALREADY_THERE = 145
        ERROR_NO_LIST = 108
        ERROR_NO_DATA = 232
    End Enum

    ' CreateFile dwDesiredAccess values
    Friend Enum Win32FileAccess As Integer
        ''' <summary>
        ''' Access rights combine with Or; Open uses GENERIC_READ Or GENERIC_WRITE. GENERIC_READ
        ''' (&amp;H80000000) is negative as an Integer, which still works as a bit mask.
        ''' </summary>
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        GENERIC_EXECUTE = &H20000000
        GENERIC_ALL = &H10000000
        ''' <summary>
        ''' The S suffix makes these Short literals, which widen to Integer without changing value.
        ''' </summary>
        FILE_READ_DATA = &H1S
        FILE_WRITE_DATA = &H2S
        FILE_APPEND_DATA = &H4S
        FILE_READ_EA = &H8S
        FILE_WRITE_EA = &H10S
        FILE_EXECUTE = &H20S
        FILE_READ_ATTRIBUTES = &H80S
        FILE_WRITE_ATTRIBUTES = &H100S
        ''' <summary>
        ''' READ, WRITE and EXECUTE share &amp;H20000 with READ_CONTROL, so ToString on that value
        ''' returns only one of these names.
        ''' </summary>
        STANDARD_RIGHTS_READ = &H20000
        STANDARD_RIGHTS_WRITE = &H20000
        STANDARD_RIGHTS_EXECUTE = &H20000
        STANDARD_RIGHTS_ALL = &H1F0000
        SPECIFIC_RIGHTS_ALL = &HFFFS
        DELETE = &H10000
        READ_CONTROL = &H20000
        WRITE_DAC = &H40000
        WRITE_OWNER = &H80000
        SYNCHRONIZE = &H100000
    End Enum

    ' CreateFile dwShareMode values
    Friend Enum Win32ShareMode As Integer
        ''' <summary>
        ''' Open passes 0 instead of any of these, so the port is held exclusively and a second open
        ''' of it fails.
        ''' </summary>
        FILE_SHARE_READ = &H1S
        FILE_SHARE_WRITE = &H2S
        FILE_SHARE_DELETE = &H4S
    End Enum

    ' CreateFile dwCreationDisposition values
    Friend Enum Win32CreationDispositions As Integer
        ''' <summary>
        ''' Comm devices must be opened with OPEN_EXISTING, and Open uses only that value.
        ''' </summary>
        CREATE_NEW = 1
        CREATE_ALWAYS = 2
        OPEN_EXISTING = 3
        OPEN_ALWAYS = 4
        TRUNCATE_EXISTING = 5
    End Enum

    ' CreateFile dwFlagsAndAttributes values
    Friend Enum Win32FileAttributes As Integer
        ''' <summary>
        ''' WRITE_THROUGH (&amp;H80000000) is negative as an Integer, like GENERIC_READ.
        ''' </summary>
        FILE_FLAG_WRITE_THROUGH = &H80000000
        ''' <summary>
        ''' Needed whenever ReadFile or WriteFile is given an OVERLAPPED with an event. Open always
        ''' sets it because it forces overlapped mode.
        ''' </summary>
        FILE_FLAG_OVERLAPPED = &H40000000
        FILE_FLAG_NO_BUFFERING = &H20000000
        FILE_FLAG_RANDOM_ACCESS = &H10000000
        FILE_FLAG_SEQUENTIAL_SCAN = &H8000000
        FILE_FLAG_DELETE_ON_CLOSE = &H4000000
        FILE_FLAG_BACKUP_SEMANTICS = &H2000000
        FILE_FLAG_POSIX_SEMANTICS = &H1000000
        FILE_FLAG_OPEN_REPARSE_POINT = &H200000
        FILE_FLAG_OPEN_NO_RECALL = &H100000
    End Enum

    'Values for the dwEscape Parameter on the EscapeCommFunction function
    Friend Enum Win32EscapeCodes As Integer
        ''' <summary>
        ''' The Rts and Dtr setters pass these to EscapeCommFunction, using only SETRTS, CLRRTS,
        ''' SETDTR and CLRDTR.
        ''' </summary>
        SETXOFF = 1
        SETXON = 2
        SETRTS = 3
        CLRRTS = 4
        SETDTR = 5
        CLRDTR = 6
        SETBREAK = 8
        CLRBREAK = 9
    End Enum

#End Region
#Region " Win32 API Functions "

    ''' <summary>
    ''' Creates or opens a file or I/O device
    ''' </summary>
    ''' <returns>File/device handle if successful, -1 on an error condition</returns>
    ''' <remarks></remarks>
    Friend Declare Auto Function CreateFile Lib "kernel32.dll" ( _
        ByVal lpFileName As String, _
        ByVal dwDesiredAccess As Win32FileAccess, _
        ByVal dwShareMode As Win32ShareMode, _
        ByVal lpSecurityAttributes As Integer, _
        ByVal dwCreationDisposition As Win32CreationDispositions, _
        ByVal dwFlagsAndAttributes As Win32FileAttributes, _
        ByVal hTemplateFile As Integer _
      ) As IntPtr

    ''' <summary>
    ''' Create an event
    ''' </summary>
    ''' <param name="lpEventAttributes">A pointer to a SECURITY_ATTRIBUTES structure that
    ''' determines whether or not the returned handleis inherited by child processer.</param>
    ''' <param name="bManualReset">The new event object is a notification event; therefore the
    ''' event's state has to be reset manually.
    ''' </param>
    ''' <param name="bInitalState">The initial state of the event object. If this is True, the 
    ''' event's initial state is signalled; otherwise unsignalled.</param>
    ''' <param name="lpName">A pointer to a null terminated string specifiny the name of the 
    ''' event</param>
    ''' <returns>Handle of the event object if successful, 0 otherwise</returns>
    ''' <remarks></remarks>
    Friend Declare Function CreateEvent Lib "kernel32" Alias "CreateEventA" ( _
        ByVal lpEventAttributes As IntPtr, _
        ByVal bManualReset As Integer, _
        ByVal bInitalState As Integer, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpName As String _
    ) As IntPtr

    ''' <summary>
    ''' Close an existing file or I/O device
    ''' </summary>
    ''' <param name="hObject">File/device handle</param>
    ''' <returns>True if successful, False on an error condition</returns>
    ''' <remarks></remarks>
    Friend Declare Function CloseHandle Lib "kernel32.dll" ( _
        ByVal hObject As IntPtr _
      ) As Boolean

    ''' <summary>
    ''' Retrieves configuration information for a serial port.
    ''' </summary>
    ''' <param name="hFile">File/device handle</param>
    ''' <param name="lpDCB">Long pointer to a DCB structure</param>
    ''' <returns>True if successful, False on an error condition</returns>
    ''' <remarks></remarks>
    Friend Declare Function GetCommState Lib "kernel32.dll" ( _
        ByVal hFile As IntPtr, _
        ByRef lpDCB As DCB _
      ) As Integer

    ''' <summary>
    ''' Configures a serial port
    ''' </summary>
    ''' <param name="hFile">File/device handle</param>
    ''' <param name="lpDCB">Long pointer to a DCB structure</param>
    ''' <returns>True if successful, False on an error condition</returns>
    ''' <remarks></remarks>
    Friend Declare Function SetCommState Lib "kernel32.dll" ( _
        ByVal hFile As IntPtr, _
        ByRef lpDCB As DCB _
      ) As Integer

    ''' <summary>
    ''' Translates a device control definition string into the values used
    ''' in a DCB Structure.
    ''' </summary>
    ''' <param name="lpDef">Long pointer to a null-terminated string.</param>
    ''' <param name="lpDCB">Pointe to a variable of type DCB.</param>
    ''' <returns>True if successful, False on an error condition</returns>
    ''' <remarks></remarks>
    Friend Declare Auto Function BuildCommDCB Lib "kernel32.dll" ( _
        ByVal lpDef As String, _
        ByRef lpDCB As DCB _
      ) As Integer

    ''' <summary>
    ''' Writes data to the serial port
    ''' </summary>
    ''' <param name="hFile">File / Device Handle</param>
    ''' <param name="lpBuffer">Long pointer to where the data is stored</param>
    ''' <param name="nNumberOfBytesToWrite">Number of bytes to send to the serial device</param>
    ''' <param name="lpNumberOfBytesWritten">Long pointer to where the number of bytes is stored</param>
    ''' <param name="lpOverlapped">Valid pointer to an OVERLAPPED structure</param>
    ''' <returns>True if successful, False on an erro condition</returns>
    ''' <remarks></remarks>
    Friend Declare Function WriteFile Lib "kernel32.dll" ( _
        ByVal hFile As IntPtr, _
        <MarshalAs(UnmanagedType.LPArray, SizeConst:=0)> ByVal lpBuffer() As Byte, _
        ByVal nNumberOfBytesToWrite As Integer, _
        ByRef lpNumberOfBytesWritten As Integer, _
        ByRef lpOverlapped As OVERLAPPED _
      ) As Integer

    ''' <summary>
    ''' Reads data from a device
    ''' </summary>
    ''' <param name="hFile">File / Device Handle</param>
    ''' <param name="lpBuffer">Long pointer to where the data is stored</param>
    ''' <param name="nNumberOfBytesToRead">Number of bytes to send to the serial device</param>
    ''' <param name="lpNumberOfBytesRead">Long pointer to where the number of bytes is stored</param>
    ''' <param name="lpOverlapped">Valid pointer to an OVERLAPPED structure</param>
    ''' <returns>True if successful, False on an erro condition</returns>
    ''' <remarks></remarks>
    Friend Declare Function ReadFile Lib "kernel32.dll" ( _
        ByVal hFile As IntPtr, _
        <MarshalAs(UnmanagedType.LPArray, SizeConst:=0)> ByVal lpBuffer() As Byte, _
        ByVal nNumberOfBytesToRead As Integer, _
        ByRef lpNumberOfBytesRead As Integer, _
        ByRef lpOverlapped As OVERLAPPED _
      ) As Integer

    ''' <summary>
    ''' Retrieves the results of an overlapped operation
    ''' </summary>
    ''' <param name="hFile">File / Device Handle</param>
    ''' <param name="lpOverlapped">Lon pointer to an OVERLAPPED structure</param>
    ''' <param name="lpNumberOfBytesTransferred">Long pointer to a variable to receive the number of
    ''' bytes trasfered during the operation.</param>
    ''' <param name="bWait">When True the function does not return until the transfer is completed.
    ''' When False, an incomplete transfer is interpreted as an error condition. </param>
    ''' <returns>True if successful, False on an error condition</returns>
    ''' <remarks></remarks>
    Friend Declare Function GetOverlappedResult Lib "kernel32.dll" ( _
        ByVal hFile As IntPtr, _
        ByRef lpOverlapped As OVERLAPPED, _
        ByRef lpNumberOfBytesTransferred As Integer, _
        ByVal bWait As Integer _
      ) As Integer

    ''' <summary>
    ''' Clears the specified communication error and puts a serial device in a state 
    ''' where I/O can occur.
    ''' </summary>
    ''' <param name="hFile">Filehandle</param>
    ''' <param name="Errors">Pointer to a variable that receives the device error information</param>
    ''' <param name="Stat">pointer to a COMSTAT structure. OPTIONAL</param>
    ''' <returns>True if successful, False on error condition</returns>
    ''' <remarks></remarks>
    Friend Declare Function ClearCommError Lib "kernel32.dll" ( _
        ByVal hFile As IntPtr, _
        ByRef Errors As Integer, _
        ByRef Stat As COMSTAT _
      ) As Integer

    ''' <summary>
    ''' Stops all outstanding overlapped I/O operations, and purge all input 
    ''' and output resources of a serial device.
    ''' </summary>
    ''' <param name="hFile">Filehandle</param>
    ''' <param name="PurgeFlags">Action to be executed</param>
    ''' <returns>True if successfull, False on error condition</returns>
    ''' <remarks>WARNING : Do not expect all PurgeFlags to work on all serial emulations.
    ''' Serial emulations that depend on a serial chipset will process all 8 flags, on the
    ''' other hand, serial emulations that perform communitation over USB will ignore all
    ''' flags and simply purge all buffers. Please read the MSDN reference for more 
    ''' information on this subject.
    '''  
    ''' Also, note that no mather what flag is selected, when a USB communication drops due to
    ''' plugin being removed, unresponsive software, unresponsive device or paralelle process
    ''' overload the operating system device handle will take up to 15 seconds to release the 
    ''' operating system device driver handle. Under those circumstances the kernel32 CloseHandle
    ''' will return an error and the FTD2XX_NET will return a status of UNKNOWN.
    ''' 
    ''' This design limitation should be kept in mind when implementing call waiting algorithms
    ''' that rely on the used kernel32 function to return control in a timely fashion. For a
    ''' complete explanation of this issue I invite you to read Knowledge Base article KB447334
    ''' ftd2xx.dll Function Calls Return FT_OTHER_ERROR With Open Status in Windows XP
    ''' </remarks>
    Friend Declare Function PurgeComm Lib "kernel32.dll" ( _
        ByVal hFile As IntPtr, _
        ByVal PurgeFlags As PURGE_COMM_ERRORS _
      ) As Integer

    ''' <summary>
    ''' Returns the modem control-register values
    ''' </summary>
    ''' <param name="hFile">Filehandle</param>
    ''' <param name="lpModemStat">Long pointer to variable returning the modem register value</param>
    ''' <returns>True if successful, False on error condition</returns>
    ''' <remarks></remarks>
    Friend Declare Function GetCommModemStatus Lib "kernel32" ( _
  ByVal hFile As IntPtr, _
  ByRef lpModemStat As Integer _
 ) As Boolean

    ''' <summary>
    ''' Retrieves the current configuration of a particular COMM device.
    ''' </summary>
    ''' <param name="lpszPortName">Pointer to a null-terminated string that specifies the communications device. </param>
    ''' <param name="lpCC">Pointer to a COMMCONFIG structure that receives the current configuration</param>
    ''' <param name="lpdwSize">Pointer to a variable that specifies the size, in bytes, of the buffer. When the function returns
    ''' this value will be set to the number of bytes required.</param>
    ''' <returns>True if the device is successfull within getting a default communications configuration. False if it returns 
    ''' with error status.</returns>
    ''' <remarks></remarks>
    Friend Declare Function GetDefaultCommConfig Lib "kernel32.dll" ( _
        ByVal lpszPortName As String, _
        ByRef lpCC As COMMCONFIG, _
        ByRef lpdwSize As Integer _
      ) As Boolean

    ''' <summary>
    ''' Escape Comm Function: Allows you to send extra data to the port.  
    ''' </summary>
    ''' <param name="hFile">File Handle</param>
    ''' <param name="dwFunc">Values to be used on the dwEscape parameter on the internal 
    ''' EscapeCommFunction API call.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Declare Function EscapeCommFunction Lib "kernel32" ( _
        ByVal hFile As IntPtr, _
        ByVal dwFunc As Win32EscapeCodes _
    ) As Boolean

    ''' <summary>
    ''' Sets the time-out parameters for all read and write operations on a specified
    ''' communications device.
    ''' </summary>
    ''' <param name="hFile">Filehandle</param>
    ''' <param name="lpCommTimeouts">Pointer to a COMMTIMEOUTS structure</param>
    ''' <returns>True if successful, False on error condition</returns>
    ''' <remarks></remarks>
    Friend Declare Function SetCommTimeouts Lib "kernel32.dll" ( _
        ByVal hFile As IntPtr, _
        ByRef lpCommTimeouts As COMMTIMEOUTS _
      ) As Integer

    ''' <summary>
    ''' Initializes a communications devices internal buffers
    ''' </summary>
    ''' <param name="hFile">Filehandle</param>
    ''' <param name="dwInQueue">Input Buffer Size in bytes</param>
    ''' <param name="dwOutQueue">Output Buffer Size in bytes</param>
    ''' <returns>True if successful, False on error condition</returns>
    ''' <remarks></remarks>
    Friend Declare Function SetupComm Lib "kernel32.dll" ( _
        ByVal hFile As IntPtr, _
        ByVal dwInQueue As Integer, _
        ByVal dwOutQueue As Integer _
      ) As Integer

    ''' <summary>
    ''' Waits until the specified object is in the signaled state or the time-out interval elapses.
    ''' </summary>
    ''' <param name="HANDLE">Handle to the object. For a list of the object types whose handles can 
    ''' be specified, see the Remarks section.</param>
    ''' <param name="dwMilliseconds">Time-out interval, in milliseconds.</param>
    ''' <returns>If the function succeeds, the return value indicates the event that caused the function to return.
    ''' If the function fails the return value is (DWORD) 0xFFFFFFFF. To get extended information, check the GetLastError function.</returns>
    ''' <remarks></remarks>
    Friend Declare Function WaitForSingleObject Lib "kernel32.dll" ( _
        ByVal HANDLE As IntPtr, _
        ByVal dwMilliseconds As Integer _
    ) As Integer

#End Region
#Region " Win32 Enumerations "

    ''' <summary>
    ''' Flags combine with Or, so DTR Or RTS gives 3.
    ''' </summary>
    <Flags()> Friend Enum ControlSignals As Integer
        DTR = 1          ' Data Terminal Ready
        RTS = 2          ' Request To Send
    End Enum

#End Region

End Module

End Namespace
