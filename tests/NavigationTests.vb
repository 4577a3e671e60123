Imports System.Reflection
Imports System.Windows.Forms
Imports BririLin
Imports Raldemex.Interface.Databus.Traffic
Imports Xunit

''' <summary>
''' P5 and P6 through the Script form on a script with messages on both buses and time markers.
''' </summary>
Public Class NavigationTests

    ''' <summary>
    ''' Bus A's BC-&gt;RT message runs from 0 to 88 µs, that is two 20 µs command and data words, 40
    ''' µs of data, an 8 µs response and a 20 µs status word. On bus B, RT-&gt;BC starts at 92 µs,
    ''' and Mid and the 10 µs gap end at 170 µs. The RT-&gt;RT message from 170 to 286 µs sets the
    ''' total.
    ''' </summary>
    Private Shared ReadOnly Lines() As String = {"tm t Start", "msg BC->RT", "cw 1/r/2/2", "dw 1234 x2", "resp", "sw 1/0", "eom", "img", _
        "bus b", "msg RT->BC", "cw 3/t/1/1", "resp", "sw 3/0", "dw abcd ; payload", "eom", "tm m Mid", "gap 10", _
        "bus a", "msg RT->RT", "cw 4/r/1/1", "cw 5/t/2/1", "resp", "sw 5/0", "dw 0f0f", "resp", "sw 4/0", "eom"}

    Private Shared Function Open() As Script
        Dim Form As Script = OpenScript()
        Regenerate(Form, String.Join(vbCrLf, Lines))
        Return Form
    End Function

    <Fact>
    Public Sub MarkersAreSelectedAndSteppedThrough()
        Using Form As Script = Open()
            ' Line index 10, counted from 0, is "cw 3/t/1/1". Selecting it also selects the line's
            ' text in the script box.
            DoubleClickLine(Form, 10)
            Assert.Equal("Command Word 1C21: RT 3 Transmit SA 1 WC 1 on Bus B (92.000µs to 112.000µs)", Form.lblInfo.Text)
            Assert.Equal("cw 3/t/1/1", Form.txtScript.SelectedText)
            Assert.Equal("92.000µs of 286.000µs", Form.lblTime.Text)

            Form.btnMoveNextWord.PerformClick()
            Assert.StartsWith("Data Word ABCD on Bus B (140.000µs", Form.lblInfo.Text)
            Press(Form, Keys.Left Or Keys.Control)
            ' The RT 3 status word, &H1800, starts at 120 µs: the 20 µs command ends at 112, and
            ' the response takes 8 µs.
            Assert.StartsWith("Status Word 1800: RT 3 on Bus B", Form.lblInfo.Text)
            Press(Form, Keys.Right)
            ' From the status word's start at 120 µs, Right moves the time to 121 µs.
            Assert.Equal("121.000µs of 286.000µs", Form.lblTime.Text)
            Press(Form, Keys.Down)
            Assert.Equal(110, Form.tbrZoom.Value)

            Form.mnuViewZoomMessage.PerformClick()
            DoubleClickLine(Form, 1)
            Assert.StartsWith("BC->RT Message BC->RT (0.000µs to 88.000µs)", Form.lblInfo.Text)
            Press(Form, Keys.Right Or Keys.Control)
            ' Control with Right goes to the next message, RT->RT, which starts at 170 µs on bus
            ' A.
            Assert.StartsWith("RT->RT Message RT->RT (170.000µs", Form.lblInfo.Text)
            Form.btnMovePreviousMessage.PerformClick()
            Assert.StartsWith("BC->RT Message", Form.lblInfo.Text)
            Form.btnMoveEnd.PerformClick()
            Assert.Equal("286.000µs of 286.000µs", Form.lblTime.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TimeMarkerMenusListAndGoToTheirMarkers()
        Using Form As Script = Open()
            ' OnPopup is non-public and builds the menu from the time markers, so it is called by
            ' reflection before the items are read.
            GetType(MenuItem).GetMethod("OnPopup", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.mnuEditGotoTimeMarker, New Object() {EventArgs.Empty})
            Assert.Equal(New String() {"Start", "Mid"}, Form.mnuEditGotoTimeMarker.MenuItems.Cast(Of MenuItem).Select(Function(m) m.Text).ToArray)
            Form.mnuEditGotoTimeMarker.MenuItems(1).PerformClick()
            Assert.Equal("Time Marker Mid (160.000µs to 160.000µs)", Form.lblInfo.Text)
            Assert.Equal("160.000µs of 286.000µs", Form.lblTime.Text)

            ' A script with no time markers leaves only a placeholder item in the context menu.
            Regenerate(Form, "gap 5")
            GetType(ContextMenu).GetMethod("OnPopup", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.mnuGoto, New Object() {EventArgs.Empty})
            Assert.Equal("<none defined>", Form.mnuGoto.MenuItems(0).Text)
        End Using
    End Sub

    ''' <summary>
    ''' P6: Enter on the selected word opens the word editor; a transition moved there, and a period
    ''' shortened down to its 20 ns least, rewrite the script line when OK is clicked, and the
    ''' regenerated word carries the changed periods.
    ''' </summary>
    <Fact>
    Public Sub WordEditorRewritesTheLineAndTheWordIsRegeneratedWithIt()
        ' The timer answers the Word dialog that Enter opens, since Press does not return until
        ' that dialog is closed. It records the description, sends the keys, and clicks picOK
        ' through its non-public OnClick.
        Using Form As Script = Open(), Driver As New Timer With {.Interval = 100}
            Dim Description As String = Nothing, Result As DialogResult
            AddHandler Driver.Tick, Sub(s, e)
                                        For Each Open As Form In Application.OpenForms
                                            If TypeOf Open Is Word Then
                                                Driver.Stop()
                                                Description = CType(Open, Word).lblDescription.Text
                                                For Each Key As Keys In {Keys.Right Or Keys.Control}.Concat(Enumerable.Repeat(Keys.Right Or Keys.Control Or Keys.Shift, 100))
                                                    GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Open, New Object() {New KeyEventArgs(Key)})
                                                Next
                                                GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(CType(Open, Word).picOK, New Object() {EventArgs.Empty})
                                                Result = Open.DialogResult
                                                Exit For
                                            End If
                                        Next
                                    End Sub
            ' Line index 13 is the "dw abcd ; payload" line. It is selected before Enter so that
            ' the editor opens on that word.
            DoubleClickLine(Form, 13)
            Driver.Start()
            Press(Form, Keys.Enter)

            Assert.Equal("Data Word ABCD on Bus B (140.000µs to 160.000µs)", Description)
            Assert.Equal(DialogResult.OK, Result)
            ' The edits are written into the line before its comment, which is kept after a tab.
            Assert.Equal("dw abcd [0L1.52083,1H0.02115]" & vbTab & "; payload", Form.txtScript.Lines(13))
            Form.mnuViewRefresh.PerformClick()
            WaitForGenerator(Form)
            ' The form's generator is private, so it is read by field name. Bus B is Streams(1),
            ' and the data word is the marker starting at 140 µs.
            Dim Marker As Marker = CType(Field(Form, "_TG"), Raldemex.Interface.Databus.Traffic.M1553.Generator).Streams(1).Markers.GetMarkers(140, 140).Marker(0)
            ' Both lengths are compared to 5 decimal places, the precision written into the line.
            Assert.Equal(1.52083, Marker.GetPeriods(0).Length, 5)
            Assert.Equal(0.02115, Marker.GetPeriods(1).Length, 5)
            Assert.Equal("No Errors", Form.stbPreview.Panels(2).Text)
        End Using
    End Sub

End Class
