' Turns the script text in txtScript into bus traffic for the two streams of _TG, one line at a
' time, and then shows the result on the form. ProcessGenBitStreamThread splits each line into
' tokens and calls the matching _TG or stream method at the current position. It records in
' _LineMap the item that each script line produced. PadBus keeps the two streams the same length
' when the bus changes and again after parsing, and SetTime then places the time cursor inside
' that length. RemoveTrailingComment tidies each line before it is split, and runtime conversion
' failures are counted as errors rather than stopping the run.
Imports BririLin.[Global]
Imports Zeus_Hardware
Imports Raldemex.Interface.Databus.Traffic
Imports Raldemex.Interface.Databus.Traffic.M1553

Partial Public Class Script
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds _TG from the script on every call. Any statement that fails, such as a token that
    ''' is not valid hex or a number outside the Byte range, jumps to Exception. That handler counts
    ''' one error and resumes at the following statement, so one bad line does not stop the rest of
    ''' the script. Lines whose first word is unknown are counted separately, in
    ''' InvalidCommandCount.
    ''' </summary>
    Private Sub ProcessGenBitStreamThread()

        Dim WordValue As Integer
        Dim TokenIndex As Integer
        Dim CurrentBus As M1553.BUS
        Dim WordBus As M1553.BUS
        Dim Cmd() As String
        Dim State As SIGNAL_STATE
        Dim ErrorCount As Integer
        Dim InvalidCommandCount As Integer
        Dim LineOffset As Integer
        Dim Repeat As Integer
        Dim LineNumber As Integer
        Dim RepeatCount As Integer
        Dim MessageMarker As Marker
        Dim TimeMarker As Marker
        Dim WordParity As PARITY
        ' Pos is the traffic time at the start of the line holding the caret, taken as the later
        ' of the two stream positions. It is not reset on a restart, so if the loop never reaches
        ' that line, Pos keeps its earlier value, which is 0 on the first pass.
        Dim Pos As Double

        Dim V As Double
        Dim Values() As String

        On Error GoTo Exception

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

' If _RestartGen is set while lines are being parsed, control jumps back here and the whole script
' is parsed again.
RestartGen:

        ' A restarted generation reads the text from its start again, with no counts kept from
        ' the pass it replaces.
        LineOffset = 0
        ErrorCount = 0
        InvalidCommandCount = 0
        CurrentBus = M1553.BUS.A
        ' The caret line less one is compared with the zero-based loop index n to decide where Pos
        ' is captured.
        LineNumber = GetTextBoxCurrentLine(txtScript) - 1

        ' Clearing and resetting _TG and zeroing _TGLength before parsing means each run builds
        ' traffic only from the current text.
        _TG.Clear()
        _TGLength = 0

        _TG.Reset()

        _Loading = LOADING_OBJECT.SCRIPT

        picBus.Invalidate()
        System.Windows.Forms.Application.DoEvents()

        ' _LineMap is indexed by script line, and each command that generates something stores the
        ' returned item at its own line index.
        InitialiseLineMap()

        _RestartGen = False

        _ProcessGen = True

        ' The lines and the text are read once, so both the loop and the offset tracking below
        ' work on the same text for the whole pass.
        Dim Lines() As String = txtScript.Lines
        Dim Text As String = txtScript.Text

        For n As Integer = 0 To Lines.Length - 1

            If _RestartGen Then
                GoTo RestartGen
            End If

            If LineNumber = n Then
                Pos = Math.Max(_TG.Streams(0).Position, _TG.Streams(1).Position)
            End If

            Dim ErrorText As String = Nothing
            ' Each word starts with good parity; a "p" token sets bad parity for its own line.
            WordParity = PARITY.NONE

            Dim LineText As String = Lines(n).Trim

            ' Empty lines and lines starting with ";" are not parsed, but they still pass through
            ' NextLine.
            If LineText = "" OrElse LineText(0) = ";" Then
                GoTo NextLine
            End If

            While InStr(LineText, "  ") <> 0
                LineText = LineText.Replace("  ", " ")
            End While

            RemoveTrailingComment(LineText)

            ' Tokens are lowercased, so keywords, bus letters and hex digits match in any case.
            ' Any error text taken from a token is lowercase too. The msg and tm commands take
            ' their text from LineText instead, which keeps its case.
            Cmd = LineText.ToLower.Split(CType(" ", Char))

            Select Case Cmd(0).Trim
                Case "cyclecount", "cc"

                    ' The value passes through CInt and then CByte, so "cc 300" or a negative
                    ' value raises an overflow that the handler counts, and CycleCount keeps its
                    ' old value. A token that Val cannot read gives 0.
                    If Cmd.Length > 1 Then
                        V = CInt(Val(Cmd(1)))
                        _TG.CycleCount = CByte(V)
                    Else
                        ErrorCount += 1
                    End If

                Case "cycleperiod", "cp"

                    ' Val reads only the leading number, so "cp 250us" gives 250. CInt rounds any
                    ' fraction to the nearest integer, with halves going to the even neighbour.
                    If Cmd.Length > 1 Then
                        V = Val(Cmd(1))
                        _TG.CyclePeriod = CInt(V)
                    Else
                        ErrorCount += 1
                    End If

                Case "bus"

                    ' An unknown letter counts an error and keeps the old bus, but PadBus still
                    ' runs. Both streams therefore line up at the switch: if A is at 120 and B at
                    ' 80 when "bus b" is read, B is first padded to 120.
                    If Cmd.Length > 1 Then
                        Select Case Cmd(1)
                            Case "a"
                                CurrentBus = M1553.BUS.A
                            Case "b"
                                CurrentBus = M1553.BUS.B
                            Case Else
                                ErrorCount += 1
                        End Select
                        PadBus()
                    Else
                        ErrorCount += 1
                    End If

                Case "cw"

                    If Cmd.Length > 1 Then

                        TokenIndex = 1

                        ' An optional "a" or "b" selects the bus for this word only. TokenIndex
                        ' then points at the next unread token.
                        Select Case Cmd(TokenIndex)
                            Case "a"
                                WordBus = M1553.BUS.A
                                TokenIndex = TokenIndex + 1
                            Case "b"
                                WordBus = M1553.BUS.B
                                TokenIndex = TokenIndex + 1
                            Case Else
                                WordBus = CurrentBus
                        End Select

                        ' With no token left after the optional bus letter, the line adds no word
                        ' and counts an error.
                        If Cmd.Length > TokenIndex Then

                            ' "/" is accepted as the field separator and is turned into "\", so
                            ' "cw 5/t/1/2" and "cw 5\t\1\2" both split into the fields 5, t, 1 and
                            ' 2.
                            Cmd(TokenIndex) = Cmd(TokenIndex).Replace("/", "\")

                            If InStr(Cmd(TokenIndex), "\") <> 0 Then

                                Values = Cmd(TokenIndex).Split(CType("\", Char))
                                TokenIndex = TokenIndex + 1
                                ' At least four fields are needed. With fewer, no word is added
                                ' and an error is counted. Fields beyond the fourth are ignored.
                                If Values.Length > 3 Then

                                    ' The token after the value sets bad parity if it starts with
                                    ' "p"; otherwise it becomes the error text. A further token
                                    ' then replaces the error text. So "cw 5/t/1/2 p sync" gives
                                    ' bad parity with "sync", and "cw 5/t/1/2 sync" gives good
                                    ' parity with "sync". Any later tokens are ignored.
                                    If Cmd.Length > TokenIndex Then
                                        WordParity = PARITY.NONE
                                        Select Case Mid(Cmd(TokenIndex), 1, 1)
                                            Case "p"
                                                WordParity = PARITY.BAD
                                            Case Else
                                                ErrorText = Cmd(TokenIndex)
                                        End Select
                                        TokenIndex = TokenIndex + 1
                                        If Cmd.Length > TokenIndex Then
                                            ErrorText = Cmd(TokenIndex)
                                        End If
                                    End If

                                    ' The second field picks the direction from t, tx or transmit,
                                    ' or from r, rx or receive. The other three fields are
                                    ' converted to Byte, so a field that is not a number or lies
                                    ' outside 0 to 255 raises an error that the handler counts.
                                    Select Case Values(1).ToLower
                                        Case "t", "tx", "transmit"
                                            ' The last argument tags the word with the line index
                                            ' and the character offset where the line starts, for
                                            ' example "3,27".
                                            _LineMap(n) = _TG.AddCommandWord(WordBus, CType(Values(0), Byte), DIRECTION.TRANSMIT, CType(Values(2), Byte), CType(Values(3), Byte), WordParity, ErrorText, CStr(n) & "," & CStr(LineOffset))
                                        Case "r", "rx", "receive"
                                            _LineMap(n) = _TG.AddCommandWord(WordBus, CType(Values(0), Byte), DIRECTION.RECEIVE, CType(Values(2), Byte), CType(Values(3), Byte), WordParity, ErrorText, CStr(n) & "," & CStr(LineOffset))
                                        Case Else
                                            ErrorCount += 1
                                    End Select
                                Else
                                    ErrorCount += 1
                                End If

                            Else

                                ' Without a separator, the token is the whole word in hex, so
                                ' "0c22" gives 3106.
                                WordValue = CInt("&H" & Cmd(TokenIndex))
                                TokenIndex = TokenIndex + 1
                                If Cmd.Length > TokenIndex Then
                                    WordParity = PARITY.NONE
                                    Select Case Mid(Cmd(TokenIndex), 1, 1)
                                        Case "p"
                                            WordParity = PARITY.BAD
                                        Case Else
                                            ErrorText = Cmd(TokenIndex)
                                    End Select
                                    TokenIndex = TokenIndex + 1
                                    If Cmd.Length > TokenIndex Then
                                        ErrorText = Cmd(TokenIndex)
                                    End If
                                End If
                                _LineMap(n) = _TG.AddCommandWord(WordBus, WordValue, WordParity, ErrorText, CStr(n) & "," & CStr(LineOffset))

                            End If

                        Else
                            ErrorCount += 1
                        End If

                    Else
                        ErrorCount += 1
                    End If

                Case "dw"

                    If Cmd.Length > 1 Then

                        TokenIndex = 1
                        Select Case Cmd(TokenIndex)
                            Case "a"
                                WordBus = M1553.BUS.A
                                TokenIndex = TokenIndex + 1
                            Case "b"
                                WordBus = M1553.BUS.B
                                TokenIndex = TokenIndex + 1
                            Case Else
                                WordBus = CurrentBus
                        End Select

                        If Cmd.Length > TokenIndex Then

                            ' Data words take the form dw [a|b] hex [p] [xN] [text]. Parity must
                            ' come before the repeat token: in "dw 1234 x3 p", the "p" is read as
                            ' error text and parity stays good.
                            WordValue = CInt("&H" & Cmd(TokenIndex))
                            TokenIndex = TokenIndex + 1
                            WordParity = PARITY.NONE
                            RepeatCount = 1
                            If Cmd.Length > TokenIndex Then
                                Select Case Mid(Cmd(TokenIndex), 1, 1)
                                    Case "p"
                                        WordParity = PARITY.BAD
                                        TokenIndex = TokenIndex + 1
                                        If Cmd.Length > TokenIndex Then
                                            Select Case Mid(Cmd(TokenIndex), 1, 1)
                                                Case "x"
                                                    ' The count is read from the second character on, so
                                                    ' "x5" gives 5. A count that is not numeric gives 0,
                                                    ' and then the loop below adds no word.
                                                    RepeatCount = CInt(Val(Mid(Cmd(TokenIndex), 2)))
                                                    TokenIndex = TokenIndex + 1
                                                    If Cmd.Length > TokenIndex Then
                                                        ErrorText = Cmd(TokenIndex)
                                                    End If
                                                Case Else
                                                    ErrorText = Cmd(TokenIndex)
                                            End Select
                                        End If
                                    Case "x"
                                        RepeatCount = CInt(Val(Mid(Cmd(TokenIndex), 2)))
                                        TokenIndex = TokenIndex + 1
                                        If Cmd.Length > TokenIndex Then
                                            ErrorText = Cmd(TokenIndex)
                                        End If
                                    Case Else
                                        ErrorText = Cmd(TokenIndex)
                                End Select
                            End If

                            ' The repeat count is capped at 40, so "dw ffff x50" adds 40 identical
                            ' words, and _LineMap(n) keeps the result of the last one.
                            If RepeatCount > 40 Then
                                RepeatCount = 40
                            End If

                            For Repeat = 1 To RepeatCount
                                _LineMap(n) = _TG.AddDataWord(WordBus, WordValue, WordParity, ErrorText, CStr(n) & "," & CStr(LineOffset))
                            Next

                        Else
                            ErrorCount += 1
                        End If

                    Else
                        ErrorCount += 1
                    End If

                Case "sw"

                    If Cmd.Length > 1 Then

                        TokenIndex = 1
                        Select Case Cmd(TokenIndex)
                            Case "a"
                                WordBus = M1553.BUS.A
                                TokenIndex = TokenIndex + 1
                            Case "b"
                                WordBus = M1553.BUS.B
                                TokenIndex = TokenIndex + 1
                            Case Else
                                WordBus = CurrentBus
                        End Select

                        If Cmd.Length > TokenIndex Then

                            Cmd(TokenIndex) = Cmd(TokenIndex).Replace("/", "\")

                            If InStr(Cmd(TokenIndex), "\") <> 0 Then

                                ' In the slash form, the first field is converted to Byte and the
                                ' second is read as hex. For example, "sw 5\800" passes 5 and 2048
                                ' to AddStatusWord.
                                Values = Cmd(TokenIndex).Split(CType("\", Char))
                                TokenIndex = TokenIndex + 1
                                If Cmd.Length > TokenIndex Then
                                    WordParity = PARITY.NONE
                                    Select Case Mid(Cmd(TokenIndex), 1, 1)
                                        Case "p"
                                            WordParity = PARITY.BAD
                                        Case Else
                                            ErrorText = Cmd(TokenIndex)
                                    End Select
                                    TokenIndex = TokenIndex + 1
                                    If Cmd.Length > TokenIndex Then
                                        ErrorText = Cmd(TokenIndex)
                                    End If
                                End If

                                _LineMap(n) = _TG.AddStatusWord(WordBus, CType(Values(0), Byte), CInt("&H" & Values(1)), WordParity, ErrorText, CStr(n) & "," & CStr(LineOffset))

                            Else

                                WordValue = CInt("&H" & Cmd(TokenIndex))
                                TokenIndex = TokenIndex + 1
                                If Cmd.Length > TokenIndex Then
                                    WordParity = PARITY.NONE
                                    Select Case Mid(Cmd(TokenIndex), 1, 1)
                                        Case "p"
                                            WordParity = PARITY.BAD
                                        Case Else
                                            ErrorText = Cmd(TokenIndex)
                                    End Select
                                    TokenIndex = TokenIndex + 1
                                    If Cmd.Length > TokenIndex Then
                                        ErrorText = Cmd(TokenIndex)
                                    End If
                                End If
                                _LineMap(n) = _TG.AddStatusWord(WordBus, WordValue, WordParity, ErrorText, CStr(n) & "," & CStr(LineOffset))

                            End If

                        Else
                            ErrorCount += 1
                        End If

                    Else
                        ErrorCount += 1
                    End If

                Case "set", "s"

                    ' A set line needs a length and a state, as in set [a|b] length state. With a
                    ' bus letter, "set a 2" has three tokens but no state, so nothing is added and
                    ' no error is counted.
                    If Cmd.Length > 2 Then

                        TokenIndex = 1
                        Select Case Cmd(TokenIndex)
                            Case "a"
                                WordBus = M1553.BUS.A
                                TokenIndex = TokenIndex + 1
                            Case "b"
                                WordBus = M1553.BUS.B
                                TokenIndex = TokenIndex + 1
                            Case Else
                                WordBus = CurrentBus
                        End Select

                        If Cmd.Length > TokenIndex Then

                            V = Val(Cmd(TokenIndex))
                            ' Only lengths above 3 are rejected. A token that is not numeric gives
                            ' 0, which passes this check.
                            If V <= 3 Then

                                TokenIndex = TokenIndex + 1
                                If Cmd.Length > TokenIndex Then

                                    ' Any state word other than the high and low spellings gives
                                    ' IDLE.
                                    Select Case Cmd(TokenIndex)
                                        Case "h", "hi", "high"
                                            State = SIGNAL_STATE.HIGH
                                        Case "l", "lo", "low"
                                            State = SIGNAL_STATE.LOW
                                        Case Else
                                            State = SIGNAL_STATE.IDLE
                                    End Select

                                    ' The period is added directly to the chosen stream's Periods,
                                    ' not through a _TG helper, and the bus value is used as the
                                    ' stream index.
                                    _TG.Streams(CInt(WordBus)).Periods.Add(State, V)

                                End If
                            Else
                                ErrorCount += 1
                            End If
                        Else
                            ErrorCount += 1
                        End If
                    Else
                        ErrorCount += 1
                    End If

                Case "gap", "g"

                    ' The gap always goes on the current bus. Unlike the word commands, there is
                    ' no a or b override.
                    If Cmd.Length > 1 Then
                        V = Val(Cmd(1))
                        _TG.AddGap(CurrentBus, V)
                    Else
                        ErrorCount += 1
                    End If

                Case "img", "i"

                    ' A value given here is stored in _TG.IMG and stays there, while a bare "img"
                    ' leaves _TG.IMG unchanged. AddIMG runs in both cases.
                    If Cmd.Length > 1 Then
                        _TG.IMG = Val(Cmd(1))
                    End If
                    _TG.AddIMG(CurrentBus)

                Case "resp", "res", "r"

                    ' A value given here is stored in _TG.ResponseTime and stays there, while a
                    ' bare "resp" leaves it unchanged. AddResponseTime runs in both cases.
                    If Cmd.Length > 1 Then
                        _TG.ResponseTime = Val(Cmd(1))
                    End If
                    _TG.AddResponseTime(CurrentBus)

                Case "svc"

                    ' svc switches the current bus before adding, and the switch lasts: on bus A,
                    ' "svc 4" adds on bus B and later lines also go to B. Unlike "bus", it does
                    ' not call PadBus.
                    If Cmd.Length > 1 Then
                        V = Val(Cmd(1))
                        If CurrentBus = M1553.BUS.A Then
                            CurrentBus = M1553.BUS.B
                        Else
                            CurrentBus = M1553.BUS.A
                        End If
                        _TG.AddSupersededValidCommand(CurrentBus, V)
                    Else
                        ErrorCount += 1
                    End If

                Case "msg"

                    If Cmd.Length > 1 Then
                        ' The marker starts with zero length at the current position on the
                        ' current bus. Its text is the rest of the line after the first space, in
                        ' its original case and without the trailing comment. MessageMarker keeps
                        ' this marker for the next eom.
                        MessageMarker = _TG.Streams(CInt(CurrentBus)).Markers.Add(_TG.Streams(CInt(CurrentBus)).Position, 0, MARKER_TYPE.MESSAGE, Mid(LineText, InStr(LineText, " ") + 1), CStr(n) & "," & CStr(LineOffset))
                        _LineMap(n) = MessageMarker
                    Else
                        ErrorCount += 1
                    End If

                ' This closes the most recent msg marker at the current position and classifies it
                ' by the first transmit or receive command word marker inside its span. A transmit
                ' command first gives RT to BC. A receive command immediately followed by a transmit
                ' command gives RT to RT, and any other receive command gives BC to RT. If neither
                ' is found, the marker stays a MESSAGE. With no earlier msg, MessageMarker is
                ' Nothing and the handler counts an error.
                Case "eom"

                    ' Both the length and the search for command word markers use the stream of
                    ' the bus that is current when eom is read.
                    MessageMarker.Length = _TG.Streams(CInt(CurrentBus)).Position - MessageMarker.Start
                    Dim MessageMarkers As MarkerCollection = _TG.Streams(CInt(CurrentBus)).Markers.GetMarkers(MessageMarker.Start, MessageMarker.End)
                    For TokenIndex = 0 To MessageMarkers.Count - 1
                        Select Case MessageMarkers.Marker(TokenIndex).Type
                            Case MARKER_TYPE.TX_COMMAND_WORD
                                MessageMarker.Type = MARKER_TYPE.MESSAGE_RT2BC
                                Exit For
                            Case MARKER_TYPE.RX_COMMAND_WORD
                                If TokenIndex + 1 < MessageMarkers.Count AndAlso MessageMarkers.Marker(TokenIndex + 1).Type = MARKER_TYPE.TX_COMMAND_WORD Then
                                    MessageMarker.Type = MARKER_TYPE.MESSAGE_RT2RT
                                Else
                                    MessageMarker.Type = MARKER_TYPE.MESSAGE_BC2RT
                                End If
                                Exit For
                        End Select
                    Next

                Case "tm"

                    'tm t|m|b message

                    If Cmd.Length > 1 Then
                        ' For "tm t Frame 1" the first space is at position 3, so Mid from 6 gives
                        ' "Frame 1", dropping the letter and the space after it. Only a lone t, b
                        ' or m matches. Any other first word, such as "top", keeps the full text
                        ' after "tm " and the subtype the marker was created with.
                        TimeMarker = _TG.Streams(CInt(CurrentBus)).Markers.Add(_TG.Streams(CInt(CurrentBus)).Position, 0, MARKER_TYPE.TIME, Mid(LineText, InStr(LineText, " ") + 1), CStr(n) & "," & CStr(LineOffset))
                        Select Case Cmd(1).ToUpper
                            Case "T"
                                TimeMarker.SubType = MARKER_SUBTYPE.TOP
                                TimeMarker.Text = Mid(LineText, InStr(LineText, " ") + 3)
                            Case "B"
                                TimeMarker.SubType = MARKER_SUBTYPE.BOTTOM
                                TimeMarker.Text = Mid(LineText, InStr(LineText, " ") + 3)
                            Case "M"
                                TimeMarker.SubType = MARKER_SUBTYPE.MIDDLE
                                TimeMarker.Text = Mid(LineText, InStr(LineText, " ") + 3)
                        End Select
                    Else
                        ' A bare "tm" still adds a time marker at the current position, with empty
                        ' text.
                        TimeMarker = _TG.Streams(CInt(CurrentBus)).Markers.Add(_TG.Streams(CInt(CurrentBus)).Position, 0, MARKER_TYPE.TIME, "", CStr(n) & "," & CStr(LineOffset))
                    End If

                Case "end"

                    ' Lines after "end" are not parsed, so this pass sets no _LineMap entries for
                    ' them.
                    Exit For

                Case Else

                    ' Unknown commands add nothing to the traffic and are reported apart from the
                    ' error count.
                    InvalidCommandCount += 1

            End Select

NextLine:

            ' This is a running character offset of each line's start in the text: the next line
            ' starts after this line's line feed, whether the line ends in CR LF or LF alone. For
            ' example, after "cc 2" and CR LF the next line starts at offset 6. Blank and comment
            ' lines still pass through here, so the offset stays aligned.
            LineOffset = Text.IndexOf(vbLf, LineOffset) + 1

            ' Only the current bus stream is checked against MaxLength. Once it is exceeded, the
            ' user is told and parsing stops, leaving the remaining lines out.
            If _TG.Streams(CInt(CurrentBus)).Position > _TG.Streams(CInt(CurrentBus)).MaxLength Then
                MsgBox("A maximum of 2 seconds worth of traffic data can be defined in any cycle. The current script exceeds this maximum and some script entries will be ignored.", CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgBoxStyle), "Maximum Traffic Length Exceeded")
                Exit For
            End If

        Next

        _ProcessGen = False

        ' Padding after the last line makes the two streams end together and sets _TGLength, which
        ' SetTime uses to clamp Pos.
        PadBus()

        SetTime(Pos)

        btnMoveNextWord.Enabled = False
        btnMovePreviousWord.Enabled = False
        btnMoveNextMessage.Enabled = False
        btnMovePreviousMessage.Enabled = False

        RedrawTraffic(False)

        If ErrorCount = 0 Then
            stbPreview.Panels(2).Text = "No Errors"
        Else
            stbPreview.Panels(2).Text = CStr(ErrorCount) & " Errors"
        End If

        If InvalidCommandCount = 0 Then
            stbPreview.Panels(1).Text = "No Invalid Commands"
        Else
            stbPreview.Panels(1).Text = CStr(InvalidCommandCount) & " Invalid Commands"
        End If

        ' AutoRun starts the traffic once and is then cleared, so the next generation does not
        ' start it again.
        If AutoRun Then
            TrafficStart()
            AutoRun = False
        End If

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        ' Returning here keeps normal completion from falling through into the Exception label.
        Return

Exception:

        ErrorCount += 1

        ' Resume Next continues with the statement after the one that failed, inside the same
        ' branch, so a single line can add more than one error.
        Resume Next

    End Sub

    ''' <summary>
    ''' Clamps the time to the range 0 to _TGLength. With _TGLength at 500, a time of 620 gives 500
    ''' and a time of -3 gives 0, and the label then reads "500.000µs of 500.000µs".
    ''' </summary>
    Private Sub SetTime(ByVal Time As Double)

        If Time < 0.0 Then Time = 0.0
        If Time > _TGLength Then Time = _TGLength

        _Time = Time

        picBus.Invalidate()
        lblTime.Text = Format(_Time, "0.000") & "µs of " & Format(_TGLength, "0.000") & "µs"

    End Sub

    ''' <summary>
    ''' Adds idle time to the shorter stream so the two streams end at the same position, then sets
    ''' _TGLength from stream 0. As the gap calls show, bus A is Streams(0) here and bus B is
    ''' Streams(1). For example, with A at 120 and B at 80, B gets 40 more.
    ''' </summary>
    Private Sub PadBus()

        Dim LastPeriod As Period

        ' When the streams already end together, nothing is padded and only the length is
        ' recorded.
        If _TG.Streams(0).Position = _TG.Streams(1).Position Then
            _TGLength = _TG.Streams(0).Position
            Return
        End If

        If _TG.Streams(0).Position > _TG.Streams(1).Position Then
            ' If the shorter stream already ends in an IDLE period, that period is lengthened
            ' rather than a new gap being added, so adjacent idle periods merge.
            If _TG.Streams(1).Periods.Count > 0 AndAlso _TG.Streams(1).Periods(_TG.Streams(1).Periods.Count - 1).Value = SIGNAL_STATE.IDLE Then
                LastPeriod = _TG.Streams(1).Periods(_TG.Streams(1).Periods.Count - 1)
                LastPeriod.Length = LastPeriod.Length + (_TG.Streams(0).Position - _TG.Streams(1).Position)
            Else
                _TG.AddGap(M1553.BUS.B, _TG.Streams(0).Position - _TG.Streams(1).Position)
            End If
        Else
            If _TG.Streams(0).Periods.Count > 0 AndAlso _TG.Streams(0).Periods(_TG.Streams(0).Periods.Count - 1).Value = SIGNAL_STATE.IDLE Then
                LastPeriod = _TG.Streams(0).Periods(_TG.Streams(0).Periods.Count - 1)
                LastPeriod.Length = LastPeriod.Length + (_TG.Streams(1).Position - _TG.Streams(0).Position)
            Else
                _TG.AddGap(M1553.BUS.A, _TG.Streams(1).Position - _TG.Streams(0).Position)
            End If
        End If

        _TGLength = _TG.Streams(0).Position

    End Sub

    ''' <summary>
    ''' cmd is passed ByRef, so the caller's line is changed in place: "gap&lt;tab&gt;4  ; pause"
    ''' becomes "gap 4". Everything after the first ";" is dropped, including a ";" inside msg or tm
    ''' text.
    ''' </summary>
    Private Sub RemoveTrailingComment(ByRef cmd As String)

        cmd = cmd.Replace(vbTab, " ")

        If InStr(cmd, ";") > 0 Then
            cmd = Mid(cmd, 1, InStr(cmd, ";") - 1)
        End If

        Do While InStr(cmd, "  ") > 0
            cmd = cmd.Replace("  ", " ")
        Loop

        cmd = cmd.Trim

    End Sub

End Class
