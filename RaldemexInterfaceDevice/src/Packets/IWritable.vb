' Writable packets: send alone or with parameter bytes, returning codes.
Namespace Packets
Public Interface IWritable

    Function Write() As Integer
    Function Write(ByVal ParameterData() As Byte) As Integer

End Interface
End Namespace
