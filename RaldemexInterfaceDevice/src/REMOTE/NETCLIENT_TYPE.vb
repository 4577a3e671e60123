' Network client roles: receive, transmit, or server, numbered 0–2.
Namespace REMOTE

Public Enum NETCLIENT_TYPE As Integer
    RX = 0
    TX = 1
    SERVER = 2
End Enum

End Namespace
