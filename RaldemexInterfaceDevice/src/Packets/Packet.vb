' Binds data bytes to a PacketDef and sends the result through the definition manager's device.
' FullPacket joins the definition's header, the data and, for TERMINATED definitions, the
' terminator byte. When DataXML holds {n} placeholders and parameter bytes are given, Write first
' rebuilds the data from the template. It converts that data as hex or plain text according to the
' manager's definition type. Writing is refused with WRITE_FAILED unless the manager's direction
' is WRITE.
Namespace Packets
    Public Class Packet
        Implements IWritable

        Private _PacketDef As PacketDef
        Private _Data() As Byte
        Private _DataXML As String

#Region " Properties "
        Public ReadOnly Property Name() As String
            Get
                Return _PacketDef.Name
            End Get
        End Property

        Public Property Category() As String
            Get
                Return _PacketDef.Category
            End Get
            Set(ByVal Value As String)
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _PacketDef.Description
            End Get
            Set(ByVal Value As String)
            End Set
        End Property

        Public ReadOnly Property Header() As Byte()
            Get
                Return _PacketDef.Header
            End Get
        End Property

        Public ReadOnly Property FullPacketStr() As String
            Get
                ' Without data only the header text is shown.
                If _Data Is Nothing Then Return _PacketDef.HeaderStr()
                Return _PacketDef.HeaderStr() & BytesToHexString(_Data, _Data.Length)
            End Get
        End Property

        Public ReadOnly Property FullPacket() As Byte()
            Get
                Dim Bytes() As Byte
                If _Data Is Nothing Then Return _PacketDef.Header
                ' Sized for header plus data: a 2-byte header and 3 data bytes give 5 bytes, the
                ' header at 0-1 and the data at 2-4.
                Bytes = New Byte(_Data.Length + _PacketDef.Header.Length - 1) {}
                System.Buffer.BlockCopy(_PacketDef.Header, 0, Bytes, 0, _PacketDef.Header.Length)
                System.Buffer.BlockCopy(_Data, 0, Bytes, _PacketDef.Header.Length, _Data.Length)
                If _PacketDef.Type = DEFINITION_FORMAT.TERMINATED Then
                    ' ReDim Preserve adds one element, so a TERMINATED packet in that example is 6
                    ' bytes ending in the terminator.
                    ReDim Preserve Bytes(Bytes.Length)
                    Bytes(Bytes.Length - 1) = _PacketDef.Terminator
                End If
                Return Bytes
            End Get
        End Property

        Public ReadOnly Property Type() As Byte
            Get
                ' A zero mask means the definition has no type field. TypeBytePos counts from 1,
                ' so position 1 reads _Data(0).
                If _PacketDef.TypeByteMask = 0 Then Return 0
                Return _Data(_PacketDef.TypeBytePos - 1) And _PacketDef.TypeByteMask
            End Get
        End Property

        Public ReadOnly Property PacketDef() As PacketDef
            Get
                Return _PacketDef
            End Get
        End Property

        Public Property Data() As Byte()
            Get
                Return _Data
            End Get
            Set(ByVal Value() As Byte)
                _Data = Value
            End Set
        End Property

        Public Property DataXML() As String
            Get
                Return _DataXML
            End Get
            Set(ByVal Value As String)
                _DataXML = Value
            End Set
        End Property
#End Region

#Region " Constructor "

        Public Sub New(ByRef Def As PacketDef, ByVal Data() As Byte, Optional ByVal DataXML As String = "")
            _PacketDef = Def
            ' Nothing leaves _Data unset, so FullPacket gives only the header until Data is
            ' assigned.
            If Data IsNot Nothing Then _Data = Data
            _DataXML = DataXML
        End Sub

#End Region

#Region " Methods "

        Function Write() As Integer Implements IWritable.Write
            Return Write(Nothing)
        End Function

        Function Write(ByVal ParameterData() As Byte) As Integer Implements IWritable.Write
            If _PacketDef.PacketDefManager.Direction = DIRECTION.WRITE Then
                Dim DataStr As String
                ' InStr returns the position of the first '{' or 0. Combined with the Boolean by
                ' And (True being -1), it keeps that position, so the branch runs only when the
                ' template has a placeholder and parameters were passed.
                If InStr(_DataXML, "{") And ParameterData IsNot Nothing Then
                    DataStr = SetParameters(ParameterData)
                    If _PacketDef.PacketDefManager.DefinitionType = DEFINITION_TYPE.BYTE Then
                        ' The rebuilt data replaces _Data, so later writes without parameters
                        ' resend it.
                        _Data = HexStringToBytes(DataStr)
                    Else
                        _Data = StringToBytes(DataStr)
                    End If
                End If
                Return _PacketDef.PacketDefManager.Device.Write(FullPacket)
            Else
                Return DEV_ERROR.WRITE_FAILED
            End If
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function

        Private Function SetParameters(ByVal Data() As Byte) As String
            Dim Buffer As String = _DataXML
            Dim I As Integer
            If Data IsNot Nothing Then
                For I = 0 To Data.Length - 1
                    ' Each {I} becomes the two-digit upper-case hex of byte I: bytes 10 and 31
                    ' turn "AA{0}{1}" into "AA0A1F". Placeholders without a matching byte stay as
                    ' they are.
                    Buffer = Buffer.Replace("{" & CStr(I) & "}", Hex(Data(I)).PadLeft(2, "0"))
                Next
            End If
            SetParameters = Buffer
        End Function

#End Region

    End Class

End Namespace
