Partial Public Class Script
    Inherits System.Windows.Forms.Form

#Region " Constants and structures "

    Private Enum LOADING_OBJECT
        NONE
        FORM
        SCRIPT
        TRAFFIC
    End Enum

    Private Enum ZOOM_LEVEL
        SIGNALS
        WORDS
        MESSAGES
    End Enum

#End Region

#Region " Member variable declarations "

#End Region

#Region " Private methods "

    Private Sub ConvertPacketToScript(ByVal FileName As String)

        Dim Hardware As New Zeus_Hardware.HW
        Dim BController As Zeus_Hardware.M1553.BusController.Set = Nothing
        Dim ImportDialog As Import
        Dim GapLength As Double
        Dim TransmitItem As Zeus_Hardware.M1553.BusController.TransmitItem
        Dim MinorCycle As Zeus_Hardware.M1553.BusController.MinorCycle
        Dim SequenceItem As Zeus_Hardware.M1553.BusController.SequenceItem
        Dim DataWord As Zeus_Hardware.M1553.BusController.DataWord
        Dim RTDataWord As Zeus_Hardware.M1553.RTEmulator.DataWord
        Dim r As Integer
        ' -1 matches no bus half, so the first sequence item always writes a bus line. LastBus is
        ' not reset per minor cycle, so a cycle that starts on the bus the previous one ended on
        ' gets no bus line.
        Dim LastBus As Zeus_Hardware.M1553.BUS_HALF = -1
        Dim Line As String = ""
        Dim UseRTData, UseGaps As Boolean
        Dim RTResponseTime As Integer = 8

        'Ok load package and use standard commands
        Cursor.Current = Cursors.WaitCursor
        Application.DoEvents()

        'Load the script
        r = Hardware.Package.Open(FileName, False)

        ' Open returns nonzero on failure, and any nonzero value counts as an error here.
        If r Then
            MsgBox("An error occured opening the specified ZEUS package file (" & _
            FileName & "). Please check the package and try again.", _
                MsgBoxStyle.Critical, "Cannot Open Package")
        Else

            'Finally fetch an active BC set from the package
            If Hardware.M1553_Channels.Count > 0 AndAlso _
            Hardware.M1553_Channels(0).AllowBusControl Then
                BController = Hardware.M1553_Channels(0).BusController.ActiveSet
            End If

            If BController Is Nothing Then
                MsgBox("No Active Bus Controller set can be found, please load ZEUS " & _
                "and ensure that an active Bus Controller Set is available.", MsgBoxStyle.Critical, _
                "Package Import Failed")
            Else

                ' The wait cursor is dropped before the modal dialog. Cancelling the dialog leaves
                ' the script unchanged.
                Cursor.Current = Cursors.Default
                'Ask for conversion options
                ImportDialog = New Import
                If ImportDialog.ShowDialog = DialogResult.OK Then
                    'the user wants to proceed - determine if the RT response times
                    'can be inserted
                    UseRTData = ImportDialog.UseRTData
                    UseGaps = ImportDialog.UseGaps
                    'check that the selected BC can actualy have RT data imported
                    If UseRTData AndAlso Hardware.M1553_Channels(0).AllowRTEmulation AndAlso _
                    Hardware.M1553_Channels(0).RTEmulator.Enabled Then
                        'set the response time
                        RTResponseTime = CInt(Hardware.M1553_Channels(0).RTEmulator.RTResponseTime)
                    Else
                        'can't be on can they, it would seem
                        UseRTData = False
                    End If

                    Cursor.Current = Cursors.WaitCursor
                    Application.DoEvents()

                    'process the package into an ansi compliant file
                    'the simplest way to achieve this is to simply fabricate a string and
                    'paste it into the text window....
                    'start at the top and work directly through it until its done
                    'so the first thing we need to do is grab the package and set headers
                    Line &= "; Package:" & vbTab & Hardware.Package.Name & vbCrLf
                    Line &= "; Author: " & vbTab & Hardware.Package.Author & vbCrLf
                    Line &= "; Date:   " & vbTab & Format(Now, "dd/MM/yyyy") & vbCrLf
                    Line &= "; -----------------------------------------------------------------" & vbCrLf
                    Line &= "; Channel:" & vbTab & BController.Channel.ToString & "(" & BController.Channel.Number & ")" & vbCrLf
                    Line &= "; BC Set: " & vbTab & BController.Name & vbCrLf
                    ' The cycle length is the minor cycle period times the number of minor cycles,
                    ' so 10 cycles of 12.5 gives 125.
                    Line &= "; Cylce  :" & vbTab & (BController.MinorCyclePeriod * BController.MinorCycles.Count) & " milliseconds." & vbCrLf
                    Line &= vbCrLf

                    For Each MinorCycle In BController.MinorCycles
                        Line &= "tm " & MinorCycle.ToString & vbCrLf
                        Line &= "; -------------" & vbCrLf
                        Line &= vbCrLf
                        For Each SequenceItem In MinorCycle.SequenceItems
                            TransmitItem = SequenceItem.TransmitItem
                            'check bus half 
                            If LastBus <> SequenceItem.Bus Then
                                Line &= "bus " & SequenceItem.Bus.ToString & vbCrLf
                                Line &= vbCrLf
                                LastBus = SequenceItem.Bus
                            End If
                            ' With no source the item is a receive command to the destination.
                            ' With only a source it is a transmit command. With both it is an RT
                            ' to RT transfer. An item with neither writes nothing beyond a
                            ' possible bus line.
                            If TransmitItem.Source Is Nothing Then
                                If TransmitItem.Destination IsNot Nothing Then
                                    'bus monitor (?) rx only gets sent
                                    Line &= "; " & TransmitItem.Name & vbCrLf
                                    Line &= "msg " & TransmitItem.Name & vbCrLf
                                    Line &= "cw " & TransmitItem.Destination.RT.Number & "\r\" & _
                                        TransmitItem.Destination.SubAddress & "\" & TransmitItem.WordCount & _
                                        vbCrLf
                                    For Each DataWord In TransmitItem.DataWords
                                        ' Raw is written as at least four hex digits, so &H1A
                                        ' becomes "dw 001A". A non-empty word name follows as a
                                        ' comment after two tabs.
                                        Line &= "dw " & Hex(CInt(DataWord.Raw)).PadLeft(4, "0"c) & _
                                            IIf(DataWord.Name <> "", vbTab & vbTab & "; " & DataWord.Name, "") & vbCrLf
                                    Next
                                    ' &H1F is the 1553 broadcast address. Broadcast messages get
                                    ' no status response, so no resp or sw line is written for
                                    ' them.
                                    If TransmitItem.Destination.RT.Number <> &H1F Then
                                        If UseRTData And TransmitItem.Destination.RT.Emulated Then
                                            'rt status word from emulator
                                            Line &= "resp " & (RTResponseTime) & vbCrLf
                                            Line &= "sw " & TransmitItem.Destination.RT.Number & "\" & GetStatusWordStatusBits(TransmitItem.Destination.RT) & _
                                                vbTab & "; RT " & TransmitItem.Destination.RT.Number & " status word" & vbCrLf
                                        Else
                                            'rt status word from generator
                                            Line &= "resp" & vbCrLf
                                            If UseGaps Then
                                                Line &= "gap 20" & vbTab & vbTab & "; RT " & TransmitItem.Destination.RT.Number & " status word gap" & vbCrLf
                                            Else
                                                Line &= "sw " & TransmitItem.Destination.RT.Number & "\000" & vbTab & "; RT " & TransmitItem.Destination.RT.Number & " status word" & vbCrLf
                                            End If
                                        End If
                                    End If
                                    Line &= "eom" & vbCrLf
                                    Line &= vbCrLf
                                    Line &= "img " & BController.IntermessageGap & vbCrLf
                                    Line &= vbCrLf
                                End If
                            Else
                                If TransmitItem.Destination Is Nothing Then
                                    'unicast transmission
                                    Line &= "; " & TransmitItem.Name & vbCrLf
                                    Line &= "msg " & TransmitItem.Name & vbCrLf
                                    Line &= "cw " & TransmitItem.Source.RT.Number & "\t\" & _
                                        TransmitItem.Source.SubAddress & "\" & TransmitItem.WordCount & _
                                        vbCrLf
                                    If TransmitItem.Source.RT.Number <> &H1F Then
                                        If UseRTData And TransmitItem.Source.RT.Emulated Then
                                            'rt status word from emulator
                                            Line &= "resp " & (RTResponseTime) & vbCrLf
                                            Line &= "sw " & TransmitItem.Source.RT.Number & "\" & GetStatusWordStatusBits(TransmitItem.Source.RT) & _
                                                vbTab & "; RT " & TransmitItem.Source.RT.Number & " status word" & vbCrLf
                                            'and its rt data
                                            'pain in the butt, but the BC has this weird object structure
                                            'of which I am going to need to spin cycled if the set isn't active
                                            If TransmitItem.Source.RT.ActiveEmulationSet IsNot Nothing Then
                                                For r = 0 To TransmitItem.WordCount - 1
                                                    ' Data words come from the emulation set's message
                                                    ' at the source subaddress, indexed 0 to WordCount -
                                                    ' 1. That message needs at least WordCount words.
                                                    RTDataWord = TransmitItem.Source.RT.ActiveEmulationSet.Message(TransmitItem.Source.SubAddress).DataWords(r)
                                                    Line &= "dw " & Hex(CInt(RTDataWord.Raw)).PadLeft(4, "0"c) & _
                                                        IIf(RTDataWord.Name <> "", vbTab & vbTab & "; " & RTDataWord.Name, "") & vbCrLf
                                                Next
                                            Else
                                                For r = 0 To TransmitItem.WordCount - 1
                                                    Line &= "dw 0000" & vbCrLf
                                                Next
                                            End If
                                        Else
                                            'rt status word from generator
                                            Line &= "resp" & vbCrLf
                                            If UseGaps Then
                                                Line &= "gap 20" & vbTab & vbTab & "; RT " & TransmitItem.Source.RT.Number & " status word gap" & vbCrLf
                                                ' There is one 20 gap per word. A four-word transmit
                                                ' gives "gap 20" for the status word and "gap 80"
                                                ' for the data.
                                                Line &= "gap " & (20 * TransmitItem.WordCount) & vbTab & vbTab & "; RT " & TransmitItem.Source.RT.Number & " data words gap" & vbCrLf
                                            Else
                                                'now the data words - empty
                                                Line &= "sw " & TransmitItem.Source.RT.Number & "\000" & vbTab & _
                                                    "; RT " & TransmitItem.Source.RT.Number & " status word" & vbCrLf
                                                For r = 0 To TransmitItem.WordCount - 1
                                                    Line &= "dw 0000" & vbCrLf
                                                Next

                                            End If
                                        End If
                                    End If
                                    Line &= "eom" & vbCrLf
                                    Line &= vbCrLf
                                    Line &= "img " & BController.IntermessageGap & vbCrLf
                                    Line &= vbCrLf
                                Else
                                    'rt to rt transfer
                                    Line &= "; " & TransmitItem.Name & vbCrLf
                                    Line &= "msg " & TransmitItem.Name & vbCrLf
                                    'receive command
                                    Line &= "cw " & TransmitItem.Destination.RT.Number & "\r\" & _
                                        TransmitItem.Destination.SubAddress & "\" & TransmitItem.WordCount & _
                                        vbCrLf
                                    'transmit command
                                    Line &= "cw " & TransmitItem.Source.RT.Number & "\t\" & _
                                        TransmitItem.Source.SubAddress & "\" & TransmitItem.WordCount & _
                                        vbCrLf
                                    'rt status words first
                                    If UseRTData And TransmitItem.Source.RT.Emulated Then
                                        'rt status word from emulator
                                        Line &= "resp " & (RTResponseTime) & vbCrLf
                                        Line &= "sw " & TransmitItem.Source.RT.Number & "\" & GetStatusWordStatusBits(TransmitItem.Source.RT) & _
                                            vbTab & "; RT " & TransmitItem.Source.RT.Number & " status word" & vbCrLf
                                        'and its rt data
                                        'pain in the butt, but the BC has this weird object structure
                                        'of which I am going to need to spin cycled if the set isn't active
                                        If TransmitItem.Source.RT.ActiveEmulationSet IsNot Nothing Then
                                            For r = 0 To TransmitItem.WordCount - 1
                                                RTDataWord = TransmitItem.Source.RT.ActiveEmulationSet.Message(TransmitItem.Source.SubAddress).DataWords(r)
                                                Line &= "dw " & Hex(CInt(RTDataWord.Raw)).PadLeft(4, "0"c) & _
                                                    IIf(RTDataWord.Name <> "", vbTab & vbTab & "; " & RTDataWord.Name, "") & vbCrLf
                                            Next
                                        Else
                                            For r = 0 To TransmitItem.WordCount - 1
                                                Line &= "dw 0000" & vbCrLf
                                            Next
                                        End If
                                        If TransmitItem.Destination.RT.Number <> &H1F Then
                                            Line &= "resp" & vbCrLf
                                            ' The destination's status bits come from its emulated
                                            ' status word here; the sw line is written only when
                                            ' the source is emulated and RT data was chosen.
                                            Line &= "sw " & TransmitItem.Destination.RT.Number & "\" & GetStatusWordStatusBits(TransmitItem.Destination.RT) & _
                                                vbTab & "; RT " & TransmitItem.Destination.RT.Number & " status word" & vbCrLf
                                        End If
                                    Else
                                        'rt status word from generator
                                        Line &= "resp" & vbCrLf
                                        If UseGaps Then
                                            Line &= "gap 20" & vbTab & vbTab & "; RT " & TransmitItem.Source.RT.Number & " status word gap" & vbCrLf
                                            Line &= "gap " & (20 * TransmitItem.WordCount) & vbTab & vbTab & "; RT " & TransmitItem.Source.RT.Number & " data words gap" & vbCrLf
                                            If TransmitItem.Destination.RT.Number <> &H1F Then
                                                Line &= "resp" & vbCrLf
                                                Line &= "gap 20" & vbTab & vbTab & "; RT " & TransmitItem.Destination.RT.Number & " status word gap" & vbCrLf
                                            End If
                                        Else
                                            'now the data words - empty
                                            Line &= "sw " & TransmitItem.Source.RT.Number & "\000" & vbTab & _
                                                "; RT " & TransmitItem.Source.RT.Number & " status word" & vbCrLf
                                            For r = 0 To TransmitItem.WordCount - 1
                                                Line &= "dw 0000" & vbCrLf
                                            Next
                                            'rt status word from generator
                                            If TransmitItem.Destination.RT.Number <> &H1F Then
                                                Line &= "resp" & vbCrLf
                                                Line &= "sw " & TransmitItem.Destination.RT.Number & "\000" & vbTab & _
                                                    "; RT " & TransmitItem.Destination.RT.Number & " status word" & vbCrLf
                                            End If

                                        End If
                                    End If

                                    'final bits
                                    Line &= "eom" & vbCrLf
                                    Line &= vbCrLf
                                    Line &= "img " & BController.IntermessageGap & vbCrLf
                                    Line &= vbCrLf

                                End If
                            End If
                        Next
                        'study the used period
                        GapLength = (MinorCycle.Period - MinorCycle.UsedPeriod) * 1000
                        'round to the nearest 0.5 milliseconds (UI resolution)
                        GapLength -= GapLength Mod 0.5
                        ' GapLength is cut toward zero to a multiple of 0.5, not rounded, so 12.37
                        ' becomes 12.0 and prints as "gap 12.0". If the used period exceeds the
                        ' period the gap is negative, and -1.3 becomes -1.0.
                        Line &= "gap " & Format(GapLength, "0.0") & _
                            vbTab & "; Minor Cycle Padding" & vbCrLf
                        Line &= vbCrLf
                    Next

                    'update the script with the new control text
                    txtScript.Clear()
                    ' Clearing and pasting puts the text at the start of the empty box. This
                    ' overwrites whatever the user had on the clipboard.
                    Clipboard.SetDataObject(Line)
                    txtScript.Paste()
                    txtScript.SelectionStart = 0
                    txtScript.SelectionLength = 0
                    txtScript.ScrollToCaret()
                    'we are done
                End If
            End If
        End If

        Cursor.Current = Cursors.Default

    End Sub


    ''' <summary>
    ''' This builds the flag bits of an RT's emulated status word as three hex digits for the "sw
    ''' RT\bits" form. The bits are Instrumentation &amp;H200, Service Request &amp;H100, Busy 8,
    ''' Subsystem 4 and Terminal 1. Instrumentation plus Busy gives &amp;H208, returned as "208"; no
    ''' flags gives "000".
    ''' </summary>
    Private Function GetStatusWordStatusBits(ByVal RT As Zeus_Hardware.M1553.RT) As String

        Dim SW As Integer
        With RT.EmulatedStatusWord
            If .Instrumentation Then SW += &H200
            If .ServiceRequest Then SW += &H100
            If .Busy Then SW += 8
            If .SubSystemFlag Then SW += 4
            If .TerminalFlag Then SW += 1
        End With

        Return Hex(SW).PadLeft(3, "0"c)

    End Function

    ''' <summary>
    ''' Offsets assume every line ends in a two-character CR LF pair. For lines "ab" and "cde",
    ''' LineNo 1 selects from 4 for 3 characters. A LineNo past the last line selects nothing at the
    ''' end of the text.
    ''' </summary>
    Private Sub SelectLine(ByVal LineNo As Integer)

        Dim Idx As Integer = 0
        Dim Start, Length As Integer
        Dim Line As String
        For Each Line In txtScript.Lines
            If Idx = LineNo Then
                Length = Line.Length
                Exit For
            Else
                Start += Line.Length + 2
            End If
            Idx += 1
        Next

        txtScript.Select(Start, Length)
        txtScript.Focus()
        txtScript.ScrollToCaret()

    End Sub

    ''' <summary>
    ''' ReDim with upper bound n gives n + 1 slots, one more than there are script lines, so index n
    ''' is valid.
    ''' </summary>
    Private Sub InitialiseLineMap()

        'the line map contains the reference to the marker that is on that numbered line
        ReDim _LineMap(txtScript.Lines.Length)
        Dim i As Integer
        For i = 0 To _LineMap.Length - 1
            _LineMap(i) = Nothing
        Next

    End Sub

    Private Function SelectMarker(ByRef Marker As Raldemex.Interface.Databus.Traffic.Marker, Optional ByVal GotoMarker As Boolean = False) As String

        'we implement selection via Marker
        _TG.ClearMarkerSelection()
        Marker.Selected = True
        lblInfo.Text = Marker.ToString

        'set the last selected marker to be the correct type
        Select Case Marker.Type
            Case Raldemex.Interface.Databus.Traffic.MARKER_TYPE.RX_COMMAND_WORD, _
            Raldemex.Interface.Databus.Traffic.MARKER_TYPE.TX_COMMAND_WORD, _
            Raldemex.Interface.Databus.Traffic.MARKER_TYPE.DATA_WORD, _
            Raldemex.Interface.Databus.Traffic.MARKER_TYPE.STATUS_WORD
                _LastWordSelectedMarker = Marker
                btnMoveNextWord.Enabled = True
                btnMovePreviousWord.Enabled = True

            Case Raldemex.Interface.Databus.Traffic.MARKER_TYPE.MESSAGE, _
            Raldemex.Interface.Databus.Traffic.MARKER_TYPE.MESSAGE_RT2BC, _
            Raldemex.Interface.Databus.Traffic.MARKER_TYPE.MESSAGE_BC2RT, _
            Raldemex.Interface.Databus.Traffic.MARKER_TYPE.MESSAGE_RT2RT
                _LastMessageSelectedMarker = Marker
                btnMoveNextMessage.Enabled = True
                btnMovePreviousMessage.Enabled = True

        End Select

        Dim TagParts As String() = CType(Marker.Tag.split(","), String())
        txtScript.SelectionStart = CInt(TagParts(1))
        txtScript.SelectionLength = txtScript.Lines(CInt(TagParts(0))).Length
        txtScript.ScrollToCaret()

        If GotoMarker Then SetTime(Marker.Start)
        ' The returned text is what LoadWordMangler treats as the marker's script line.
        Return txtScript.SelectedText

    End Function

    Private Sub TrafficStart()

        Dim SelectedDevice As Raldemex.Interface.Device.FTD2XX.Device = GetSelectedDevice()
        'save the configuration prior to performing the initialisation
        If SelectedDevice IsNot Nothing Then
            ' Traffic must download successfully before the start byte goes out. A failed download
            ' leaves the menus and status untouched.
            If Not DownloadTraffic(False) Then Exit Sub
            'do a wait and delay for pre scaler settup
            Dim i As Integer
            ' This pause is 1001 message-pump passes, not a fixed time. How long it takes depends
            ' on what is queued.
            For i = 0 To 1000
                Application.DoEvents()
            Next
            ' Start and stop both write the single byte &H5. In this class, the menu enable states
            ' are the only record of which one was last sent.
            SelectedDevice.Write(New Byte() {&H5S}, 0)

            mnuTrafficStop.Enabled = True
            mnuTrafficRestart.Enabled = True
            mnuTrafficStart.Enabled = False
            sbpStatus.Text = "Started"
            ' The icon is looked up relative to this form type's namespace. Renaming the namespace
            ' or the embedded file breaks the lookup.
            sbpStatus.Icon = New System.Drawing.Icon( _
            System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream( _
            Me.GetType, "Started.ico"))
        Else
            MsgBox("No valid device detected!", MsgBoxStyle.Critical, "No Device")
        End If

    End Sub


    Private Sub TrafficStop(Optional ByVal SupressDeviceCommand As Boolean = False)

        Dim SelectedDevice As Raldemex.Interface.Device.FTD2XX.Device = GetSelectedDevice()
        'save the configuration prior to performing the initialisation
        If SelectedDevice IsNot Nothing Then
            If Not SupressDeviceCommand Then
                SelectedDevice.Write(New Byte() {&H5S}, 0)
            End If
            mnuTrafficStop.Enabled = False
            mnuTrafficRestart.Enabled = False
            mnuTrafficStart.Enabled = True
            sbpStatus.Text = "Stopped"
            sbpStatus.Icon = New System.Drawing.Icon( _
            System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream( _
            Me.GetType, "Stopped.ico"))
            ' With AutoClose set, every stop also closes the form, including one reported by the
            ' device.
            If [Global].AutoClose Then Me.Close()
        Else
            MsgBox("No valid device detected!", MsgBoxStyle.Critical, "No Device")
        End If

    End Sub

    ''' <summary>
    ''' This opens the Word dialog for a marker and then rewrites that marker's script line. The
    ''' command part before any comment is kept with tabs and space runs collapsed to single spaces.
    ''' The dialog's ScriptEntry is appended to it, and the comment is put back after a tab.
    ''' </summary>
    Private Sub LoadWordMangler(ByRef Marker As Raldemex.Interface.Databus.Traffic.Marker)

        Dim WordMangle As Word
        Dim Comment As String
        Dim commentStart, i As Integer
        Dim C As Char
        Dim MarkerScriptText As String
        Dim ScriptEntry As String
        Dim StartPosition As Integer = 0

        'instance the word mangler form
        WordMangle = New Word(Marker)

        'as and when necessary
        WordMangle.Left = Me.Left + (picBus.Left + picBus.Width / 2 - WordMangle.Width / 2 + 8)
        WordMangle.Top = Me.Top + (picBus.Top + picBus.Height / 2 - WordMangle.Height / 2 + 50)
        WordMangle.ShowDialog(Me)

        ' Any result other than Abort, Cancel included, goes on to rewrite the line.
        If WordMangle.DialogResult <> DialogResult.Abort Then

            'we are going to replace the selected line with the new script
            'but we need to be aware that the selection in the script
            'window is not an accurate indication of the contents of this
            'script line, so we load this into a string and coerce the
            'text...

            'load the line - note the fact that the marker cannot be on 
            'more than on line at a time (as a rule fingers crossed)
            MarkerScriptText = SelectMarker(Marker)

            'deal with any comments
            For i = 0 To MarkerScriptText.Length - 1

                C = MarkerScriptText.Chars(i)
                Select Case C

                    ' i stays on the ";", so the command part is the text before it. "dw
                    ' 1234<tab><tab>; name" gives the comment "; name" and the command "dw 1234".
                    ' With no ";" or "[", the loop ends with i equal to the length and the whole
                    ' line is the command.
                    Case ";"c
                        'this char is definately a comment so just isolate the comment and
                        'the rest will follow - do this and jump out of the for loop as this
                        'is the end of the command
                        Comment = Mid(MarkerScriptText, i + 1)
                        Exit For

                    ' After "[", the last ";" later in the line starts the comment. If none
                    ' follows there is no comment. Either way the command part ends before the
                    ' "[".
                    Case "["c
                        'here we need to scan for the formal end of comment delimiter
                        For commentStart = i To MarkerScriptText.Length - 1
                            If MarkerScriptText.Chars(commentStart) = ";" Then
                                Comment = Mid(MarkerScriptText, commentStart + 1)
                            End If
                        Next
                        Exit For

                End Select

            Next

            'and finally get the first part or trim the comment from this text
            'which we want to replace
            ScriptEntry = Mid(MarkerScriptText, 1, i)

            'remove tabs
            ScriptEntry = ScriptEntry.Replace(vbTab, " ")
            'get rid of duplicate spaces
            Do While InStr(ScriptEntry, "  ") > 0
                ScriptEntry = ScriptEntry.Replace("  ", " ")
            Loop

            'add in the new command
            ScriptEntry = ScriptEntry.Trim & " " & WordMangle.ScriptEntry

            'and finally add in the comment string
            If Comment <> "" Then
                ScriptEntry = ScriptEntry.Trim & vbTab & Comment
            End If
            'trim the new line
            ScriptEntry = ScriptEntry.Trim

            'now we need to substitute the new line for the old one
            If MarkerScriptText <> ScriptEntry Then
                ' Paste replaces the line that SelectMarker selected, and only runs when the text
                ' changed. It overwrites the user's clipboard.
                Clipboard.SetDataObject(ScriptEntry.Trim)
                txtScript.Paste()
            End If

        End If

    End Sub


    Private Sub BuildTimeMarkerMenu(ByVal BaseMenuCol As Windows.Forms.Menu.MenuItemCollection)

        'process the traffic to generate a list of all time markers
        BaseMenuCol.Clear()
        Dim MI As MenuItem

        Dim S, M As Integer
        'for each stream
        For S = 0 To 1
            With _TG.Streams(S)
                'for each marker
                For M = 0 To .Markers.Count - 1
                    If .Markers.Marker(M).Type = Raldemex.Interface.Databus.Traffic.MARKER_TYPE.TIME Then
                        'this is a time marker so add it to the menu
                        If .Markers.Marker(M).Text = "" Then
                            MI = BaseMenuCol.Add("<no name>")
                        Else
                            MI = BaseMenuCol.Add(.Markers.Marker(M).Text)
                        End If
                        ' MergeOrder carries each TIME marker's start as a whole number. CInt
                        ' rounds halves to even, so 12.5 gives 12 and 13.5 gives 14. Only streams
                        ' 0 and 1 are scanned.
                        MI.MergeOrder = CInt(.Markers.Marker(M).Start)
                        AddHandler MI.Click, AddressOf GotoTimeMarker_Click
                    End If
                Next
            End With
        Next

        'if THERE are no items then add a suitable filler in place so the user knows whats going on
        If BaseMenuCol.Count = 0 Then BaseMenuCol.Add("<none defined>")

    End Sub


    ''' <summary>
    ''' The window spans picBus.Width / _ScaleX time units centred on _Time. With width 400 and
    ''' scale 2 the half-width is 100, so _Time 150 gives 50 to 250.
    ''' </summary>
    Private Sub GetWindowTimes()

        'work out the time range that we are handling here
        If _Time > picBus.Width / 2 / _ScaleX Then
            ' Start only moves once _Time passes the half-width. Nearer zero it is 0, so _Time 60
            ' gives 0 to 160.
            _WindowStartTime = _Time - ((picBus.Width / 2) / _ScaleX)
        Else
            _WindowStartTime = 0
        End If
        _WindowEndTime = _Time + ((picBus.Width / 2) / _ScaleX)

    End Sub

    Private Sub ProcessKillMessage()

        'we are being listened into and the time has come to die!
        Dim KillMessage As String() = _KillMsg.Split(" "c)
        Dim s As String = stbPreview.Panels(0).Text
        stbPreview.Panels(0).Text = "Processing Kill Message..."
        ' String.Split always returns at least one element. An empty request becomes one empty
        ' token, which matches no "x" test, so nothing closes.
        Select Case KillMessage.Length

            Case 0
                'we do nothing

            Case 1
                'we expect this to be a nuetral kill message
                If KillMessage(0) = "x" Then
                    ' AutoClose is set before Close. TrafficStop also reads this flag and closes
                    ' the form after every stop.
                    [Global].AutoClose = True
                    Close()
                End If

            ' The second token must equal the selected device's serial, and any tokens after it
            ' are ignored. A lone "x" closes the tool whatever device is selected.
            Case Else
                'we expect the first item in the message to be kill
                'whilst the second will be the target.
                'if the target is the name then KILL!
                If KillMessage(0) = "x" AndAlso GetSelectedDevice() IsNot Nothing AndAlso KillMessage(1) = GetSelectedDevice.Serial Then
                    [Global].AutoClose = True
                    Close()
                End If
        End Select
        stbPreview.Panels(0).Text = s
        ' The buffer is cleared whether or not the request matched, so the next character starts a
        ' new request.
        _KillMsg = ""

    End Sub

    Private Sub Device_PacketDataReceived(ByVal sender As Object, ByVal e As Raldemex.Interface.Device.PacketDataEventArgs)

        ' A packet with header "F7" from the selected device only updates the menus and status
        ' here. TrafficStop(True) skips the device write, and that write is the same &H5 byte used
        ' to start traffic.
        If e.Packet.PacketDef.HeaderStr = "F7" Then
            If sender Is GetSelectedDevice() Then
                TrafficStop(True)
            End If
        End If

    End Sub

#End Region

#Region " Form methods "

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Select Case m.Msg

            ' Each &H400 message carries one character of a close request in LParam. Characters
            ' are appended to _KillMsg until a line feed arrives, so "x 1234" followed by LF takes
            ' seven messages. Every other message goes to the base form.
            Case &H400
                'this is the assasinate the BririLin message
                'messages take the form of x serialno<LF> the LF designating the end
                'of the message upon which the kill must be processed
                'a global kill is characterised as x<LF> only
                Dim Res As Integer = m.LParam.ToInt32
                Dim C As Char = Chr(Res)
                If C = vbLf Then
                    'the message is complete
                    ProcessKillMessage()
                Else
                    _KillMsg &= C
                End If

            Case Else
                MyBase.WndProc(m)
        End Select

    End Sub

#End Region


End Class
