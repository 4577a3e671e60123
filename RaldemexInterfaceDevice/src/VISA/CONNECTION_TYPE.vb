Namespace VISA

''' <summary>
''' Interface named at the start of a VISA resource string (GPIB0::12::INSTR, USB0::..., TCPIP0::...,
''' ASRL1::INSTR).
''' </summary>
Public Enum CONNECTION_TYPE As Byte
    UNKNOWN = 0
    GPIB = 1
    USB = 2
    TCPIP = 3
    ASRL = 4
End Enum

End Namespace
