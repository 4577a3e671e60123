Imports System.Runtime.InteropServices

Namespace FTD2XX

''' <summary>
''' FTDI D2XX driver declarations (FTD2XX.DLL). Handles, counts and status codes are 32-bit
''' values; String and Byte buffers are filled in place by the driver.
''' </summary>
Friend Module API

    ' EEPROM program data (FT_PROGRAM_DATA)
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure FT_EEPROM_DATA
        ''' <summary>
        ''' Layout is sequential, so each field's order and width sets its offset, and changing one
        ''' shifts all later fields. EEPROM_Initialise and EEPROM_Program both set Signature1 to 0
        ''' and Signature2 to -1, and Version is 1 only for an FT_2232C.
        ''' </summary>
        Dim Signature1 As Integer
        Dim Signature2 As Integer
        Dim Version As Integer
        ''' <summary>
        ''' These IDs are 16-bit here, while Open takes its IDs from the 32-bit ID of
        ''' FT_GetDeviceInfo.
        ''' </summary>
        Dim VendorID As Short
        Dim ProductID As Short
        ''' <summary>
        ''' EEPROM_Initialise zeroes these four pointers. The strings go as the separate String
        ''' arguments of FT_EE_ReadEx and FT_EE_ProgramEx.
        ''' </summary>
        Dim Manufacturer As IntPtr
        Dim ManufacturerID As IntPtr
        Dim Description As IntPtr
        Dim SerialNumber As IntPtr
        Dim MaxPower As Short
        Dim PnP As Short
        Dim SelfPowered As Short
        Dim RemoteWakeup As Short
        Dim Rev4 As Byte
        Dim IsoIn As Byte
        Dim IsoOut As Byte
        Dim PullDownEnable As Byte
        Dim SerNumEnable As Byte
        Dim USBVersionEnable As Byte
        Dim USBVersion As Short
        ''' <summary>
        ''' EEPROM_Program never sets these fields, so the values left by EEPROM_Read or
        ''' EEPROM_Initialise are written back.
        ''' </summary>
        Dim Rev5 As Byte
        Dim IsoInA As Byte
        Dim IsoInB As Byte
        Dim IsoOutA As Byte
        Dim IsoOutB As Byte
        Dim PullDownEnable5 As Byte
        Dim SerNumEnable5 As Byte
        Dim USBVersionEnable5 As Byte
        Dim USBVersion5 As Short
        Dim AIsHighCurrent As Byte
        Dim BIsHighCurrent As Byte
        Dim IFAIsFifo As Byte
        Dim IFAIsFifoTar As Byte
        Dim IFAIsFastSer As Byte
        Dim AIsVCP As Byte
        Dim IFBIsFifo As Byte
        Dim IFBIsFifoTar As Byte
        Dim IFBIsFastSer As Byte
        Dim BIsVCP As Byte
    End Structure

    ''' <summary>
    ''' Open passes the serial with Flags 1 and gets the handle ByRef. A nonzero result goes to
    ''' ProcessError and Open returns DEVICE_OPEN_FAILED.
    ''' </summary>
    Friend Declare Function FT_OpenEx Lib "FTD2XX.DLL" (ByVal pArg1 As String, ByVal Flags As Integer, ByRef ftHandle As Integer) As Integer
    Friend Declare Function FT_Close Lib "FTD2XX.DLL" (ByVal ftHandle As Integer) As Integer
    ''' <summary>
    ''' Callers ReDim the array to BytesToRead before FT_Read, and only the first BytesReturned
    ''' bytes hold data.
    ''' </summary>
    Friend Declare Function FT_Read Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByVal lpBuffer() As Byte, ByVal BytesToRead As Integer, ByRef BytesReturned As Integer) As Integer
    Friend Declare Function FT_Write Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByVal lpBuffer() As Byte, ByVal BytesToWrite As Integer, ByRef BytesWritten As Integer) As Integer
    ''' <summary>
    ''' FT_ListDevices with FT_LIST_BY_INDEX: Index is the device's position, Buffer gets its
    ''' serial or description.
    ''' </summary>
    Friend Declare Function FT_ListDevices Lib "FTD2XX.DLL" (ByVal Index As Integer, ByVal Buffer As String, ByVal Flags As Integer) As Integer
    ''' <summary>
    ''' FT_ListDevices with FT_LIST_NUMBER_ONLY.
    ''' </summary>
    Friend Declare Function FT_GetNumDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByRef NumDevices As Integer, ByVal pArg2 As Integer, ByVal Flags As Integer) As Integer
    ''' <summary>
    ''' Open splits ID into vendor (high 16 bits) and product (low 16 bits) and passes Nothing as
    ''' the last pointer.
    ''' </summary>
    Friend Declare Function FT_GetDeviceInfo Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByRef ftType As Integer, ByRef ID As Integer, ByVal SerialNumber As IntPtr, ByVal Description As IntPtr, ByVal Dummy As IntPtr) As Integer
    ''' <summary>
    ''' RxQueueSize calls this on every access, so each read-monitor pass sees a fresh count.
    ''' </summary>
    Friend Declare Function FT_GetQueueStatus Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByRef RxBytes As Integer) As Integer
    Friend Declare Function FT_GetStatus Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByRef RxBytes As Integer, ByRef TxBytes As Integer, ByRef EventStatus As Integer) As Integer
    Friend Declare Function FT_SetTimeouts Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByVal ReadTimeout As Integer, ByVal WriteTimeout As Integer) As Integer
    Friend Declare Function FT_SetUSBParameters Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByVal InTransferSize As Integer, ByVal OutTransferSize As Integer) As Integer
    Friend Declare Function FT_SetLatencyTimer Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByVal Timer As Byte) As Integer
    Friend Declare Function FT_GetLatencyTimer Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByRef Timer As Byte) As Integer
    ''' <summary>
    ''' Param is the Win32 handle of the read thread's ManualResetEvent, given as an Integer, and
    ''' the thread uses mask 1.
    ''' </summary>
    Friend Declare Function FT_SetEventNotification Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByVal EventMask As Integer, ByVal Param As Integer) As Integer
    ''' <summary>
    ''' Purge passes 1 for RX, 2 for TX and 3 for both.
    ''' </summary>
    Friend Declare Function FT_Purge Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByVal Mask As Integer) As Integer
    Friend Declare Function FT_ResetDevice Lib "FTD2XX.DLL" (ByVal ftHandle As Integer) As Integer
    ''' <summary>
    ''' Data is passed ByRef, so the driver can read and fill the whole structure. EEPROM_Read
    ''' pre-sizes the strings to 32, 16, 64 and 16 characters.
    ''' </summary>
    Friend Declare Function FT_EE_ReadEx Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByRef Data As FT_EEPROM_DATA, ByVal Manufacturer As String, ByVal ManufacturerID As String, ByVal Description As String, ByVal SerialNumber As String) As Integer
    Friend Declare Function FT_EE_ProgramEx Lib "FTD2XX.DLL" (ByVal ftHandle As Integer, ByRef Data As FT_EEPROM_DATA, ByVal Manufacturer As String, ByVal ManufacturerID As String, ByVal Description As String, ByVal SerialNumber As String) As Integer
    ''' <summary>
    ''' EEPROM_Erase calls this only while EEPROM_Status is OK.
    ''' </summary>
    Friend Declare Function FT_EraseEE Lib "FTD2XX.DLL" (ByVal ftHandle As Integer) As Integer

End Module

End Namespace
