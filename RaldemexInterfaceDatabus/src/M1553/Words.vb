Imports Raldemex.Interface.Databus.Traffic
Imports Raldemex.Interface.Databus.Traffic.M1553

Namespace M1553

    ''' <summary>
    ''' A MIL-STD-1553 word: 3 µs of sync, 16 data bits (most significant first) and an odd
    ''' parity bit, 20 µs in all.
    ''' </summary>
    Public MustInherit Class BaseWord
        Protected pRaw As Integer
        Protected pBus As BUS
        Protected pParity As PARITY

        Public Sub New(ByVal Raw As Integer, ByVal Bus As BUS, Optional ByVal Parity As PARITY = PARITY.NONE)
            pRaw = Raw And &HFFFF
            pBus = Bus
            pParity = Parity
        End Sub

        Public ReadOnly Property Raw() As Integer
            Get
                Return pRaw
            End Get
        End Property

        Public ReadOnly Property Bus() As BUS
            Get
                Return pBus
            End Get
        End Property

        ''' <summary>
        ''' The first half of the sync: high for command and status words, low for data words.
        ''' </summary>
        Public MustOverride ReadOnly Property SyncState() As SIGNAL_STATE

        ''' <summary>
        ''' The parity bit sent: 1 when the 16 bits hold an even number of ones, so that the 17 bits
        ''' are odd; the other value when the parity is BAD.
        ''' </summary>
        Public ReadOnly Property ParityBit() As Integer
            Get
                Dim Ones As Integer = 0
                For i As Integer = 0 To 15
                    Ones += (pRaw >> i) And 1
                Next
                ParityBit = IIf(Ones Mod 2 = 0, 1, 0)
                If pParity = PARITY.BAD Then ParityBit = 1 - ParityBit
            End Get
        End Property
    End Class

    ''' <summary>
    ''' RT address (bits 15-11), transmit/receive (bit 10), subaddress (9-5) and word count or mode
    ''' code (4-0).
    ''' </summary>
    Public Class CommandWord
        Inherits BaseWord

        Public Sub New(ByVal Raw As Integer, ByVal Bus As BUS, Optional ByVal Parity As PARITY = PARITY.NONE)
            MyBase.New(Raw, Bus, Parity)
        End Sub

        Public Overrides ReadOnly Property SyncState() As SIGNAL_STATE
            Get
                Return SIGNAL_STATE.HIGH
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Command Word " & Hex(pRaw).PadLeft(4, "0"c) & ": RT " & (pRaw >> 11) & _
                IIf((pRaw >> 10) And 1, " Transmit", " Receive") & " SA " & ((pRaw >> 5) And 31) & _
                IIf(((pRaw >> 5) And 31) = 0 Or ((pRaw >> 5) And 31) = 31, " MC ", " WC ") & (pRaw And 31)
        End Function
    End Class

    Public Class DataWord
        Inherits BaseWord

        Public Sub New(ByVal Raw As Integer, ByVal Bus As BUS, Optional ByVal Parity As PARITY = PARITY.NONE)
            MyBase.New(Raw, Bus, Parity)
        End Sub

        Public Overrides ReadOnly Property SyncState() As SIGNAL_STATE
            Get
                Return SIGNAL_STATE.LOW
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "Data Word " & Hex(pRaw).PadLeft(4, "0"c)
        End Function
    End Class

    ''' <summary>
    ''' RT address (bits 15-11) and the status flags below it.
    ''' </summary>
    Public Class StatusWord
        Inherits BaseWord

        Private Shared ReadOnly _Flags() As String = {"Terminal Flag", "Dynamic Bus Control", "Subsystem Flag", "Busy", "Broadcast Received", "", "", "", "Service Request", "Instrumentation", "Message Error"}

        Public Sub New(ByVal Raw As Integer, ByVal Bus As BUS, Optional ByVal Parity As PARITY = PARITY.NONE)
            MyBase.New(Raw, Bus, Parity)
        End Sub

        Public Overrides ReadOnly Property SyncState() As SIGNAL_STATE
            Get
                Return SIGNAL_STATE.HIGH
            End Get
        End Property

        Public Overrides Function ToString() As String
            ToString = "Status Word " & Hex(pRaw).PadLeft(4, "0"c) & ": RT " & (pRaw >> 11)
            For i As Integer = 10 To 0 Step -1
                If (pRaw >> i And 1) = 1 And _Flags(i) <> "" Then ToString &= ", " & _Flags(i)
            Next
        End Function
    End Class

End Namespace
