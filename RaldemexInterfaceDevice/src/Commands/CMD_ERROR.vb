' Numeric result codes for commands: success, invalid, failed, timed out.
Namespace Commands

Public Enum CMD_ERROR As Byte
    SUCCESS = 0
    INVALID = 1
    FAILED = 2
    TIMEDOUT = 3
End Enum

End Namespace
