Imports Raldemex.Interface.Databus
Imports Raldemex.Interface.Databus.M1553
Imports Raldemex.Interface.Databus.Traffic
Imports Raldemex.Interface.Databus.Traffic.M1553
Imports Xunit

Public Class GeneratorTests

    ''' <summary>
    ''' The states of a stream from From µs for Length µs, half a bit period a letter (H, L, I).
    ''' </summary>
    Private Shared Function Halves(ByVal Stream As Stream, ByVal From As Double, ByVal Length As Double) As String
        ' One state is sampled every 0.5 µs, so a time t µs sits at index t × 2. Each state is
        ' shown by the first letter of its name: HIGH, LOW or IDLE.
        Dim States() As SIGNAL_STATE = Stream.GetStateArray(0.5)
        Halves = ""
        ' For example, From 60 and Length 8 cover indices 120 to 135, which gives 16 letters.
        For i As Integer = CInt(From * 2) To CInt((From + Length) * 2) - 1
            Halves &= States(i).ToString.Substring(0, 1)
        Next
    End Function

    ''' <summary>
    ''' The Manchester halves of a word: the sync, then bits 15 to 0 and the parity bit.
    ''' </summary>
    Private Shared Function Encode(ByVal Sync As String, ByVal Raw As Integer, ByVal ParityBit As Integer) As String
        ' A sync is 6 halves, and each of the 17 bits is 2 halves, 1 as HL and 0 as LH. That makes
        ' 40 halves, or 20 µs per word.
        Encode = Sync
        For i As Integer = 15 To 0 Step -1
            Encode &= IIf((Raw >> i And 1) = 1, "HL", "LH")
        Next
        Encode &= IIf(ParityBit = 1, "HL", "LH")
    End Function

    <Fact>
    Public Sub BcToRtMessageOnBusAGivesItsWordsPeriodsAndMarkers()
        Dim TG As New Generator
        ' In a MIL-STD-1553 command word, the RT sits in bits 15-11, transmit/receive in bit 10,
        ' the subaddress in bits 9-5 and the word count in bits 4-0. RT 1, receive, SA 2, WC 2
        ' gives &H800 + &H40 + 2 = &H842. The last argument is kept as the marker's Tag.
        TG.AddCommandWord(BUS.A, 1, DIRECTION.RECEIVE, 2, 2, PARITY.NONE, Nothing, "0,0")
        TG.AddDataWord(BUS.A, &H1234, PARITY.NONE, Nothing, "1,10")
        TG.AddDataWord(BUS.A, &H0, PARITY.NONE, Nothing, "2,19")
        ' The response time leaves the bus idle for 8 µs, from 60 to 68 µs.
        TG.AddResponseTime(BUS.A)
        TG.AddStatusWord(BUS.A, 1, 0, PARITY.NONE, Nothing, "4,28")

        Dim A As Stream = TG.Streams(0)
        ' Four 20 µs words plus the 8 µs response give 88 µs. Bus B's stream is untouched and
        ' stays at 0.
        Assert.Equal(88.0, A.Position)
        Assert.Equal(0.0, TG.Streams(1).Position)
        Assert.Equal(4, A.Markers.Count)
        Assert.Equal(New MARKER_TYPE() {MARKER_TYPE.RX_COMMAND_WORD, MARKER_TYPE.DATA_WORD, MARKER_TYPE.DATA_WORD, MARKER_TYPE.STATUS_WORD}, _
                     New MARKER_TYPE() {A.Markers.Marker(0).Type, A.Markers.Marker(1).Type, A.Markers.Marker(2).Type, A.Markers.Marker(3).Type})
        Assert.Equal(New Double() {0, 20, 40, 68}, New Double() {A.Markers.Marker(0).Start, A.Markers.Marker(1).Start, A.Markers.Marker(2).Start, A.Markers.Marker(3).Start})
        Assert.Equal(20.0, A.Markers.Marker(3).Length)
        Assert.Equal("0842", A.Markers.Marker(0).Text)
        Assert.Equal("1,10", A.Markers.Marker(1).Tag)
        ' Command and status words start with the HHHLLL sync, data words with LLLHHH.
        Assert.Equal(Encode("HHHLLL", &H842, 0), Halves(A, 0, 20))
        Assert.Equal(Encode("LLLHHH", &H1234, 0), Halves(A, 20, 20))
        ' The 8 µs response time from 60 µs is 16 idle halves.
        Assert.Equal("IIIIIIIIIIIIIIII", Halves(A, 60, 8))
        ' A status word for RT 1 with no flags is &H800.
        Assert.Equal(Encode("HHHLLL", &H800, 0), Halves(A, 68, 20))
    End Sub

    <Fact>
    Public Sub ParityIsOddAndBadParityInvertsIt()
        ' Parity is odd: &H0 has no ones, so its parity bit is 1, and &H1 gets 0. BAD inverts the
        ' bit, so &H0 gets 0.
        Assert.Equal(1, New DataWord(&H0, BUS.A).ParityBit)
        Assert.Equal(0, New DataWord(&H1, BUS.A).ParityBit)
        Assert.Equal(0, New DataWord(&H0, BUS.A, PARITY.BAD).ParityBit)

        Dim TG As New Generator
        TG.AddDataWord(BUS.B, &H3, PARITY.BAD, Nothing, "0,0")
        ' &H3 has two ones, so good parity would be 1, and BAD writes 0. Bus B is Streams(1).
        Assert.Equal(Encode("LLLHHH", &H3, 0), Halves(TG.Streams(1), 0, 20))
    End Sub

    <Fact>
    Public Sub FieldAndRawFormsGiveTheSameWordAndFieldsAreChecked()
        Dim TG As New Generator
        ' RT 5, transmit, SA 2, WC 3: &H2800 + &H400 + &H40 + 3 = &H2C43. The raw form of the same
        ' value is marked as a transmit command.
        Assert.Equal("2C43", TG.AddCommandWord(BUS.A, 5, DIRECTION.TRANSMIT, 2, 3, PARITY.NONE, Nothing, "0,0").Text)
        Assert.Equal(MARKER_TYPE.TX_COMMAND_WORD, TG.AddCommandWord(BUS.A, &H2C43, PARITY.NONE, Nothing, "1,0").Type)
        ' A word count of 32 does not fit in five bits and is encoded as 0, giving &H2C40.
        Assert.Equal("2C40", TG.AddCommandWord(BUS.A, 5, DIRECTION.TRANSMIT, 2, 32, PARITY.NONE, Nothing, "2,0").Text)
        ' The status bits are ORed under the RT: &H2800 | &H208 = &H2A08. ToString reads &H200 as
        ' Instrumentation and &H8 as Busy.
        Assert.Equal("2A08", TG.AddStatusWord(BUS.A, 5, &H208, PARITY.NONE, Nothing, "3,0").Text)
        Assert.Equal("Status Word 2A08: RT 5, Instrumentation, Busy", New StatusWord(&H2A08, BUS.A).ToString)

        ' RT 32 does not fit in five bits, and &H800 reaches into the RT field. Both throw, and
        ' the count of 4 shows that neither left a marker.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() TG.AddCommandWord(BUS.A, 32, DIRECTION.RECEIVE, 1, 1, PARITY.NONE, Nothing, "4,0"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() TG.AddStatusWord(BUS.A, 1, &H800, PARITY.NONE, Nothing, "5,0"))
        Assert.Equal(4, TG.Streams(0).Markers.Count)
    End Sub

    <Fact>
    Public Sub PeriodEditsChangeTheGeneratedWordOnly()
        Dim TG As New Generator
        ' GetWordPeriods gives the unedited periods. For a data word the first is the sync's 1.5
        ' µs LOW.
        Dim Plain As PeriodCollection = Generator.GetWordPeriods(New DataWord(&HFFFF, BUS.A))
        ' Each edit is an index, a state letter and a length in µs. Here period 0 is set to 2.0 µs
        ' and period 2 to 0.25 µs.
        Dim Edited As Marker = TG.AddDataWord(BUS.A, &HFFFF, PARITY.NONE, "[0l2.00000,2h0.25000]", "0,0")

        Assert.Equal(SIGNAL_STATE.LOW, Plain(0).Value)
        Assert.Equal(1.5, Plain(0).Length)
        Assert.Equal(2.0, Edited.GetPeriods(0).Length)
        Assert.Equal(0.25, Edited.GetPeriods(2).Length)
        ' Period 0 grows by 0.5 µs and period 2 shrinks by 0.25 µs; the stream advances by the
        ' edited length.
        Assert.Equal(Plain.Length + 0.5 - 0.25, Edited.Length)
        Assert.Equal(Edited.Length, TG.Streams(0).Position)
        ' Edits change lengths but never add or remove periods.
        Assert.Equal(Plain.Count, Edited.GetPeriods.Count)

        ' An unknown state letter and text that is not a bracketed list are both rejected.
        Assert.Throws(Of ArgumentException)(Function() TG.AddDataWord(BUS.A, 0, PARITY.NONE, "[1x0.5]", "1,0"))
        Assert.Throws(Of ArgumentException)(Function() TG.AddDataWord(BUS.A, 0, PARITY.NONE, "junk", "2,0"))
    End Sub

    <Fact>
    Public Sub StateArraySamplesEachStepAndGapsIdleTheBus()
        Dim TG As New Generator
        TG.Streams(0).Periods.Add(SIGNAL_STATE.HIGH, 0.25)
        ' The 1 µs gap idles the bus. The negative gap adds nothing, so the position ends at 0.25
        ' + 1 = 1.25 µs.
        TG.AddGap(BUS.A, 1)
        TG.AddGap(BUS.A, -3)
        TG.Streams(1).Periods.Add(SIGNAL_STATE.LOW, 0.5)
        TG.AddSupersededValidCommand(BUS.B, -0.25)

        Assert.Equal(1.25, TG.Streams(0).Position)
        ' At 0.25 µs steps, 1.25 µs gives 5 samples: the HIGH period and four idle ones.
        Assert.Equal(New SIGNAL_STATE() {SIGNAL_STATE.HIGH, SIGNAL_STATE.IDLE, SIGNAL_STATE.IDLE, SIGNAL_STATE.IDLE, SIGNAL_STATE.IDLE}, TG.Streams(0).GetStateArray(0.25))
        ' At 0.5 µs steps, 1.25 µs gives 3 samples, the last one covering the remaining part step.
        Assert.Equal(3, TG.Streams(0).GetStateArray(0.5).Length)
        Assert.Equal(1.0, TG.Streams(1).Position)
        Assert.Equal(1, TG.CyclePeriod)
        TG.CyclePeriod = 3
        ' CyclePeriod starts at 1, and Reset puts it back to 1 after it was set to 3.
        TG.Reset()
        Assert.Equal(1, TG.CyclePeriod)
    End Sub

    <Fact>
    Public Sub GetMarkersTakesMarkersStartingInTheRangeInOrder()
        Dim TG As New Generator
        ' Markers.Add takes start, length, type, text and tag. This time marker has zero length at
        ' 0 µs.
        Dim Time As Marker = TG.Streams(0).Markers.Add(0, 0, MARKER_TYPE.TIME, "Start", "0,0")
        Dim First As Marker = TG.AddCommandWord(BUS.A, &H842, PARITY.NONE, Nothing, "1,0")
        Dim Second As Marker = TG.AddDataWord(BUS.A, 0, PARITY.NONE, Nothing, "2,0")

        ' Both markers starting at 0 are returned, in the order they were added.
        Dim AtZero As MarkerCollection = TG.Streams(0).Markers.GetMarkers(0, 0)
        Assert.Equal(2, AtZero.Count)
        Assert.Same(Time, AtZero.Marker(0))
        Assert.Same(First, AtZero.Marker(1))
        ' The data word starts at 20 µs, right after the 20 µs command word, so a range ending at
        ' 20 includes it. The command word at 0 lies before 0.5 and is left out.
        Assert.Equal(1, TG.Streams(0).Markers.GetMarkers(0.5, 20).Count)
        Assert.Same(Second, TG.Streams(0).Markers.GetMarkers(0.5, 20).Marker(0))

        Second.Selected = True
        TG.ClearMarkerSelection()
        Assert.False(Second.Selected)
    End Sub

    <Fact>
    Public Sub AWordHasAsManyPeriodsWithBadParityAsWithGood()
        ' Bad parity changes only the parity bit, and the word keeps the same number of periods.
        Assert.Equal(Generator.GetWordPeriods(New DataWord(&H1234, BUS.A)).Count, Generator.GetWordPeriods(New DataWord(&H1234, BUS.A, PARITY.BAD)).Count)
    End Sub

End Class
