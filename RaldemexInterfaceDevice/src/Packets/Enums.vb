' Packet definition layouts: fixed, variable or terminated; content byte or ASCII.
Namespace Packets

Public Enum DEFINITION_FORMAT As Byte
    FIXED = 0
    VARIABLE = 1
    TERMINATED = 2
End Enum

Public Enum DEFINITION_TYPE As Byte
    [BYTE] = 0
    ASCII = 1
End Enum

End Namespace
