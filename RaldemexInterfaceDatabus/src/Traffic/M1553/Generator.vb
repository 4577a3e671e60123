Imports Raldemex.Interface.Databus.M1553

Namespace Traffic.M1553

    Public Enum BUS As Byte
        A = 0
        B = 1
    End Enum

    ''' <summary>
    ''' The command word's T/R bit.
    ''' </summary>
    Public Enum DIRECTION As Byte
        RECEIVE = 0
        TRANSMIT = 1
    End Enum

    ''' <summary>
    ''' Builds the two bus streams of a MIL-STD-1553 traffic cycle word by word, with a marker for
    ''' each word. Times are in microseconds (one bit period each); the cycle period is in ms.
    ''' </summary>
    Public Class Generator
        Private _Streams() As Stream = {New Stream, New Stream}
        Private _CycleCount As Byte
        Private _CyclePeriod As Integer
        Private _IMG As Double
        Private _ResponseTime As Double

        Public Sub New()
            Reset()
        End Sub

#Region " Properties "
        Public ReadOnly Property Streams(ByVal Index As Integer) As Stream
            Get
                Return _Streams(Index)
            End Get
        End Property

        ''' <summary>
        ''' How many times the cycle runs; 0 runs it for ever.
        ''' </summary>
        Public Property CycleCount() As Byte
            Get
                Return _CycleCount
            End Get
            Set(ByVal Value As Byte)
                _CycleCount = Value
            End Set
        End Property

        ''' <summary>
        ''' The cycle length in milliseconds. Until one is set it is the traffic's length rounded up
        ''' to a whole millisecond.
        ''' </summary>
        Public Property CyclePeriod() As Integer
            Get
                If _CyclePeriod <> 0 Then Return _CyclePeriod
                Return CInt(Math.Ceiling(Math.Max(_Streams(0).Position, _Streams(1).Position) / 1000))
            End Get
            Set(ByVal Value As Integer)
                _CyclePeriod = Value
            End Set
        End Property

        ''' <summary>
        ''' The intermessage gap that AddIMG adds, in bit periods.
        ''' </summary>
        Public Property IMG() As Double
            Get
                Return _IMG
            End Get
            Set(ByVal Value As Double)
                _IMG = Value
            End Set
        End Property

        ''' <summary>
        ''' The RT response time that AddResponseTime adds, in bit periods.
        ''' </summary>
        Public Property ResponseTime() As Double
            Get
                Return _ResponseTime
            End Get
            Set(ByVal Value As Double)
                _ResponseTime = Value
            End Set
        End Property
#End Region

#Region " Methods "
        ''' <summary>
        ''' Empties both streams.
        ''' </summary>
        Public Sub Clear()
            _Streams(0).Clear()
            _Streams(1).Clear()
        End Sub

        ''' <summary>
        ''' Puts the cycle settings back to their defaults: run for ever, the traffic's own period,
        ''' a 4 bit intermessage gap and an 8 bit response time.
        ''' </summary>
        Public Sub Reset()
            _CycleCount = 0
            _CyclePeriod = 0
            _IMG = 4
            _ResponseTime = 8
        End Sub

        Public Sub ClearMarkerSelection()
            For Each s As Stream In _Streams
                For i As Integer = 0 To s.Markers.Count - 1
                    s.Markers.Marker(i).Selected = False
                Next
            Next
        End Sub

        Public Function AddCommandWord(ByVal Bus As BUS, ByVal RT As Byte, ByVal Direction As DIRECTION, ByVal SubAddress As Byte, ByVal WordCount As Byte, ByVal Parity As PARITY, ByVal ErrorText As String, ByVal Tag As String) As Marker
            If RT > 31 Or SubAddress > 31 Or WordCount > 32 Then Throw New ArgumentOutOfRangeException("RT, SubAddress or WordCount")
            ' A word count of 32 is sent as 0.
            Return AddCommandWord(Bus, (CInt(RT) << 11) Or (CInt(Direction) << 10) Or (CInt(SubAddress) << 5) Or (WordCount And 31), Parity, ErrorText, Tag)
        End Function

        Public Function AddCommandWord(ByVal Bus As BUS, ByVal Raw As Integer, ByVal Parity As PARITY, ByVal ErrorText As String, ByVal Tag As String) As Marker
            Return AddWord(New CommandWord(Raw, Bus, Parity), IIf((Raw >> 10) And 1, MARKER_TYPE.TX_COMMAND_WORD, MARKER_TYPE.RX_COMMAND_WORD), ErrorText, Tag)
        End Function

        Public Function AddDataWord(ByVal Bus As BUS, ByVal Raw As Integer, ByVal Parity As PARITY, ByVal ErrorText As String, ByVal Tag As String) As Marker
            Return AddWord(New DataWord(Raw, Bus, Parity), MARKER_TYPE.DATA_WORD, ErrorText, Tag)
        End Function

        Public Function AddStatusWord(ByVal Bus As BUS, ByVal RT As Byte, ByVal StatusBits As Integer, ByVal Parity As PARITY, ByVal ErrorText As String, ByVal Tag As String) As Marker
            If RT > 31 Or StatusBits > &H7FF Then Throw New ArgumentOutOfRangeException("RT or StatusBits")
            Return AddStatusWord(Bus, (CInt(RT) << 11) Or StatusBits, Parity, ErrorText, Tag)
        End Function

        Public Function AddStatusWord(ByVal Bus As BUS, ByVal Raw As Integer, ByVal Parity As PARITY, ByVal ErrorText As String, ByVal Tag As String) As Marker
            Return AddWord(New StatusWord(Raw, Bus, Parity), MARKER_TYPE.STATUS_WORD, ErrorText, Tag)
        End Function

        ''' <summary>
        ''' Idles the bus for Length bit periods. A length of zero or less adds nothing.
        ''' </summary>
        Public Sub AddGap(ByVal Bus As BUS, ByVal Length As Double)
            If Length > 0 Then _Streams(Bus).Periods.Add(SIGNAL_STATE.IDLE, Length)
        End Sub

        Public Sub AddIMG(ByVal Bus As BUS)
            AddGap(Bus, _IMG)
        End Sub

        Public Sub AddResponseTime(ByVal Bus As BUS)
            AddGap(Bus, _ResponseTime)
        End Sub

        ''' <summary>
        ''' Brings Bus up to Offset bit periods after the other bus's end (before it, when Offset is
        ''' negative), so that the next command on Bus supersedes the one still on the other bus.
        ''' </summary>
        Public Sub AddSupersededValidCommand(ByVal Bus As BUS, ByVal Offset As Double)
            AddGap(Bus, _Streams(1 - Bus).Position + Offset - _Streams(Bus).Position)
        End Sub

        ''' <summary>
        ''' The word's Manchester II periods: the sync (1.5 µs in its first state, 1.5 µs in the
        ''' other), then each of the 16 bits and the parity bit as two 0.5 µs halves (a 1 is high
        ''' then low, a 0 low then high). Neighbouring halves in the same state make one period.
        ''' </summary>
        Public Shared Function GetWordPeriods(ByVal Word As BaseWord) As PeriodCollection
            Dim Periods As New PeriodCollection
            Dim Bit As Integer

            AddHalf(Periods, Word.SyncState, 1.5)
            AddHalf(Periods, IIf(Word.SyncState = SIGNAL_STATE.HIGH, SIGNAL_STATE.LOW, SIGNAL_STATE.HIGH), 1.5)
            For i As Integer = 15 To -1 Step -1
                If i >= 0 Then Bit = (Word.Raw >> i) And 1 Else Bit = Word.ParityBit
                ' The parity bit starts a period of its own, so a word's period count does not
                ' depend on its parity.
                AddHalf(Periods, IIf(Bit = 1, SIGNAL_STATE.HIGH, SIGNAL_STATE.LOW), 0.5, i >= 0)
                AddHalf(Periods, IIf(Bit = 1, SIGNAL_STATE.LOW, SIGNAL_STATE.HIGH), 0.5)
            Next

            Return Periods
        End Function
#End Region

#Region " Private "
        Private Shared Sub AddHalf(ByVal Periods As PeriodCollection, ByVal State As SIGNAL_STATE, ByVal Length As Double, Optional ByVal Merge As Boolean = True)
            If Merge AndAlso Periods.Count > 0 AndAlso Periods(Periods.Count - 1).Value = State Then
                Periods(Periods.Count - 1).Length += Length
            Else
                Periods.Add(State, Length)
            End If
        End Sub

        ''' <summary>
        ''' Appends the word's periods, changed by its period edits, to its bus and marks them.
        ''' </summary>
        Private Function AddWord(ByVal Word As BaseWord, ByVal Type As MARKER_TYPE, ByVal ErrorText As String, ByVal Tag As String) As Marker
            Dim Stream As Stream = _Streams(Word.Bus)
            Dim Periods As PeriodCollection = GetWordPeriods(Word)
            Dim Marker As Marker

            EditPeriods(Periods, ErrorText)
            Marker = New Marker(Stream.Position, Periods.Length, Type, Hex(Word.Raw).PadLeft(4, "0"c), Tag)
            Marker._Periods = Periods
            Marker._Description = Word.ToString & " on Bus " & Word.Bus.ToString
            For i As Integer = 0 To Periods.Count - 1
                Stream.Periods.Add(Periods(i).Value, Periods(i).Length)
            Next

            Return Stream.Markers.Add(Marker)
        End Function

        ''' <summary>
        ''' Applies a word's error token "[iSlen,...]": period i takes state S (the first letter of
        ''' its name) and length len in µs, e.g. "[3L0.50000]". Any other token is an error.
        ''' </summary>
        Private Shared Sub EditPeriods(ByVal Periods As PeriodCollection, ByVal ErrorText As String)
            Dim Digits As Integer

            If ErrorText Is Nothing OrElse ErrorText = "" Then Exit Sub
            If Not (ErrorText.StartsWith("[") And ErrorText.EndsWith("]")) Then Throw New ArgumentException("Unknown word option: " & ErrorText)

            For Each Edit As String In ErrorText.Substring(1, ErrorText.Length - 2).Split(","c)
                Digits = 0
                Do While Digits < Edit.Length AndAlso Char.IsDigit(Edit(Digits))
                    Digits += 1
                Loop
                With Periods(CInt(Edit.Substring(0, Digits)))
                    Select Case Char.ToUpper(Edit(Digits))
                        Case "I"c : .Value = SIGNAL_STATE.IDLE
                        Case "H"c : .Value = SIGNAL_STATE.HIGH
                        Case "L"c : .Value = SIGNAL_STATE.LOW
                        Case Else : Throw New ArgumentException("Unknown state in word option: " & Edit)
                    End Select
                    .Length = Val(Edit.Substring(Digits + 1))
                End With
            Next
        End Sub
#End Region

    End Class

End Namespace
