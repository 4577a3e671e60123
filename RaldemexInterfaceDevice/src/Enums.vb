''' <summary>
''' Purge can clear the receive buffer, the transmit buffer or both; BOTH is a value of its own and
''' Purge checks it by equality.
''' </summary>
Public Enum DEVICE_PURGE_BUFFER As Byte
    RX = 1
    TX = 2
    BOTH = 3
End Enum

''' <summary>
''' Result codes returned as Integer by device methods; OK is 0, so any non-zero value means an
''' error.
''' </summary>
Public Enum DEV_ERROR As Integer
    OK = 0
    CANNOT_ADD_OBJECT_TO_COLLECTION = 1
    DUPLICATE_OBJECT_IN_COLLECTION = 2
    OBJECT_NOT_IN_COLLECTION = 3
    CANNOT_ALTER_PROPERTY = 4
    CANNOT_REMOVE_OBJECT_FROM_COLLECTION = 5
    CANNOT_CREATE_FILE = 6
    PACKET_NAME_NOT_FOUND = 7
    FILE_NOT_FOUND = 8
    CANNOT_WRITE_TO_FILE = 9
    DEVICE_OPEN_FAILED = 10
    DEVICE_CLOSE_FAILED = 11
    DEVICE_RESET_FAILED = 12
    DEVICE_NOT_OPEN = 13
    DEVICE_NOT_CLOSED = 14
    WRITE_FAILED = 15
    READ_FAILED = 16
    DRIVER_NOT_AVAILABLE = 17
    MALFORMED_XML = 18
    READ_TIMEOUT = 19
    COMMAND_NOT_FOUND = 20
    XML_COMMANDS_COMPILE_FAIL = 21
    ITEM_NOT_FOUND = 22
End Enum

''' <summary>
''' Log modes are separate values, not flags: PACKET_READ Or PACKET_WRITE gives 5, not 6.
''' </summary>
Public Enum DEV_LOG_MODE As Byte
    NONE = 0
    RAW_READ = 1
    RAW_WRITE = 2
    RAW_READ_WRITE = 3
    PACKET_READ = 4
    PACKET_WRITE = 5
    PACKET_READ_WRITE = 6
End Enum

''' <summary>
''' Reset refuses to run unless the status is OPEN.
''' </summary>
Public Enum DEV_STATUS As Byte
    CLOSED = 0
    OPEN = 1
    PROBLEM = 2
End Enum

Public Enum DEV_TYPE As Byte
    EMULATION = 0
    REMOTE = 1
    FTD2XX = 2
    VISA = 3
    SERIAL = 4
End Enum

''' <summary>
''' Used as an index: READ is 0 and WRITE is 1, for example into per-direction log file names.
''' </summary>
Public Enum DIRECTION As Byte
    READ = 0
    WRITE = 1
End Enum
