Imports BririLin.[Global]
Imports Zeus_Hardware
Imports Raldemex.Interface.Databus.Traffic
Imports Raldemex.Interface.Databus.Traffic.M1553

Partial Public Class Script
    Inherits System.Windows.Forms.Form

    Private Sub ProcessGenBitStreamThread()

        Dim Address As Integer
        Dim AddressLength As Integer
        Dim CurrentBus As M1553.BUS
        Dim WordBus As M1553.BUS
        Dim Cmd() As String
        Dim DecodeMode As Integer
        Dim ErrorCount As Integer
        Dim InvalidCommandCount As Integer
        Dim ItmProtocol As Integer
        Dim LineAddress As Integer
        Dim LineNumber As Integer
        Dim RepeatCount As Integer
        Dim m As Marker
        Dim TimeMarker As Marker
        Dim WordParity As PARITY
        Dim Pos As Double

        Dim V As Double
        Dim Values() As String

        ' Any runtime error in the parse, such as a bad hex field or a CByte overflow, jumps to
        ' the handler below. The handler counts one error and resumes at the statement after the
        ' one that failed, so a bad line never stops the rebuild.
        On Error GoTo Exception

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

RestartGen:

        ' A restarted generation reads the text from its start again, with no counts kept from
        ' the pass it replaces.
        ItmProtocol = 0
        ErrorCount = 0
        InvalidCommandCount = 0
        CurrentBus = CType(0, M1553.BUS)
        LineNumber = GetTextBoxCurrentLine(txtScript) - 1

        ' The generator is emptied and its length zeroed so that a rebuild starts from nothing.
        _TG.Clear()
        _TGLength = 0

        _TG.Reset()

        _Loading = LOADING_OBJECT.SCRIPT

        ' The empty view is repainted and pending messages are handled before the parse runs.
        picBus.Invalidate()
        System.Windows.Forms.Application.DoEvents()

        ' _LineMap(n) is written for every line index, so the map must cover all script lines
        ' before the loop starts.
        InitialiseLineMap()

        _RestartGen = False

        _ProcessGen = True

        Dim Lines() As String = txtScript.Lines
        Dim Text As String = txtScript.Text

        For n As Integer = 0 To Lines.Length - 1

            ' This is checked before every line, so a restart request throws away the partial
            ' output and rebuilds from the first line.
            If _RestartGen Then
                GoTo RestartGen
            End If

            ' The caret line's index is zero-based here to match n. Taking the later of the two
            ' stream positions gives the time at which that line begins.
            If LineNumber = n Then
                Pos = Math.Max(_TG.Streams(0).Position, _TG.Streams(1).Position)
            End If

            Dim ItmError As String = Nothing
            ' Each word starts with good parity; a "p" token sets bad parity for its own line.
            WordParity = CType(0, PARITY)

            Dim ItmData As String = Lines(n).Trim

            If ItmData = "" OrElse ItmData(0) = ";" Then
                GoTo NextLine
            End If

            ' Runs of spaces are collapsed so that Split yields no empty tokens.
            While InStr(ItmData, "  ") <> 0
                ItmData = ItmData.Replace("  ", " ")
            End While

            RemoveTrailingComment(ItmData)

            ' Tokens are lowercased, so commands and bus letters match in any case. The ToUpper
            ' subtype test further down still works on these tokens.
            Cmd = ItmData.ToLower.Split(CType(" ", Char))

            Select Case Cmd(0).Trim
                Case "cyclecount", "cc"

                    If Cmd.Length > 1 Then
                        ' CByte raises an error above 255, and the handler counts it. Non-numeric
                        ' text reads as 0.
                        V = CInt(Val(Cmd(1)))
                        _TG.CycleCount = CByte(V)
                    Else
                        ErrorCount += 1
                    End If

                Case "cycleperiod", "cp"

                    If Cmd.Length > 1 Then
                        V = Val(Cmd(1))
                        _TG.CyclePeriod = CInt(V)
                    Else
                        ErrorCount += 1
                    End If

                Case "bus"

                    If Cmd.Length > 1 Then
                        Select Case Cmd(1)
                            Case "a"
                                CurrentBus = CType(0, M1553.BUS)
                            Case "b"
                                CurrentBus = CType(1, M1553.BUS)
                            Case Else
                                ErrorCount += 1
                        End Select
                        ' The streams are padded so the words on the newly selected bus cannot
                        ' start before the other bus's traffic ends.
                        PadBus()
                    Else
                        ErrorCount += 1
                    End If

                Case "cw"

                    If Cmd.Length > 1 Then

                        AddressLength = 1

                        ' An optional "a" or "b" selects the bus for this word only. AddressLength
                        ' then points at the next unread token.
                        Select Case Cmd(AddressLength)
                            Case "a"
                                WordBus = CType(0, M1553.BUS)
                                AddressLength = AddressLength + 1
                            Case "b"
                                WordBus = CType(1, M1553.BUS)
                                AddressLength = AddressLength + 1
                            Case Else
                                WordBus = CurrentBus
                        End Select

                        If Cmd.Length > AddressLength Then

                            ' Both / and \ are accepted as field separators. For example, "cw
                            ' 5/t/3/2" gives the fields 5, t, 3 and 2, with the numeric fields
                            ' read as decimal bytes. A token with no separator is read as a hex
                            ' word, so "2c43" becomes &H2C43.
                            Cmd(AddressLength) = Cmd(AddressLength).Replace("/", "\")

                            If InStr(Cmd(AddressLength), "\") <> 0 Then

                                Values = Cmd(AddressLength).Split(CType("\", Char))
                                AddressLength = AddressLength + 1
                                ' At least four fields are needed. Any fields after the fourth are
                                ' ignored.
                                If Values.Length > 3 Then

                                    If Cmd.Length > AddressLength Then
                                        WordParity = CType(0, PARITY)
                                        ' A trailing token starting with "p" sets parity. Any
                                        ' other token is passed on as the error text, and a
                                        ' further token replaces it.
                                        Select Case Mid(Cmd(AddressLength), 1, 1)
                                            Case "p"
                                                WordParity = CType(1, PARITY)
                                            Case Else
                                                ItmError = Cmd(AddressLength)
                                        End Select
                                        AddressLength = AddressLength + 1
                                        If Cmd.Length > AddressLength Then
                                            ItmError = Cmd(AddressLength)
                                        End If
                                    End If

                                    Select Case Values(1).ToLower
                                        Case "t", "tx", "transmit"
                                            ' The tag passed to the generator is "line
                                            ' index,character offset", for example "3,41". It ties
                                            ' each generated word back to its script line.
                                            _LineMap(n) = _TG.AddCommandWord(WordBus, CType(Values(0), Byte), CType(1, DIRECTION), CType(Values(2), Byte), CType(Values(3), Byte), WordParity, ItmError, CStr(n) & "," & CStr(ItmProtocol))
                                        Case "r", "rx", "receive"
                                            _LineMap(n) = _TG.AddCommandWord(WordBus, CType(Values(0), Byte), CType(0, DIRECTION), CType(Values(2), Byte), CType(Values(3), Byte), WordParity, ItmError, CStr(n) & "," & CStr(ItmProtocol))
                                        Case Else
                                            ErrorCount += 1
                                    End Select
                                Else
                                    ErrorCount += 1
                                End If

                            Else

                                Address = CInt("&H" & Cmd(AddressLength))
                                AddressLength = AddressLength + 1
                                If Cmd.Length > AddressLength Then
                                    WordParity = CType(0, PARITY)
                                    Select Case Mid(Cmd(AddressLength), 1, 1)
                                        Case "p"
                                            WordParity = CType(1, PARITY)
                                        Case Else
                                            ItmError = Cmd(AddressLength)
                                    End Select
                                    AddressLength = AddressLength + 1
                                    If Cmd.Length > AddressLength Then
                                        ItmError = Cmd(AddressLength)
                                    End If
                                End If
                                _LineMap(n) = _TG.AddCommandWord(WordBus, Address, WordParity, ItmError, CStr(n) & "," & CStr(ItmProtocol))

                            End If

                        Else
                            ErrorCount += 1
                        End If

                    Else
                        ErrorCount += 1
                    End If

                Case "dw"

                    If Cmd.Length > 1 Then

                        AddressLength = 1
                        Select Case Cmd(AddressLength)
                            Case "a"
                                WordBus = CType(0, M1553.BUS)
                                AddressLength = AddressLength + 1
                            Case "b"
                                WordBus = CType(1, M1553.BUS)
                                AddressLength = AddressLength + 1
                            Case Else
                                WordBus = CurrentBus
                        End Select

                        If Cmd.Length > AddressLength Then

                            Address = CInt("&H" & Cmd(AddressLength))
                            AddressLength = AddressLength + 1
                            WordParity = CType(0, PARITY)
                            RepeatCount = 1
                            ' Parity must come before the repeat count, for example "dw 1f p x4".
                            ' An "x" token with no number, or a zero, adds no words.
                            If Cmd.Length > AddressLength Then
                                Select Case Mid(Cmd(AddressLength), 1, 1)
                                    Case "p"
                                        WordParity = CType(1, PARITY)
                                        AddressLength = AddressLength + 1
                                        If Cmd.Length > AddressLength Then
                                            Select Case Mid(Cmd(AddressLength), 1, 1)
                                                Case "x"
                                                    RepeatCount = CInt(Val(Mid(Cmd(AddressLength), 2)))
                                                    AddressLength = AddressLength + 1
                                                    If Cmd.Length > AddressLength Then
                                                        ItmError = Cmd(AddressLength)
                                                    End If
                                                Case Else
                                                    ItmError = Cmd(AddressLength)
                                            End Select
                                        End If
                                    Case "x"
                                        RepeatCount = CInt(Val(Mid(Cmd(AddressLength), 2)))
                                        AddressLength = AddressLength + 1
                                        If Cmd.Length > AddressLength Then
                                            ItmError = Cmd(AddressLength)
                                        End If
                                    Case Else
                                        ItmError = Cmd(AddressLength)
                                End Select
                            End If

                            ' Repeats are capped at 40. _LineMap keeps only the last word added
                            ' for the line.
                            If RepeatCount > 40 Then
                                RepeatCount = 40
                            End If

                            For LineAddress = 1 To RepeatCount
                                _LineMap(n) = _TG.AddDataWord(WordBus, Address, WordParity, ItmError, CStr(n) & "," & CStr(ItmProtocol))
                            Next

                        Else
                            ErrorCount += 1
                        End If

                    Else
                        ErrorCount += 1
                    End If

                Case "sw"

                    If Cmd.Length > 1 Then

                        AddressLength = 1
                        Select Case Cmd(AddressLength)
                            Case "a"
                                WordBus = CType(0, M1553.BUS)
                                AddressLength = AddressLength + 1
                            Case "b"
                                WordBus = CType(1, M1553.BUS)
                                AddressLength = AddressLength + 1
                            Case Else
                                WordBus = CurrentBus
                        End Select

                        If Cmd.Length > AddressLength Then

                            Cmd(AddressLength) = Cmd(AddressLength).Replace("/", "\")

                            If InStr(Cmd(AddressLength), "\") <> 0 Then

                                Values = Cmd(AddressLength).Split(CType("\", Char))
                                AddressLength = AddressLength + 1
                                If Cmd.Length > AddressLength Then
                                    WordParity = CType(0, PARITY)
                                    Select Case Mid(Cmd(AddressLength), 1, 1)
                                        Case "p"
                                            WordParity = CType(1, PARITY)
                                        Case Else
                                            ItmError = Cmd(AddressLength)
                                    End Select
                                    AddressLength = AddressLength + 1
                                    If Cmd.Length > AddressLength Then
                                        ItmError = Cmd(AddressLength)
                                    End If
                                End If

                                ' In the slash form, the first field is a decimal byte and the
                                ' second is hex. For example, "sw 5/800" passes 5 and &H800.
                                _LineMap(n) = _TG.AddStatusWord(WordBus, CType(Values(0), Byte), CInt("&H" & Values(1)), WordParity, ItmError, CStr(n) & "," & CStr(ItmProtocol))

                            Else

                                Address = CInt("&H" & Cmd(AddressLength))
                                AddressLength = AddressLength + 1
                                If Cmd.Length > AddressLength Then
                                    WordParity = CType(0, PARITY)
                                    Select Case Mid(Cmd(AddressLength), 1, 1)
                                        Case "p"
                                            WordParity = CType(1, PARITY)
                                        Case Else
                                            ItmError = Cmd(AddressLength)
                                    End Select
                                    AddressLength = AddressLength + 1
                                    If Cmd.Length > AddressLength Then
                                        ItmError = Cmd(AddressLength)
                                    End If
                                End If
                                _LineMap(n) = _TG.AddStatusWord(WordBus, Address, WordParity, ItmError, CStr(n) & "," & CStr(ItmProtocol))

                            End If

                        Else
                            ErrorCount += 1
                        End If

                    Else
                        ErrorCount += 1
                    End If

                Case "set", "s"

                    ' This needs a duration and a state even when no bus letter is given.
                    ' Durations above 3 count as an error. A missing state token adds nothing and
                    ' counts no error.
                    If Cmd.Length > 2 Then

                        AddressLength = 1
                        Select Case Cmd(AddressLength)
                            Case "a"
                                WordBus = CType(0, M1553.BUS)
                                AddressLength = AddressLength + 1
                            Case "b"
                                WordBus = CType(1, M1553.BUS)
                                AddressLength = AddressLength + 1
                            Case Else
                                WordBus = CurrentBus
                        End Select

                        If Cmd.Length > AddressLength Then

                            V = Val(Cmd(AddressLength))
                            If V <= 3 Then

                                AddressLength = AddressLength + 1
                                If Cmd.Length > AddressLength Then

                                    Select Case Cmd(AddressLength)
                                        Case "h", "hi", "high"
                                            DecodeMode = CInt(1)
                                        Case "l", "lo", "low"
                                            DecodeMode = CInt(2)
                                        Case Else
                                            DecodeMode = CInt(0)
                                    End Select

                                    ' The period is appended directly to the chosen stream rather
                                    ' than through AddGap.
                                    _TG.Streams(CInt(WordBus)).Periods.Add(CType(DecodeMode, SIGNAL_STATE), V)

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

                    If Cmd.Length > 1 Then
                        V = Val(Cmd(1))
                        _TG.AddGap(CurrentBus, V)
                    Else
                        ErrorCount += 1
                    End If

                Case "img", "i"

                    ' With no value given, the IMG setting from earlier lines is used.
                    If Cmd.Length > 1 Then
                        _TG.IMG = Val(Cmd(1))
                    End If
                    _TG.AddIMG(CurrentBus)

                Case "resp", "res", "r"

                    ' With no value given, the response time from earlier lines is used.
                    If Cmd.Length > 1 Then
                        _TG.ResponseTime = Val(Cmd(1))
                    End If
                    _TG.AddResponseTime(CurrentBus)

                Case "svc"

                    If Cmd.Length > 1 Then
                        V = Val(Cmd(1))
                        ' Toggling the bus changes CurrentBus for every following line, not just
                        ' this command.
                        If CurrentBus = CType(0, M1553.BUS) Then
                            CurrentBus = CType(1, M1553.BUS)
                        Else
                            CurrentBus = CType(0, M1553.BUS)
                        End If
                        _TG.AddSupersededValidCommand(CurrentBus, V)
                    Else
                        ErrorCount += 1
                    End If

                Case "msg"

                    If Cmd.Length > 1 Then
                        ' The marker text is everything after the first space, taken with its
                        ' original case. Any ";" and what follows was already removed.
                        m = _TG.Streams(CInt(CurrentBus)).Markers.Add(_TG.Streams(CInt(CurrentBus)).Position, 0, CType(6, MARKER_TYPE), Mid(ItmData, InStr(ItmData, " ") + 1), CStr(n) & "," & CStr(ItmProtocol))
                        _LineMap(n) = m
                    Else
                        ErrorCount += 1
                    End If

                ' This closes the most recent msg marker at the current position and classifies it
                ' by the first type 3 or type 2 marker inside its span. Type 3 first gives type 8.
                ' Type 2 immediately followed by 3 gives type 9. Any other type 2 gives type 7. If
                ' neither is found, the marker stays type 6. With no earlier msg, m is Nothing and
                ' the handler counts an error.
                Case "eom"

                    m.Length = _TG.Streams(CInt(CurrentBus)).Position - m.Start
                    Dim MessageMarkers As MarkerCollection = _TG.Streams(CInt(CurrentBus)).Markers.GetMarkers(m.Start, m.End)
                    For AddressLength = 0 To MessageMarkers.Count - 1
                        Select Case MessageMarkers.Marker(AddressLength).Type
                            Case CType(3, MARKER_TYPE)
                                m.Type = CType(8, MARKER_TYPE)
                                Exit For
                            Case CType(2, MARKER_TYPE)
                                If AddressLength + 1 < MessageMarkers.Count AndAlso MessageMarkers.Marker(AddressLength + 1).Type = CType(3, MARKER_TYPE) Then
                                    m.Type = CType(9, MARKER_TYPE)
                                Else
                                    m.Type = CType(7, MARKER_TYPE)
                                End If
                                Exit For
                        End Select
                    Next

                Case "tm"

                    'tm t|m|b message

                    If Cmd.Length > 1 Then
                        TimeMarker = _TG.Streams(CInt(CurrentBus)).Markers.Add(_TG.Streams(CInt(CurrentBus)).Position, 0, CType(1, MARKER_TYPE), Mid(ItmData, InStr(ItmData, " ") + 1), CStr(n) & "," & CStr(ItmProtocol))
                        Select Case Cmd(1).ToUpper
                            Case "T"
                                TimeMarker.SubType = CType(1, MARKER_SUBTYPE)
                                ' Adding 3 skips the command, the space and the one-letter
                                ' subtype. For example, "tm t Start" gives text "Start". Any other
                                ' subtype letter keeps the full remainder as text with the default
                                ' subtype.
                                TimeMarker.Text = Mid(ItmData, InStr(ItmData, " ") + 3)
                            Case "B"
                                TimeMarker.SubType = CType(2, MARKER_SUBTYPE)
                                TimeMarker.Text = Mid(ItmData, InStr(ItmData, " ") + 3)
                            Case "M"
                                TimeMarker.SubType = CType(0, MARKER_SUBTYPE)
                                TimeMarker.Text = Mid(ItmData, InStr(ItmData, " ") + 3)
                        End Select
                    Else
                        TimeMarker = _TG.Streams(CInt(CurrentBus)).Markers.Add(_TG.Streams(CInt(CurrentBus)).Position, 0, CType(1, MARKER_TYPE), "", CStr(n) & "," & CStr(ItmProtocol))
                    End If

                Case "end"

                    Exit For

                Case Else

                    InvalidCommandCount += 1

            End Select

NextLine:

            ' This is a running character offset of each line's start in the text: the next line
            ' starts after this line's line feed, whether the line ends in CR LF or LF alone. For
            ' example, after "cc 2" and CR LF the next line starts at offset 6. Blank and comment
            ' lines still pass through here, so the offset stays aligned.
            ItmProtocol = Text.IndexOf(vbLf, ItmProtocol) + 1

            ' Only the current bus is checked. Lines after the one that crosses the limit are not
            ' parsed.
            If _TG.Streams(CInt(CurrentBus)).Position > _TG.Streams(CInt(CurrentBus)).MaxLength Then
                MsgBox("A maximum of 2 seconds worth of traffic data can be defined in any cycle. The current script exceeds this maximum and some script entries will be ignored.", CType(MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, MsgBoxStyle), "Maximum Traffic Length Exceeded")
                Exit For
            End If

        Next

        _ProcessGen = False

        ' Both streams are padded to the same end, which sets _TGLength. This must run before
        ' SetTime, which clamps against that length.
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

        If AutoRun Then
            TrafficStart()
            ' AutoRun is cleared once playback starts, so it fires only once per request.
            AutoRun = False
        End If

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        Return

Exception:

        ErrorCount += 1

        ' Resume Next continues with the statement after the failing one. Later statements on the
        ' same line can therefore still run with whatever values the variables already held.
        Resume Next

    End Sub

    Private Sub SetTime(ByVal Time As Double)

        ' The time is clamped to the range 0 to _TGLength. For example, 12.5 is shown as "12.500µs
        ' of 40.000µs".
        If Time < 0.0 Then Time = 0.0
        If Time > _TGLength Then Time = _TGLength

        _Time = Time

        picBus.Invalidate()
        lblTime.Text = Format(_Time, "0.000") & "µs of " & Format(_TGLength, "0.000") & "µs"

    End Sub

    Private Sub PadBus()

        Dim p As Period

        If _TG.Streams(0).Position = _TG.Streams(1).Position Then
            _TGLength = _TG.Streams(0).Position
            Return
        End If

        If _TG.Streams(0).Position > _TG.Streams(1).Position Then
            ' If the shorter stream already ends in a state 0 period, that period is lengthened
            ' rather than a new gap being added, so adjacent idle periods merge.
            If _TG.Streams(1).Periods.Count > 0 AndAlso _TG.Streams(1).Periods(_TG.Streams(1).Periods.Count - 1).Value = CType(0, SIGNAL_STATE) Then
                p = _TG.Streams(1).Periods(_TG.Streams(1).Periods.Count - 1)
                p.Length = p.Length + (_TG.Streams(0).Position - _TG.Streams(1).Position)
            Else
                _TG.AddGap(CType(1, M1553.BUS), _TG.Streams(0).Position - _TG.Streams(1).Position)
            End If
        Else
            If _TG.Streams(0).Periods.Count > 0 AndAlso _TG.Streams(0).Periods(_TG.Streams(0).Periods.Count - 1).Value = CType(0, SIGNAL_STATE) Then
                p = _TG.Streams(0).Periods(_TG.Streams(0).Periods.Count - 1)
                p.Length = p.Length + (_TG.Streams(1).Position - _TG.Streams(0).Position)
            Else
                _TG.AddGap(CType(0, M1553.BUS), _TG.Streams(1).Position - _TG.Streams(0).Position)
            End If
        End If

        ' Both streams now end at the same position, so stream 0 gives the total length.
        _TGLength = _TG.Streams(0).Position

    End Sub

    Private Sub RemoveTrailingComment(ByRef cmd As String)

        ' Tabs become spaces before the collapse below, because the caller collapses spaces before
        ' tabs are converted.
        cmd = cmd.Replace(vbTab, " ")

        If InStr(cmd, ";") > 0 Then
            ' Everything from the first ";" onward is dropped, so ";" can never appear in marker
            ' text.
            cmd = Mid(cmd, 1, InStr(cmd, ";") - 1)
        End If

        Do While InStr(cmd, "  ") > 0
            cmd = cmd.Replace("  ", " ")
        Loop

        cmd = cmd.Trim

    End Sub

End Class
