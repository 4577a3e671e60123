' Plays a file from disk to a device as a writable item. The constructor used picks the mode. With
' a PacketDef, each block read is wrapped as packet data and sent with Packet.Write; otherwise raw
' blocks of ChunkSize bytes go straight to the device's Write. Write opens the file and brackets
' the transfer with the device's OnPlaybackStarted and OnPlaybackStopped. It sleeps Interval
' milliseconds between blocks when Interval is positive.
Imports System.IO

Namespace Packets

    Friend Class File
        Implements IWritable

        Private _Device As IDevice
        Private _Name As String
        Private _Category As String
        Private _Description As String
        Private _PacketDef As PacketDef = Nothing
        ''' <summary>
        ''' Read block size for raw mode; packet mode works out its own size from the definition.
        ''' </summary>
        Private _ChunkSize As Integer = 255
        Private _Interval As Integer = 0

#Region " Properties "
        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Property Category() As String
            Get
                Return _Category
            End Get
            Set(ByVal Value As String)
                _Category = Value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal Value As String)
                _Description = Value
            End Set
        End Property

        Public ReadOnly Property PacketDef() As PacketDef
            Get
                Return _PacketDef
            End Get
        End Property

        Public ReadOnly Property ChunkSize() As Integer
            Get
                Return _ChunkSize
            End Get
        End Property

        Public Property Interval() As Integer
            Get
                Return _Interval
            End Get
            Set(ByVal Value As Integer)
                _Interval = Value
            End Set
        End Property

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Packet mode. _Device is the PacketDef's device, and the PacketDef's format decides the read
        ''' size.
        ''' </summary>
        Public Sub New(ByVal FileName As String, ByVal PacketDef As PacketDef, Optional ByVal Interval As Integer = 0)
            _Name = FileName
            _PacketDef = PacketDef
            ' Without a definition there is no device to take, so _Device stays Nothing in this
            ' constructor.
            If Not PacketDef Is Nothing Then _Device = PacketDef.PacketDefManager.Device
            _Interval = Interval
        End Sub

        Public Sub New(ByRef Device As IDevice, ByVal FileName As String, ByVal ChunkSize As Integer, Optional ByVal Interval As Integer = 0)
            _Device = Device
            _Name = FileName
            _ChunkSize = ChunkSize
            _Interval = Interval
        End Sub

#End Region

#Region " Methods "

#Region " Writes "
        Public Function Write() As Integer Implements IWritable.Write
            ' Parameter bytes play no part in a file write, so both IWritable overloads send only
            ' the file contents.
            Return IWritable_Write(Nothing)
        End Function

        ''' <summary>
        ''' Returns FILE_NOT_FOUND when the file does not exist and WRITE_FAILED on any runtime error
        ''' while opening or sending. Otherwise it returns the first nonzero write result, or 0.
        ''' </summary>
        Private Function IWritable_Write(ByVal ParameterData() As Byte) As Integer Implements IWritable.Write
            Dim FileInfo As New FileInfo(_Name)
            If FileInfo.Exists = False Then Return DEV_ERROR.FILE_NOT_FOUND
            ' From here any runtime error jumps to WriteFailed, which closes whatever was opened.
            On Error GoTo WriteFailed
            Dim FileStream As New FileStream(_Name, FileMode.Open, FileAccess.Read)
            Dim BinaryReader As New BinaryReader(FileStream)
            Dim Ret As Integer
            ' Playback is only reported started when a device is known.
            If Not _Device Is Nothing Then _Device.OnPlaybackStarted()
            If _PacketDef Is Nothing Then
                ' No definition means raw chunks; a definition means length-prefixed packets.
                Ret = WriteChunk(BinaryReader)
            Else
                Ret = WritePacket(BinaryReader)
            End If
            BinaryReader.Close()
            FileStream.Close()
            _Device.OnPlaybackStopped()
            Return Ret
WriteFailed:
            ' The reader and stream are closed only if they were created before the error.
            If BinaryReader IsNot Nothing Then BinaryReader.Close()
            If FileStream IsNot Nothing Then FileStream.Close()
            If Not _Device Is Nothing Then _Device.OnPlaybackStopped()
            Return DEV_ERROR.WRITE_FAILED
        End Function

        Private Function WritePacket(ByRef br As BinaryReader) As Integer
            Dim Buff(), TempBuff() As Byte
            Dim ChunkSize As Integer
            Dim P As New Packet(_PacketDef, Nothing)
            ' FIXED definitions read exactly DataLength bytes per packet, while VARIABLE and
            ' TERMINATED read up to 255, which fits the one-byte length prefix. Any other format
            ' sends nothing and fails.
            Select Case PacketDef.Type
                Case DEFINITION_FORMAT.FIXED
                    ChunkSize = PacketDef.DataLength
                Case DEFINITION_FORMAT.VARIABLE
                    ChunkSize = 255
                Case DEFINITION_FORMAT.TERMINATED
                    ChunkSize = 255
                Case Else
                    Return DEV_ERROR.WRITE_FAILED
            End Select
            ' ReadBytes returns fewer bytes for the last block and an empty array at end of file,
            ' which ends the loop.
            Buff = br.ReadBytes(ChunkSize)
            Dim I As Integer
            While Buff.Length > 0
                ' Each packet's data is the block with its length in front: a 10-byte block gives
                ' an 11-byte array, element 0 holding 10 and elements 1 to 10 the block.
                ReDim TempBuff(Buff.Length)
                Array.Copy(Buff, 0, TempBuff, 1, Buff.Length)
                TempBuff(0) = CByte(Buff.Length)
                ' One Packet object is reused, its Data replaced for every block.
                P.Data = TempBuff
                I = P.Write()
                ' The first failed packet write stops playback and its code is returned.
                If I <> 0 Then Return I
                Buff = br.ReadBytes(ChunkSize)
                ' The pause follows each successful write, including the last, because the next
                ' read happens before it.
                If _Interval > 0 Then System.Threading.Thread.Sleep(_Interval)
            End While
            Return 0
        End Function

        Private Function WriteChunk(ByRef br As BinaryReader) As Integer
            Dim Buff() As Byte = br.ReadBytes(_ChunkSize)
            Dim I As Integer
            While Buff.Length > 0
                ' Blocks go to the device unchanged, at most _ChunkSize bytes each; the first
                ' nonzero result is returned.
                I = _Device.Write(Buff)
                If I <> 0 Then Return I
                Buff = br.ReadBytes(_ChunkSize)
                If _Interval > 0 Then System.Threading.Thread.Sleep(_Interval)
            End While
            Return 0
        End Function
#End Region

#End Region

    End Class
End Namespace
