Option Strict On
Option Explicit On 

#Region " Public Enumerations & Types "

''' <summary>
''' Indicates the Serial Port to which the device is connected. COM5+ are constructred using ComX syntax,
''' due to differing PInvoke declaration. 
''' </summary>
''' <remarks></remarks>
Public Enum COM_PORT As Byte
    COM1 = 1
    COM2 = 2
    COM3 = 3
    COM4 = 4
    COM5 = 5
    COM6 = 6
    COM7 = 7
    COM8 = 8
    COM9 = 9
End Enum

''' <summary>
''' Values match the Win32 DCB parity codes, so serial Open copies them straight into
''' DCB.Parity. The order also selects the parity letter in the definition string.
''' </summary>
Public Enum DATA_PARITY As Byte
    NO_PARITY = 0
    ODD_PARITY = 1
    EVEN_PARITY = 2
    MARK_PARITY = 3
    SPACE_PARITY = 4
End Enum

''' <summary>
''' Values follow the Win32 DCB StopBits codes: 0 is one, 1 is one and a half and 2 is two stop
''' bits.
''' </summary>
Public Enum DATA_STOP_BITS As Byte
    STOP_BIT_1 = 0          ' 1 stop bit
    STOP_BIT_1A5 = 1        ' 1.5 stop bit
    STOP_BIT_2 = 2          ' 2 stop bit
End Enum

#End Region
#Region " API Constants & Declares "

''' <summary>
''' Bit masks over the value GetCommModemStatus returns. Several can be set at once, so test
''' each one with And.
''' </summary>
Public Enum MODEM_STATUS_BITS As Byte
    MS_CTS_ON = &H10S
    MS_DSR_ON = &H20S
    MS_RING_ON = &H40S
    MS_RLSD_ON = &H80S
End Enum

''' <summary>
''' PurgeComm takes these flags combined with Or. Serial Open passes RXCLEAR Or TXCLEAR.
''' </summary>
Public Enum PURGE_COMM_ERRORS As Integer
    PURGE_RXABORT = &H2
    PURGE_RXCLEAR = &H8
    PURGE_TXABORT = &H1
    PURGE_TXCLEAR = &H4
End Enum

#End Region
