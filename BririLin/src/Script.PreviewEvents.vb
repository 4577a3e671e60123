' Handles the load, paint, mouse, zoom, navigation and closing events of a bus traffic preview.
' The preview is a horizontal timeline centred on the current time _Time and stretched by _ScaleX.
' Each hit test turns a pixel X into timeline units as (X − pOffset) / _ScaleX, where pOffset is
' half the preview width minus _Time × _ScaleX; this undoes the transform Paint applies, so clicks
' land on the markers that were drawn. While _Loading is not NONE, clicks, drags and time markers
' are ignored and colours are dimmed. At zoom 20 and above, word markers are hit-tested; below
' that, message markers are. _SuppressMouseUp stops a marker click from also ending as a drag.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Threading

Imports Raldemex.Interface.Device
Imports Raldemex.Interface.Databus.Traffic.M1553
Imports Raldemex.Interface.Databus.Traffic

Partial Public Class Script
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets up the drawing formats and the two signal bands, builds the device menu and starts a
    ''' new script. It then sets the command tooltips, and loads AutoScript and minimises the form
    ''' when asked to.
    ''' </summary>
    Private Sub Preview_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        sbpStatus.Icon = New Icon(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(Me.GetType, "Stopped.ico"))
        _MarkerFormat.LineAlignment = StringAlignment.Center
        _MarkerFormat.Alignment = StringAlignment.Center
        _TimeMarkerFormat.LineAlignment = StringAlignment.Center
        _TimeMarkerPen.DashStyle = DashStyle.Dash
        ' _VertPos holds one row per bus half: element 1 is the top of the band, 2 is the bottom
        ' and 0 is the midpoint. With a 400-pixel preview, half 0 spans 30 to 180 with midpoint
        ' 105, and half 1 spans 220 to 370 with midpoint 295, leaving a 40-pixel gap around the
        ' middle.
        ReDim _VertPos(0)(2)
        _VertPos(0)(1) = 30
        _VertPos(0)(2) = (picBus.Height / 2) - 20
        _VertPos(0)(0) = ((_VertPos(0)(2) - _VertPos(0)(1)) / 2) + _VertPos(0)(1)
        ReDim _VertPos(1)(2)
        _VertPos(1)(1) = (picBus.Height / 2) + 20
        _VertPos(1)(2) = picBus.Height - 30
        _VertPos(1)(0) = ((_VertPos(1)(2) - _VertPos(1)(1)) / 2) + _VertPos(1)(1)
        BuildDeviceMenu()
        ' Runs the New menu handler, so the form opens on an empty script before any AutoScript is
        ' loaded below.
        mnuFileNew.PerformClick()

        ' Each tooltip gives the script keyword on its first line, then one line per argument in
        ' the order the command takes them.
        ttpPreview.SetToolTip(lblCommandsCYCLEPERIOD, "cycleperiod" & vbCrLf & _
                              "<0> duration in milliseconds" & vbCrLf & _
                              "[default is traffic length to the nearest millisecond]")
        ttpPreview.SetToolTip(lblCommandsCYCLECOUNT, "cyclecount" & vbCrLf & _
                              "<0> number of iterations (max. 254)" & vbCrLf & _
                              "[default is loop cycle forever]")
        ttpPreview.SetToolTip(lblCommandsBUS, "bus" & vbCrLf & _
                              "<a or b> bus to switch to")
        ttpPreview.SetToolTip(lblCommandsMSG, "msg" & vbCrLf & _
                              "<name> name of message (optional)")
        ttpPreview.SetToolTip(lblCommandsCW, "cw" & vbCrLf & _
                              "<a or b> bus half (optional)" & vbCrLf & _
                              "<RT/DI/SA/WC or Raw Hex Value> word value" & vbCrLf & _
                              "<p> specify bad parity (optional)")
        ttpPreview.SetToolTip(lblCommandsDW, "dw" & vbCrLf & _
                              "<a or b> bus half (optional)" & vbCrLf & _
                              "<Raw Hex Value> word value" & vbCrLf & _
                              "<p> specify bad parity (optional)" & vbCrLf & _
                              "<x0> count of data words")
        ttpPreview.SetToolTip(lblCommandsSW, "sw" & vbCrLf & _
                              "<a or b> bus half (optional)" & vbCrLf & _
                              "<RT/Status Bits or Raw Hex Value> word value" & vbCrLf & _
                              "<p> specify bad parity (optional)")
        ttpPreview.SetToolTip(lblCommandsEOM, "eom" & vbCrLf & _
                              "<none>")
        ttpPreview.SetToolTip(lblCommandsTM, "tm" & vbCrLf & _
                              "<t or m or b> position of marker (optional)" & vbCrLf & _
                              "<name> name of time event (optional)")
        ttpPreview.SetToolTip(lblCommandsGAP, "gap" & vbCrLf & _
                              "<0> duration in bit periods")
        ttpPreview.SetToolTip(lblCommandsIMG, "img" & vbCrLf & _
                              "<0> duration in bit periods (optional)")
        ttpPreview.SetToolTip(lblCommandsRES, "resp" & vbCrLf & _
                              "<0> duration in bit periods (optional)")
        ttpPreview.SetToolTip(lblCommandsSET, "set" & vbCrLf & _
                              "<a or b> bus half (optional)" & vbCrLf & _
                              "<0.0> bit periods to set" & vbCrLf & _
                              "<hi or lo> bit period state")

        If AutoScript <> "" Then
            LoadScript(AutoScript)
            ' Clears the selection that loading leaves in the text box, so a later keystroke does
            ' not replace the loaded script.
            txtScript.SelectionLength = 0
        End If

        If AutoHide Then
            Me.WindowState = FormWindowState.Minimized
        End If

    End Sub

#Region "Main Draw"

    ''' <summary>
    ''' Selects the first marker under the cursor, using word markers when zoomed in and message
    ''' markers otherwise. Setting _SuppressMouseUp stops the MouseUp that follows the click from
    ''' treating it as a drag and moving the time.
    ''' </summary>
    Private Sub picBus_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picBus.Click

        If _Loading = LOADING_OBJECT.NONE Then
            Dim pCursor As Point
            Dim pOffset As Single
            pCursor = picBus.PointToClient(Cursor.Position)
            ' Example: a 600-pixel preview at _Time 100 and _ScaleX 2 gives pOffset 300 − 200 =
            ' 100, so a click at X 300 maps to (300 − 100) / 2 = 100, which is the current time at
            ' the centre.
            pOffset = (picBus.Width / 2) - (_Time * _ScaleX)
            Select Case tbrZoom.Value
                Case Is >= 20
                    For index As Integer = 0 To _WordMarkers.Count - 1
                        If _WordMarkers.Marker(index).Rect.Contains((pCursor.X - pOffset) / _ScaleX, pCursor.Y) Then
                            _SuppressMouseUp = True
                            SelectMarker(_WordMarkers.Marker(index), False)
                            picBus.Invalidate()
                            Exit Sub
                        End If
                    Next index
                Case Else
                    For index As Integer = 0 To _MessageMarkers.Count - 1
                        If _MessageMarkers.Marker(index).Rect.Contains((pCursor.X - pOffset) / _ScaleX, pCursor.Y) Then
                            _SuppressMouseUp = True
                            SelectMarker(_MessageMarkers.Marker(index), False)
                            picBus.Invalidate()
                            Exit Sub
                        End If
                    Next index
            End Select
        End If

    End Sub

    ''' <summary>
    ''' At word zoom, every word marker that contains the point is passed to LoadWordMangler,
    ''' because the loop does not stop at the first hit. At message zoom, the first message hit
    ''' moves the view to that message's start.
    ''' </summary>
    Private Sub picBus_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles picBus.DoubleClick

        If _Loading = LOADING_OBJECT.NONE Then
            Dim pCursor As Point
            Dim pOffset As Single
            pCursor = picBus.PointToClient(Cursor.Position)
            pOffset = (picBus.Width / 2) - (_Time * _ScaleX)
            Select Case tbrZoom.Value
                Case Is >= 20
                    For index As Integer = 0 To _WordMarkers.Count - 1
                        If _WordMarkers.Marker(index).Rect.Contains((pCursor.X - pOffset) / _ScaleX, pCursor.Y) Then
                            _SuppressMouseUp = True
                            LoadWordMangler(_WordMarkers.Marker(index))
                        End If
                    Next index
                Case Else
                    For index As Integer = 0 To _MessageMarkers.Count - 1
                        If _MessageMarkers.Marker(index).Rect.Contains((pCursor.X - pOffset) / _ScaleX, pCursor.Y) Then
                            _SuppressMouseUp = True
                            SetTime(_MessageMarkers.Marker(index).Start)
                            Exit For
                        End If
                    Next index
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the pixel-space centre line and grid and recomputes the visible time window. Status
    ''' panel 0 then takes the form width left over after panel 1.
    ''' </summary>
    Private Sub Preview_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        RedrawCentreLine(False)
        RedrawGrid(False)
        GetWindowTimes()
        stbPreview.Panels(0).Width = Me.Width - stbPreview.Panels(1).Width

    End Sub

    Private Sub picBus_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles picBus.Resize

        ' The form's Resize can come before the preview has its final size, so the pixel paths
        ' follow the preview's own size too.
        RedrawCentreLine(False)
        RedrawGrid(False)

    End Sub

    Private Sub Preview_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        ' The first activation after loading moves the state from FORM to NONE, which turns on
        ' clicks, drags and time-marker drawing.
        If _Loading = LOADING_OBJECT.FORM Then _Loading = LOADING_OBJECT.NONE

    End Sub

    ''' <summary>
    ''' Drawing runs in three coordinate spaces. The grid and centre line are drawn in plain pixels.
    ''' Signal paths, word and message markers and the selection outline are drawn scaled and
    ''' shifted. Time markers are only shifted, so their labels are not stretched. The loading text
    ''' and the sunken border are drawn last, in plain pixels, on top of everything.
    ''' </summary>
    Private Sub picBus_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picBus.Paint

        Dim pGraphics As Graphics
        Dim pOffset As Single = (picBus.Width / 2) - (_Time * _ScaleX)
        Dim pRect As Rectangle
        Dim pSelected As RectangleF

        pGraphics = e.Graphics

        pGraphics.SmoothingMode = SmoothingMode.AntiAlias
        pGraphics.TextRenderingHint = TextRenderingHint.AntiAlias

        If _Loading <> LOADING_OBJECT.NONE Then picBus.Cursor = Cursors.WaitCursor
        pGraphics.ResetTransform()

        If mnuViewGrid.Checked And Not _PathGrid Is Nothing Then
            For index As Integer = 0 To _PathGrid.Length - 1
                pGraphics.DrawPath(New Pen(GetColor(Color.DarkGreen)), _PathGrid(index))
            Next index
        End If

        If mnuViewCentreLine.Checked And Not _PathCentreLine Is Nothing Then
            For index As Integer = 0 To _PathCentreLine.Length - 1
                pGraphics.DrawPath(New Pen(Color.Yellow, 1), _PathCentreLine(index))
            Next index
        End If

        ' The translation is appended after the scale, so a timeline X becomes X × _ScaleX +
        ' pOffset. This is the mapping the mouse handlers invert.
        pGraphics.ScaleTransform(_ScaleX, 1)
        pGraphics.TranslateTransform(pOffset, 0, MatrixOrder.Append)

        ' One path for each of the two bus halves laid out by _VertPos.
        For index As Integer = 0 To 1
            pGraphics.DrawPath(OnePixelPen(New Pen(GetColor(Color.Lime))), _Path(index))
        Next index

        ' pSelected starts as an empty rectangle, so no outline is drawn when nothing is selected.
        ' Message markers are scanned after word markers, so a selected message's rectangle
        ' replaces a selected word's.
        For index As Integer = 0 To _WordMarkers.Count - 1
            If _WordMarkers.Marker(index).Visible Then pGraphics.FillRectangle(GetMarkerBrush(_WordMarkers.Marker(index)), _WordMarkers.Marker(index).Rect)
            If _WordMarkers.Marker(index).Selected Then pSelected = _WordMarkers.Marker(index).Rect
        Next

        For index As Integer = 0 To _MessageMarkers.Count - 1
            If _MessageMarkers.Marker(index).Visible Then
                pGraphics.DrawRectangle(OnePixelPen(GetMarkerPen(_MessageMarkers.Marker(index))), _MessageMarkers.Marker(index).Rect.X, _MessageMarkers.Marker(index).Rect.Y, _MessageMarkers.Marker(index).Rect.Width, _MessageMarkers.Marker(index).Rect.Height)
                pGraphics.FillRectangle(GetMarkerBrush(_MessageMarkers.Marker(index)), _MessageMarkers.Marker(index).Rect)
            End If
            If _MessageMarkers.Marker(index).Selected Then pSelected = _MessageMarkers.Marker(index).Rect
        Next

        ' The outline reaches 2 units above and below the marker so it stays visible around a
        ' filled rectangle.
        If Not pSelected.IsEmpty Then pGraphics.DrawRectangle(OnePixelPen(New Pen(GetColor(Color.White))), pSelected.X, pSelected.Y - 2, pSelected.Width, pSelected.Height + 4)

        ' Only the shift stays in effect here, so each time marker's X is scaled by hand. Example:
        ' Rect.X 50 at _ScaleX 2 draws at 100 + pOffset, with text at normal size.
        pGraphics.ResetTransform()
        pGraphics.TranslateTransform(pOffset, 0, MatrixOrder.Append)

        If _Loading = LOADING_OBJECT.NONE Then
            For index As Integer = 0 To _TimeMarkers.Count - 1
                If _TimeMarkers.Marker(index).Visible Then
                    pGraphics.DrawLine(_TimeMarkerPen, _TimeMarkers.Marker(index).Rect.X * _ScaleX, 0, _TimeMarkers.Marker(index).Rect.X * _ScaleX, picBus.Height)
                    Dim pPos As Single
                    ' The label's height follows the marker subtype: 20 pixels from the top, 20
                    ' from the bottom, or mid-height for any other subtype.
                    Select Case _TimeMarkers.Marker(index).SubType
                        Case MARKER_SUBTYPE.TOP : pPos = 20
                        Case MARKER_SUBTYPE.BOTTOM : pPos = picBus.Height - 20
                        Case Else : pPos = picBus.Height / 2
                    End Select
                    pGraphics.DrawString(_TimeMarkers.Marker(index).Text, _TimeMarkerFont, _TimeMarkerBrush, _TimeMarkers.Marker(index).Rect.X * _ScaleX, pPos, _TimeMarkerFormat)
                End If
            Next index
        End If

        Select Case _Loading
            ' The transform is reset so the message sits at the centre of the visible preview,
            ' whatever the current time and zoom.
            Case LOADING_OBJECT.SCRIPT : pGraphics.ResetTransform() : pGraphics.DrawString("Loading script...", _MarkerFont, _MarkerBrush, picBus.Width / 2, picBus.Height / 2, _MarkerFormat)
            Case LOADING_OBJECT.TRAFFIC : pGraphics.ResetTransform() : pGraphics.DrawString("Downloading traffic...", _MarkerFont, _MarkerBrush, picBus.Width / 2, picBus.Height / 2, _MarkerFormat)
        End Select

        picBus.Cursor = Cursors.Default

        pRect.X = 0
        pRect.Y = 0
        pRect.Width = picBus.Width
        pRect.Height = picBus.Height
        System.Windows.Forms.ControlPaint.DrawBorder3D(e.Graphics, pRect, Border3DStyle.Sunken)
        pGraphics = Nothing

    End Sub

    ''' <summary>
    ''' Every colour drawn through this method is darkened with ControlPaint.Dark while _Loading is
    ''' not NONE, so the whole view appears dimmed during a load.
    ''' </summary>
    Private Function GetColor(ByVal Color As Color) As Color

        If _Loading = LOADING_OBJECT.NONE Then
            Return Color
        Else
            Return ControlPaint.Dark(Color)
        End If

    End Function

    ''' <summary>
    ''' Response (status) words use a checkerboard hatch over transparent, so they look different
    ''' from solid command and data words of the same colour.
    ''' </summary>
    Private Function GetMarkerBrush(ByVal Marker As Marker) As Brush

        ' Colours match GetMarkerPen: command words red, data and status words green, messages of
        ' every kind magenta, gaps blue. Any other type gets a transparent brush and so shows
        ' nothing.
        Select Case Marker.Type
            Case MARKER_TYPE.RX_COMMAND_WORD, MARKER_TYPE.TX_COMMAND_WORD : Return New SolidBrush(GetColor(Color.Red))
            Case MARKER_TYPE.DATA_WORD : Return New SolidBrush(GetColor(Color.Green))
            Case MARKER_TYPE.MESSAGE, MARKER_TYPE.MESSAGE_BC2RT, MARKER_TYPE.MESSAGE_RT2BC, MARKER_TYPE.MESSAGE_RT2RT : Return New SolidBrush(GetColor(Color.Magenta))
            Case MARKER_TYPE.GAP : Return New SolidBrush(GetColor(Color.Blue))
            Case MARKER_TYPE.STATUS_WORD : Return New HatchBrush(HatchStyle.SmallCheckerBoard, GetColor(Color.Green), Color.Transparent)
            Case Else : Return New SolidBrush(Color.Transparent)
        End Select

    End Function

    ''' <summary>
    ''' The pen, narrowed by the X zoom of the signal transform so that it draws one pixel wide.
    ''' </summary>
    Private Function OnePixelPen(ByVal Pen As Pen) As Pen

        ' The pen's own transform is changed and the same pen is returned. Example: at _ScaleX 4
        ' the pen is scaled by 0.25 across, and the drawing scale of 4 brings it back to one
        ' pixel.
        Pen.ScaleTransform(1 / _ScaleX, 1)
        Return Pen

    End Function

    Private Function GetMarkerPen(ByVal Marker As Marker) As Pen

        ' Status words get a plain green outline here, while the checkerboard hatch comes only
        ' from GetMarkerBrush.
        Select Case Marker.Type
            Case MARKER_TYPE.RX_COMMAND_WORD, MARKER_TYPE.TX_COMMAND_WORD : Return New Pen(GetColor(Color.Red))
            Case MARKER_TYPE.DATA_WORD : Return New Pen(GetColor(Color.Green))
            Case MARKER_TYPE.MESSAGE, MARKER_TYPE.MESSAGE_BC2RT, MARKER_TYPE.MESSAGE_RT2BC, MARKER_TYPE.MESSAGE_RT2RT : Return New Pen(GetColor(Color.Magenta))
            Case MARKER_TYPE.GAP : Return New Pen(GetColor(Color.Blue))
            Case MARKER_TYPE.STATUS_WORD : Return New Pen(GetColor(Color.Green))
            Case Else : Return New Pen(Color.Transparent)
        End Select

    End Function

#End Region

#Region "Script"

    Private Sub timScriptUpdate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timScriptUpdate.Tick

        ' Each tick starts one bit-stream generation and then stops the timer. The timer runs
        ' again only when the next text change starts it.
        StartGenBitStreamThread()
        timScriptUpdate.Stop()

    End Sub

    Private Sub txtScript_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtScript.TextChanged

        ' The timer runs only when dynamic update is checked. The selection is cleared because
        ' markers from the previous text no longer match it. _ScriptChanged is what later triggers
        ' the save prompt on closing.
        If mnuEditDynamicUpdate.Checked Then timScriptUpdate.Start()
        _TG.ClearMarkerSelection()
        lblInfo.Text = "<none selected>"
        _ScriptChanged = True

    End Sub

    Private Sub txtScript_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtScript.DoubleClick

        ' Jump to the nearest preceding marker associated with the specified text line
        Dim pLine As Integer = GetTextBoxCurrentLine(txtScript) - 1
        Dim pMarker As Marker = _LineMap(pLine)
        For index As Integer = pLine To 0 Step -1
            pMarker = _LineMap(index)
            If Not pMarker Is Nothing Then
                SelectMarker(pMarker, False)
                SetTime(pMarker.Start)
                Exit For
            End If
        Next index

    End Sub

    Private Sub Preview_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Dim pDevice As Raldemex.Interface.Device.FTD2XX.Device = GetSelectedDevice()

        ' Running traffic is stopped through the menu handler before closing, and only while there
        ' are devices and the Stop item is enabled. A fixed three-byte command is then written to
        ' the selected device, if there is one.
        If _DeviceGroup.Count > 0 And mnuTrafficStop.Enabled Then mnuTrafficStop.PerformClick()
        If Not pDevice Is Nothing Then pDevice.Write(New Byte() {&HF0, &H0, &H0}, 0)

        ' The prompt is skipped when AutoClose is set. Yes saves before closing, Cancel keeps the
        ' form open through e.Cancel, and No closes without saving.
        If _ScriptChanged And Not AutoClose Then
            Select Case MsgBox("Do you wish to save the script before closing?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation, "Save")
                Case MsgBoxResult.Yes : mnuFileSave.PerformClick()
                Case MsgBoxResult.Cancel : e.Cancel = True
                Case Else :
            End Select
        End If

    End Sub

#End Region

#Region "Mouse Navigation and Control"

    Private Sub picBus_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picBus.MouseWheel

        ' Wheel down zooms out and wheel up zooms in by SmallChange, clamped to the trackbar
        ' range. Example: with a minimum of 0 and SmallChange 10, a value of 5 goes to 0 rather
        ' than −5.
        If e.Delta < 0 Then
            If tbrZoom.Value - tbrZoom.SmallChange < tbrZoom.Minimum Then
                tbrZoom.Value = tbrZoom.Minimum
            Else
                tbrZoom.Value -= tbrZoom.SmallChange
            End If
        Else
            If tbrZoom.Value + tbrZoom.SmallChange > tbrZoom.Maximum Then
                tbrZoom.Value = tbrZoom.Maximum
            Else
                tbrZoom.Value += tbrZoom.SmallChange
            End If
        End If

    End Sub

    Private Sub picBus_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picBus.MouseDown

        ' Records the pixel X and the time at the start of a possible drag, which MouseUp and
        ' MouseMove use. The right button also opens the goto menu at the cursor.
        If _Loading = LOADING_OBJECT.NONE Then
            _Scroll = e.X
            _ScrollValue = _Time
            If e.Button = Windows.Forms.MouseButtons.Right Then mnuGoto.Show(sender, New Point(e.X, e.Y))
        End If

    End Sub

    Private Sub picBus_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picBus.MouseUp

        If _Loading = LOADING_OBJECT.NONE Then
            ' Dragging moves the time opposite to the mouse: the pixel distance is divided by
            ' _ScaleX and taken from the starting time. Example: starting at time 1000, a drag
            ' from X 300 to X 400 at _ScaleX 2 gives 1000 − 50 = 950.
            If (e.Button = MouseButtons.Left) AndAlso (_Scroll >= 0) AndAlso Not _SuppressMouseUp Then
                SetTime(_ScrollValue - ((e.X - _Scroll) / _ScaleX))
            End If
            ' These resets run on every mouse-up while idle, so a suppressed click affects only
            ' one release. _Scroll −1 means no drag is in progress.
            _SuppressMouseUp = False
            _Scroll = -1
        End If

    End Sub

    ''' <summary>
    ''' While the left button drags, the label previews the time the drag would set, but only inside
    ''' 0 to _TGLength. Otherwise, the cursor becomes an arrow over a marker at the current zoom
    ''' level and a horizontal-move cursor elsewhere.
    ''' </summary>
    Private Sub picBus_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picBus.MouseMove

        Dim pTime As Integer
        Dim pOffset As Single
        pOffset = (picBus.Width / 2) - (_Time * _ScaleX)

        If _Loading = LOADING_OBJECT.NONE Then

            picBus.Cursor = Cursors.NoMoveHoriz

            If e.Button = MouseButtons.Left AndAlso _Scroll >= 0 Then
                pTime = _ScrollValue - ((e.X - _Scroll) / _ScaleX)
                ' pTime is an Integer, so the previewed time is a whole number even though it is
                ' formatted with three decimals.
                If (pTime >= 0) And (pTime <= _TGLength) Then lblTime.Text = Format(pTime, "0.000") & "µs of " & Format(_TGLength, "0.000") & "µs"
            Else
                Select Case tbrZoom.Value
                    Case Is >= 20
                        For index As Integer = 0 To _WordMarkers.Count - 1
                            If _WordMarkers.Marker(index).Rect.Contains((e.X - pOffset) / _ScaleX, e.Y) Then picBus.Cursor = Cursors.Arrow : Exit Sub
                        Next index
                    Case Else
                        For index As Integer = 0 To _MessageMarkers.Count - 1
                            If _MessageMarkers.Marker(index).Rect.Contains((e.X - pOffset) / _ScaleX, e.Y) Then picBus.Cursor = Cursors.Arrow : Exit Sub
                        Next index
                End Select
            End If

        End If

    End Sub

    Private Sub tbrZoom_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbrZoom.ValueChanged

        ' The trackbar value is rounded down to a multiple of ten, and 0 becomes 1 so the scale is
        ' never zero. Scale is that value / 20. Example: 37 gives 30 and a scale of 1.5; 5 gives 1
        ' and a scale of 0.05. Moves within the same ten change nothing.
        Dim pValue As Integer = tbrZoom.Value - (tbrZoom.Value Mod 10)
        If pValue = 0 Then pValue = 1
        If _ScaleX <> pValue / 20 Then
            _ScaleX = pValue / 20
            GetWindowTimes()
            ' The level is chosen from the raw trackbar value: 80 and above for signals, 20 and
            ' above for words, messages below that. A full redraw happens only when the level
            ' changes, since both statements after Then belong to the single-line If.
            Select Case tbrZoom.Value
                Case Is >= 80 : If _ZoomLevel <> ZOOM_LEVEL.SIGNALS Then RedrawAll(True) : _ZoomLevel = ZOOM_LEVEL.SIGNALS
                Case Is >= 20 : If _ZoomLevel <> ZOOM_LEVEL.WORDS Then RedrawAll(True) : _ZoomLevel = ZOOM_LEVEL.WORDS
                Case Else : If _ZoomLevel <> ZOOM_LEVEL.MESSAGES Then RedrawAll(True) : _ZoomLevel = ZOOM_LEVEL.MESSAGES
            End Select
            picBus.Invalidate()
        End If

    End Sub

    Private Sub txtScript_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtScript.KeyDown

        ' Ctrl+A selects the whole script.
        If e.KeyCode = Keys.A And e.Control Then
            ' Under Mono, SelectAll from an empty selection on the empty last line selects nothing,
            ' so the selection starts from the top.
            txtScript.Select(0, 0)
            txtScript.SelectAll()
            ' The key goes no further, so the text box does not move the caret afterwards.
            e.SuppressKeyPress = True
        End If

    End Sub

    Private Sub btnMoveEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveEnd.Click

        SetTime(_TGLength)

    End Sub

    Private Sub btnMoveStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveStart.Click

        SetTime(0)

    End Sub

    Private Sub btnMoveNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveNext.Click

        ' The step shrinks as zoom grows: 1 unit at 50 and above, 20 at 20 and above, and 100
        ' below that. btnMovePrevious_Click uses the same steps.
        Select Case tbrZoom.Value
            Case Is >= 50 : SetTime(_Time + 1)
            Case Is >= 20 : SetTime(_Time + 20)
            Case Else : SetTime(_Time + 100)
        End Select

    End Sub

    Private Sub btnMovePrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMovePrevious.Click

        Select Case tbrZoom.Value
            Case Is >= 50 : SetTime(_Time - 1)
            Case Is >= 20 : SetTime(_Time - 20)
            Case Else : SetTime(_Time - 100)
        End Select

    End Sub

    Private Sub btnMoveNextWord_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveNextWord.Click

        ' Scans forward from the last selected word marker for the first command, data, gap or
        ' message marker, skipping status words and any other type.
        Dim pIndex As Integer = _WordMarkers.IndexOf(_LastWordSelectedMarker)
        For index As Integer = pIndex + 1 To _WordMarkers.Count - 1
            With _WordMarkers.Marker(index)
                If .Type = MARKER_TYPE.RX_COMMAND_WORD Or .Type = MARKER_TYPE.TX_COMMAND_WORD Or .Type = MARKER_TYPE.DATA_WORD Or .Type = MARKER_TYPE.GAP Or .Type = MARKER_TYPE.MESSAGE Then
                    SelectMarker(_WordMarkers.Marker(index), True)
                    Exit For
                End If
            End With
        Next index

    End Sub

    Private Sub btnMovePreviousWord_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMovePreviousWord.Click

        ' Unlike the forward scan, this takes the marker just before the current one, whatever its
        ' type. Nothing happens at index 0 or when the last selected marker is not found.
        Dim pIndex As Integer = _WordMarkers.IndexOf(_LastWordSelectedMarker)
        If pIndex > 0 Then SelectMarker(_WordMarkers.Marker(pIndex - 1), True)

    End Sub

    Private Sub btnMoveNextMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveNextMessage.Click

        Dim pIndex As Integer = _MessageMarkers.IndexOf(_LastMessageSelectedMarker)
        ' Moves only when a message is currently selected and it is not the last one.
        If pIndex >= 0 And pIndex <> _MessageMarkers.Count - 1 Then SelectMarker(_MessageMarkers.Marker(pIndex + 1), True)

    End Sub

    Private Sub btnMovePreviousMessage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMovePreviousMessage.Click

        ' Moves only when the selected message is not the first one.
        Dim pIndex As Integer = _MessageMarkers.IndexOf(_LastMessageSelectedMarker)
        If pIndex > 0 Then SelectMarker(_MessageMarkers.Marker(pIndex - 1), True)

    End Sub

#End Region

End Class
