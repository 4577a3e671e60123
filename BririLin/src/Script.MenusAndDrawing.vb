' Handles the script editor's menus, keyboard navigation and waveform display for a MIL-STD 1553
' traffic generator. Menu and label clicks either forward to other handlers through PerformClick
' or paste template script text at the caret. RedrawTraffic, RedrawGrid and RedrawCentreLine
' rebuild the GraphicsPath fields and marker collections from _TG, the zoom trackbar and the View
' menu checks, then invalidate picBus, which paints them. Zoom level 20 separates message-level
' from word-level views, and level 80 and above draws individual bits. The first status-bar panel
' holds the current script path and is shared by load, new and save.
Imports Raldemex.Interface.Databus
Imports Raldemex.Interface.Databus.Traffic
Imports Raldemex.Interface.Databus.Traffic.M1553
Imports System.Drawing.Drawing2D
Imports System.Threading

Partial Public Class Script
    Inherits System.Windows.Forms.Form

    Private Sub picBus_InputKey(ByVal keyData As System.Windows.Forms.Keys) Handles picBus.InputKey
        ' Use keyboard to navigate markers (left/right for previous/next, with ctrl for word/message, up/down to zoom, home and end for first/last marker)
        Dim CentreLineOffset As Single = picBus.Width / 2 - _Time * _ScaleX
        Dim VsblWrd, n As Integer

        ' Control combinations are listed before the plain arrow keys, because keyData carries the
        ' modifier bits and must match the combined value exactly.
        Select Case keyData
            Case Keys.Left Or Keys.Control
                ' From zoom 20 upward word markers are active, so Ctrl steps word by word; below
                ' 20 it steps message by message.
                If tbrZoom.Value >= 20 Then
                    btnMovePreviousWord.PerformClick()
                Else
                    btnMovePreviousMessage.PerformClick()
                End If
            Case Keys.Left
                btnMovePrevious.PerformClick()
            Case Keys.Right Or Keys.Control
                If tbrZoom.Value >= 20 Then
                    btnMoveNextWord.PerformClick()
                Else
                    btnMoveNextMessage.PerformClick()
                End If
            Case Keys.Right
                btnMoveNext.PerformClick()
            Case Keys.Up
                ' Each step moves the zoom by 10 and clamps it to Maximum.
                If (tbrZoom.Value + 10) <= tbrZoom.Maximum Then
                    tbrZoom.Value += 10
                Else
                    tbrZoom.Value = tbrZoom.Maximum
                End If
            Case Keys.Down
                ' The floor is 1, not Minimum: from 10 or lower, for example 5 - 10 = -5, the
                ' value becomes 1.
                If (tbrZoom.Value - 10) > 0 Then
                    tbrZoom.Value -= 10
                Else
                    tbrZoom.Value = 1
                End If
            Case Keys.Enter
                ' Select if cursor is over a marker
                VsblWrd = tbrZoom.Value

                ' The same zoom threshold as in RedrawTraffic picks which marker set is
                ' hit-tested.
                If VsblWrd >= 20 Then
                    For n = 0 To _WordMarkers.Count - 1
                        ' The x value reduces to _Time: with Width 800, _Time 120 and _ScaleX 2,
                        ' CentreLineOffset = 400 - 240 = 160 and (400 - 160) / 2 = 120. The test
                        ' point is therefore the current time at the baseline height of bus 0 or
                        ' bus 1, in traffic coordinates.
                        If _WordMarkers.Marker(n).Rect.Contains((picBus.Width / 2 - CentreLineOffset) / _ScaleX, _VertPos(0)(0)) Or _WordMarkers.Marker(n).Rect.Contains((picBus.Width / 2 - CentreLineOffset) / _ScaleX, _VertPos(1)(0)) Then
                            ' The first Enter on a word only selects it, and a second Enter on the
                            ' already selected word opens LoadWordMangler.
                            If _WordMarkers.Marker(n).Selected Then
                                LoadWordMangler(_WordMarkers.Marker(n))
                            Else
                                SelectMarker(_WordMarkers.Marker(n), False)
                                picBus.Invalidate()
                            End If
                            Exit For
                        End If
                    Next
                Else
                    For n = 0 To _MessageMarkers.Count - 1
                        If _MessageMarkers.Marker(n).Rect.Contains((picBus.Width / 2 - CentreLineOffset) / _ScaleX, _VertPos(0)(0)) Or _MessageMarkers.Marker(n).Rect.Contains((picBus.Width / 2 - CentreLineOffset) / _ScaleX, _VertPos(1)(0)) Then
                            ' Message markers can only be selected here; an already selected one
                            ' is left as it is.
                            If Not _MessageMarkers.Marker(n).Selected Then
                                SelectMarker(_MessageMarkers.Marker(n), False)
                                picBus.Invalidate()
                            End If
                            Exit For
                        End If
                    Next
                End If
            Case Keys.Home
                btnMoveStart.PerformClick()
            Case Keys.End
                btnMoveEnd.PerformClick()
        End Select

    End Sub

    Private Sub mnuGoto_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGoto.Popup
        ' Rebuilt on every popup so the list matches the time markers currently in the streams.
        BuildTimeMarkerMenu(mnuGoto.MenuItems)
    End Sub

    ' remaining  menu controls

    Private Sub btnNavigationButtons_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _
   btnMovePreviousWord.MouseDown, btnMoveNextWord.MouseDown, btnMovePrevious.MouseDown, btnMoveNext.MouseDown, _
   btnMoveEnd.MouseDown, btnMoveStart.MouseDown, btnMovePreviousMessage.MouseDown, btnMoveNextMessage.MouseDown

        ' Records which button is held so the timer can repeat it; the normal Click event still
        ' fires on release.
        _RepeatButton = CType(sender, Button)
        timButtonRepeat.Start()

    End Sub

    Private Sub btnNavigationButtons_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _
   btnMovePreviousWord.MouseUp, btnMoveNextWord.MouseUp, btnMovePrevious.MouseUp, btnMoveNext.MouseUp, _
   btnMoveEnd.MouseUp, btnMoveStart.MouseUp, btnMovePreviousMessage.MouseUp, btnMoveNextMessage.MouseUp

        timButtonRepeat.Stop()
        ' Restores the half-second delay so the next press-and-hold waits before it starts
        ' repeating.
        timButtonRepeat.Interval = 500

    End Sub

    Private Sub timButtonRepeat_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timButtonRepeat.Tick

        ' After the first tick the repeat rate rises to every 100 ms until MouseUp stops the
        ' timer.
        timButtonRepeat.Interval = 100
        _RepeatButton.PerformClick()

    End Sub

    Private Sub mnuTrafficCompress_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTrafficCompress.Click
        ' Only the check state is toggled here; no redraw follows.
        mnuTrafficCompress.Checked = Not mnuTrafficCompress.Checked
    End Sub

    Private Sub mnuViewShowGrid_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuViewGrid.Click
        mnuViewGrid.Checked = Not mnuViewGrid.Checked
        ' Rebuilds the grid paths for the new check state and invalidates picBus.
        RedrawGrid()
    End Sub

    Private Sub mnuViewCentreLine_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuViewCentreLine.Click
        mnuViewCentreLine.Checked = Not mnuViewCentreLine.Checked
        RedrawCentreLine()
    End Sub

    ' File
    Private Sub mnuFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileExit.Click
        Me.Close()
    End Sub

    Private Sub mnuFileOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileOpen.Click
        ' Open Script File
        Dim ofd As New OpenFileDialog

        ' Prompts only when there is text and it has been edited since the last load or new.
        ' Choosing Yes saves through the Save menu item, which falls through to Save As when no
        ' file name is known.
        If (txtScript.Text <> "") And _ScriptChanged Then
            Select Case MsgBox("Do you wish to save any changes to the current script?", vbYesNoCancel + vbExclamation, "Open Script")
                Case Is = MsgBoxResult.Cancel
                    Exit Sub
                Case Is = MsgBoxResult.Yes
                    mnuFileSave.PerformClick()
            End Select
        End If

        With ofd
            .Title = "Select MIL-STD 1553 Traffic Generator Script..."
            .Filter = "Text File|*.txt"

            ' Show File Open Dialog
            If .ShowDialog = DialogResult.OK Then
                ' Read In the Newly Selected File
                LoadScript(.FileName)
            End If
        End With

    End Sub

    Private Sub mnuFileDeviceRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileDeviceRefresh.Click
        BuildDeviceMenu()
    End Sub

    Private Sub mnuFileDeviceReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileDeviceReset.Click
        ' Stop Traffic
        If mnuTrafficStop.Enabled Then TrafficStop(False)

        ResetSelectedDevice()
    End Sub

    ' Traffic
    Private Sub mnuTrafficStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTrafficStart.Click
        TrafficStart()
    End Sub

    Private Sub mnuTrafficStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTrafficStop.Click
        TrafficStop(False)
    End Sub

    Private Sub mnuTrafficRestart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTrafficRestart.Click
        TrafficStop(False)
        TrafficStart()
    End Sub

    ' Help
    Private Sub mnuHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpAbout.Click
        ' _Patch is appended to the fixed version text.
        MsgBox("MIL-STD 1553 Traffic Generator" & vbCrLf & vbCrLf & _
        "Version 1.1" & _Patch & vbCrLf & vbCrLf & _
        "Raldemex Ltd. 2004-2009", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "M1553 Traffic Generator")
    End Sub

    ' form

    Private Sub mnuEditDynamicUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditDynamicUpdate.Click

        mnuEditDynamicUpdate.Checked = Not mnuEditDynamicUpdate.Checked
        ' Turning the option on regenerates the bit stream at once instead of waiting for the next
        ' edit.
        If mnuEditDynamicUpdate.Checked Then mnuViewRefresh.PerformClick()

    End Sub

    Private Sub mnuViewRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewRefresh.Click

        ' Regeneration runs on a worker thread so the form stays responsive.
        StartGenBitStreamThread()

    End Sub

    Private Sub mnuFileNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNew.Click
        ' New Script

        If (txtScript.Text <> "") And _ScriptChanged Then
            Select Case MsgBox("Do you wish to save any changes to the current script?", vbYesNoCancel + vbExclamation, "New Script")
                Case Is = MsgBoxResult.Cancel
                    Exit Sub
                Case Is = MsgBoxResult.Yes
                    mnuFileSave.PerformClick()
            End Select
        End If

        ' The starter script is a comment header stamped with today's date, followed by a blank
        ' line.
        txtScript.Text = "; Name: <title>" & vbCrLf & "; Date: " & Format(Now(), "dd MMM yyyy") & vbCrLf & "; User: <author>" & vbCrLf & vbCrLf
        ' Puts the caret after the header so typing continues below it.
        txtScript.SelectionStart = txtScript.TextLength
        _ScriptChanged = False

        ' The "No File" sentinel makes the next Save act as Save As.
        stbPreview.Panels(0).Text = "No File"
        SetTime(0)

    End Sub

    Private Sub mnuEditCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditCut.Click
        txtScript.Cut()
    End Sub

    Private Sub mnuEditCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditCopy.Click
        txtScript.Copy()
    End Sub

    Private Sub mnuEditPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditPaste.Click
        txtScript.Paste()
    End Sub

    Private Sub mnuEditGotoTimeMarker_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles mnuEditGotoTimeMarker.Popup
        BuildTimeMarkerMenu(mnuEditGotoTimeMarker.MenuItems)
    End Sub

    Private Sub GotoTimeMarker_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Each bus stream is queried in turn using the menu item's MergeOrder as both arguments.
        ' The first marker found is selected, and bus 0 takes precedence over bus 1.
        Dim selectedMarkers As MarkerCollection
        For n As Integer = 0 To 1
            ' sender is late-bound here, so any sender without a MergeOrder member fails at run
            ' time.
            selectedMarkers = _TG.Streams(n).Markers.GetMarkers(sender.MergeOrder, sender.MergeOrder)
            If selectedMarkers.Count > 0 Then
                SelectMarker(selectedMarkers.Marker(0), True)
                Exit For
            End If
        Next
    End Sub

    Private Sub mnuFileSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileSave.Click
        ' The status panel text doubles as the current file path.
        If stbPreview.Panels(0).Text = "No File" Then
            mnuFileSaveAs.PerformClick()
        Else
            Save(stbPreview.Panels(0).Text)
        End If
    End Sub

    Private Sub mnuFileSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileSaveAs.Click
        Dim sfd As New SaveFileDialog

        With sfd
            .Title = "Enter Script Name:"
            .Filter = "Text File|*.txt"

            ' Show the Box and Then Save
            If .ShowDialog() = DialogResult.OK Then
                Save(.FileName)
            End If
        End With
    End Sub

    Private Sub mnuCommandsCYCLEPERIOD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCommandsCYCLEPERIOD.Click, mnuCommandsCYCLEPERIOD.Click
        ' Each command handler below replaces the clipboard contents with a template and then
        ' pastes it, so the template replaces any selection in txtScript or is inserted at the
        ' caret.
        Clipboard.SetDataObject("; The cycle period for this traffic is 1 millisecond" & vbCrLf & "cycleperiod 1" & vbCrLf & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsCYCLECOUNT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCommandsCYCLECOUNT.Click, mnuCommandsCYCLECOUNT.Click
        Clipboard.SetDataObject("; This traffic will loop 10 times before stopping" & vbCrLf & "cyclecount 10" & vbCrLf & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsBUS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsBUS.Click, lblCommandsBUS.Click
        Clipboard.SetDataObject("bus b" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub lblCommandsMSG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCommandsMSG.Click
        Clipboard.SetDataObject("msg Message" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsCW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsCW.Click, lblCommandsCW.Click
        Clipboard.SetDataObject("cw 0/r/1/1" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsDW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsDW.Click, lblCommandsDW.Click
        Clipboard.SetDataObject("dw 0" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsSW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsSW.Click, lblCommandsSW.Click
        Clipboard.SetDataObject("sw 0/0" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub lblCommandsEOM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCommandsEOM.Click
        Clipboard.SetDataObject("eom" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub lblCommandsTM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblCommandsTM.Click
        Clipboard.SetDataObject("tm Marker" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsGAP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsGAP.Click, lblCommandsGAP.Click
        Clipboard.SetDataObject("gap 5" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsIMG_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsIMG.Click, lblCommandsIMG.Click
        Clipboard.SetDataObject("img" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuEditCommandRES_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditCommandRES.Click, lblCommandsRES.Click
        Clipboard.SetDataObject("resp" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsSVC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsSVC.Click
        Clipboard.SetDataObject("svc -10" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsBIT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsBIT.Click, lblCommandsSET.Click
        Clipboard.SetDataObject("set 0.5 hi" & vbCrLf)

        txtScript.Paste()
    End Sub

#Region " Command Buttons "

    ' Command Buttons

    Private Sub mnuCommandsBCRT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsMessagesBCRT.Click, lblCommandsBCRT.Click
        ' Word order follows 1553 BC-to-RT framing: the command word and its data words come
        ' first, then the RT response and status word.
        Clipboard.SetDataObject("; Bus Controller to RT Message" & vbCrLf & "msg BC->RT Message" & vbCrLf & "cw 0/r/1/4" & vbCrLf & _
        "dw 0 x4" & vbCrLf & "res" & vbCrLf & "sw 0/0" & vbCrLf & "eom" & vbCrLf & vbCrLf & "img" & vbCrLf & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsRTBC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsMessagesRTBC.Click, lblCommandsRTBC.Click
        ' For RT-to-BC, the response and status word come before the transmitted data words.
        Clipboard.SetDataObject("; RT to Bus Controller Message" & vbCrLf & "msg RT->BC Message" & vbCrLf & "cw 0/t/1/4" & vbCrLf & _
        "res" & vbCrLf & "sw 0/0" & vbCrLf & "dw 0 x4" & vbCrLf & "eom" & vbCrLf & vbCrLf & "img" & vbCrLf & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandsRTRT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsMessagesRTRT.Click, lblCommandsRTRT.Click
        ' RT-to-RT sends the receive command and then the transmit command. The transmitting RT
        ' answers with status and data, and the receiving RT then answers with its own status.
        Clipboard.SetDataObject("; RT to RT Message" & vbCrLf & "msg RT->RT Message" & vbCrLf & "cw 0/r/1/4" & vbCrLf & "cw 0/t/1/4" & vbCrLf & _
        "res" & vbCrLf & "sw 0/0" & vbCrLf & "dw 0 x4" & vbCrLf & "res" & vbCrLf & "sw 0/0" & vbCrLf & "eom" & vbCrLf & vbCrLf & _
        "img" & vbCrLf & vbCrLf)

        txtScript.Paste()
    End Sub

#End Region

    Private Sub mnuCommandsCOMMENT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandsCOMMENT.Click
        Clipboard.SetDataObject("; Comment" & vbCrLf)

        txtScript.Paste()
    End Sub

    Private Sub mnuCommandEND_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCommandEND.Click
        Clipboard.SetDataObject("; Traffic definitions following this statement will be ignored" & vbCrLf & "end" & vbCrLf)

        txtScript.Paste()
    End Sub

    ' File
    Private Sub mnuFileImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileImport.Click
        Dim pkgFile As New OpenFileDialog

        ' Get File to Import
        With pkgFile

            .Title = "Select Package File:"
            ' Starts browsing in the user's documents folder.
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            .Filter = "Packages (*.zpa, *.xpa)|*.zpa;*.xpa"

            ' Show the Box and Then Import
            If .ShowDialog() = DialogResult.OK Then
                ' Lets the closing dialog repaint the form before the conversion runs on the UI
                ' thread.
                Application.DoEvents()
                ConvertPacketToScript(.FileName)
            End If
        End With
    End Sub

    ' Edit Menu
    ' = = = = =

    Private Sub mnuEditClearScript_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditClearScript.Click
        txtScript.Clear()
    End Sub

    ' Help Menu
    ' = = = == =

    Private Sub mnuHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click
        ShowHelp()
    End Sub

    Private Sub mnuViewZoomSignal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewZoomSignal.Click
        ' The maximum zoom reaches the bit-drawing range of RedrawTraffic when Maximum is at least
        ' 80.
        tbrZoom.Value = tbrZoom.Maximum
    End Sub

    Private Sub mnuViewZoomWord_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewZoomWord.Click
        ' 30 lies in the word-marker band, which is at least 20 and below 80, so words show
        ' without individual bits.
        tbrZoom.Value = 30
    End Sub

    Private Sub mnuViewZoomMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewZoomMessage.Click
        ' Minimum is below 20, so message and gap markers are shown.
        tbrZoom.Value = tbrZoom.Minimum
    End Sub

#Region " Script "

    ''' <summary>
    ''' Rebuilds both bus paths and the word, message and time marker lists from _TG. Supress skips
    ''' the Invalidate so a caller can batch several redraws into one paint.
    ''' </summary>
    Private Sub RedrawTraffic(Optional ByVal Supress As Boolean = False)
        Dim topLeft(1), bottomRight(1) As PointF
        Dim offset As Single = 0
        Dim trafficOffset(1) As Single
        Dim showGaps As Boolean
        Dim i, bus As Integer
        Dim BusStream As Stream

        showGaps = True

        _Loading = LOADING_OBJECT.NONE

        ' Clear everything from display
        _Path(0).Reset()

        ' The marker collections are cleared as well, because they are refilled from the streams
        ' on every redraw.
        _Path(1).Reset()

        _MessageMarkers.Clear()
        _WordMarkers.Clear()
        _TimeMarkers.Clear()

        trafficOffset(0) = offset
        trafficOffset(1) = offset

        topLeft(0) = New PointF(0, 0)
        topLeft(1) = New PointF(0, 0)
        bottomRight(0) = New PointF(0, 0)
        bottomRight(1) = New PointF(0, 0)

        ' Draw graph...
        For bus = 0 To 1
            BusStream = _TG.Streams(bus)
            ' At zoom 80 and above each Period becomes a horizontal segment at the height
            ' _VertPos(bus)(Value). Value is used as an index into that bus's height table, so it
            ' must stay within it.
            If tbrZoom.Value >= 80 Then ' display bits
                For i = 0 To BusStream.Periods.Count - 1

                    topLeft(bus).X = trafficOffset(bus)
                    topLeft(bus).Y = _VertPos(bus)(BusStream.Periods(i).Value)

                    ' bottomRight starts at (0,0), which IsEmpty reports, so no connector is drawn
                    ' before the first period. Later connectors form the vertical edges: periods
                    ' (len 2, value 1) then (len 3, value 0) give (0,v1)-(2,v1), then
                    ' (2,v1)-(2,v0), then (2,v0)-(5,v0).
                    If Not bottomRight(bus).IsEmpty Then
                        _Path(bus).AddLine(bottomRight(bus), topLeft(bus))
                    End If

                    bottomRight(bus).X = trafficOffset(bus) + BusStream.Periods(i).Length
                    bottomRight(bus).Y = _VertPos(bus)(BusStream.Periods(i).Value)

                    ' Add Line to Display
                    _Path(bus).AddLine(topLeft(bus), bottomRight(bus))

                    trafficOffset(bus) += BusStream.Periods(i).Length

                Next

                showGaps = False

            Else
                ' Below bit zoom each bus is drawn as a flat baseline spanning the whole generated
                ' length.
                _Path(bus).AddLine(offset, _VertPos(bus)(0), CSng(_TGLength) + offset, _VertPos(bus)(0))
                showGaps = True
            End If

            ' See if View Markers
            For i = 0 To BusStream.Markers.Count - 1

                ' trafficOffset is reused here as the marker's x position.
                trafficOffset(bus) = BusStream.Markers.Marker(i).Start + offset

                ' Toggle Visibility
                BusStream.Markers.Marker(i).Visible = showGaps

                ' Update the Display Position
                BusStream.Markers.Marker(i).Rect = New RectangleF(trafficOffset(bus), _VertPos(bus)(1), BusStream.Markers.Marker(i).Length, _VertPos(bus)(2) - _
                  _VertPos(bus)(1))


                ' Store Marker as Appropriate
                Select Case BusStream.Markers.Marker(i).Type

                    Case MARKER_TYPE.RX_COMMAND_WORD, MARKER_TYPE.TX_COMMAND_WORD, MARKER_TYPE.DATA_WORD, MARKER_TYPE.STATUS_WORD      ' Add to Word Collection
                        _WordMarkers.Add(BusStream.Markers.Marker(i))

                    Case MARKER_TYPE.MESSAGE, MARKER_TYPE.MESSAGE_BC2RT, MARKER_TYPE.MESSAGE_RT2BC, MARKER_TYPE.MESSAGE_RT2RT, MARKER_TYPE.GAP

                        ' Message and gap markers are visible only below zoom 20, the same
                        ' threshold the keyboard and step buttons use.
                        If tbrZoom.Value < 20 Then

                            BusStream.Markers.Marker(i).Visible = True

                        Else

                            BusStream.Markers.Marker(i).Visible = False

                        End If

                        _MessageMarkers.Add(BusStream.Markers.Marker(i))

                    Case MARKER_TYPE.TIME       ' Add Cycle Time to Collection
                        BusStream.Markers.Marker(i).Visible = True

                        _TimeMarkers.Add(BusStream.Markers.Marker(i))
                End Select
            Next

            ' Re-applies the selection of the first selected marker on this bus so it stays
            ' highlighted after the rebuild.
            For i = 0 To BusStream.Markers.Count - 1
                If BusStream.Markers.Marker(i).Selected Then
                    SelectMarker(BusStream.Markers.Marker(i), False)
                    Exit For
                End If
            Next

            BusStream = Nothing

        Next

        If Not Supress Then picBus.Invalidate()

    End Sub

#End Region

#Region " Grid "

    ''' <summary>
    ''' Rebuilds the background grid as vertical lines every 20 px, stepping outward from the centre
    ''' line in both directions and excluding the centre and the picture edges. With centre 400 and
    ''' width 800 this gives 380 down to 20, then 420 up to 780, for 38 paths.
    ''' </summary>
    Private Sub RedrawGrid(Optional ByVal Supress As Boolean = False)
        Dim i As Integer

        i = 0

        If mnuViewGrid.Checked Then
            Dim offset As Integer = GetCentreLinePos()
            Dim newoffset As Integer

            ' Time Scale            
            newoffset = offset - 20
            While newoffset > 0
                ' Resizing on each line leaves the array's upper bound equal to the last index
                ' written.
                ReDim Preserve _PathGrid(i)

                _PathGrid(i) = New GraphicsPath

                _PathGrid(i).AddLine(newoffset, 0, newoffset, picBus.Height)
                _PathGrid(i).CloseFigure()

                newoffset -= 20
                i += 1
            End While

            newoffset = (offset + 20)
            While newoffset < picBus.Width
                ReDim Preserve _PathGrid(i)

                _PathGrid(i) = New GraphicsPath

                _PathGrid(i).AddLine(newoffset, 0, newoffset, picBus.Height)
                _PathGrid(i).CloseFigure()
                newoffset += 20
                i += 1
            End While
        End If

        If Not Supress Then picBus.Invalidate()

    End Sub

    ''' <summary>
    ''' Element 0 holds the centre line with a 2-px-wide, 10-px-tall tab at the top and bottom. Each
    ''' further element is a minor tick every 20 px, 5 px long at the top and 9 px at the bottom.
    ''' </summary>
    Private Sub RedrawCentreLine(Optional ByVal Supress As Boolean = False)
        Dim i As Integer = 0

        If mnuViewCentreLine.Checked Then
            ' This resize does not preserve, so the previous tick paths are discarded before
            ' rebuilding.
            ReDim _PathCentreLine(i)

            _PathCentreLine(i) = New GraphicsPath

            Dim offset As Integer = GetCentreLinePos()

            ' Top marker
            _PathCentreLine(i).AddRectangle(New Rectangle(offset - 1, 0, 2, 10))
            _PathCentreLine(i).CloseFigure()

            ' Centre Line
            _PathCentreLine(i).AddLine(offset, 0, offset, picBus.Height)
            _PathCentreLine(i).CloseFigure()

            ' Bottom marker
            _PathCentreLine(i).AddRectangle(New Rectangle(offset - 1, (picBus.Height - 13), 2, 10))

            ' Minor Ticks
            Dim newoffset As Integer = offset - 20
            While newoffset > 0
                i += 1

                ReDim Preserve _PathCentreLine(i)

                _PathCentreLine(i) = New GraphicsPath

                _PathCentreLine(i).AddLine(newoffset, 0, newoffset, 5)
                _PathCentreLine(i).CloseFigure()

                _PathCentreLine(i).AddLine(newoffset, picBus.Height, newoffset, (picBus.Height - 9))
                _PathCentreLine(i).CloseFigure()

                newoffset -= 20
            End While

            newoffset = (offset + 20)
            While newoffset < picBus.Width
                i += 1

                ReDim Preserve _PathCentreLine(i)

                _PathCentreLine(i) = New GraphicsPath

                _PathCentreLine(i).AddLine(newoffset, 0, newoffset, 5)
                _PathCentreLine(i).CloseFigure()

                _PathCentreLine(i).AddLine(newoffset, picBus.Height, newoffset, (picBus.Height - 9))
                _PathCentreLine(i).CloseFigure()

                newoffset += 20
            End While
        End If

        If Not Supress Then picBus.Invalidate()

    End Sub

#End Region

#Region " Load/Save "

    Private Sub LoadScript(ByVal FileName As String)

        ' A failure to open or read jumps to Err, which reports the file name and closes whatever
        ' was opened.
        On Error GoTo Err

        Dim fsIn As New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
        Dim DataIn As New IO.StreamReader(fsIn)

        ' Read In the Newly Selected File
        txtScript.Text = DataIn.ReadToEnd()
        ' Setting the text is no edit of the user's, so nothing is there to save yet.
        _ScriptChanged = False

        fsIn.Close()
        ' The path shown in the status panel is the one Save later writes back to.
        DataIn.Close()

        ' Show File in Title Bar
        stbPreview.Panels(0).Text = FileName

        ' Redraws from the current _TG streams; the new script text is not parsed here.
        RedrawTraffic()

        Exit Sub

        ' Error Reading File
Err:    MsgBox("Error opening/loading this file (" & FileName & ")...", MsgBoxStyle.Critical, "Cannot Open/Load Script File")
        ' These checks cover a failure in the FileStream constructor, which leaves both objects
        ' Nothing.
        If fsIn IsNot Nothing Then fsIn.Close()
        If DataIn IsNot Nothing Then DataIn.Close()

    End Sub

#End Region


    Private Sub StartGenBitStreamThread()

        ' Restart the bit stream generation process...
        _GenBitStreamThread = New Thread(AddressOf ProcessGenBitStreamThread)
        ' Highest priority keeps bit-stream generation ahead of the UI thread's work.
        _GenBitStreamThread.Priority = ThreadPriority.Highest

        ' While a generation is in progress, this only sets _RestartGen and does not start the
        ' newly created thread.
        If _ProcessGen Then
            _RestartGen = True
        Else
            _GenBitStreamThread.Start()
        End If

    End Sub

End Class
