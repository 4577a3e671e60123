Imports System.Windows.Forms
Imports BririLin
Imports Raldemex.Interface.Databus.M1553
Imports Raldemex.Interface.Databus.Traffic
Imports Raldemex.Interface.Databus.Traffic.M1553
Imports Xunit

''' <summary>
''' Drives the Script form through the ScriptDriver helpers, checking its script text, status
''' panels, generator results, file handling and menus.
''' </summary>
Public Class ScriptFormTests

    ''' <summary>
    ''' A complete message script, used both as generated text and as a file to open.
    ''' </summary>
    Private Const BcToRt As String = "cycleperiod 1" & vbCrLf & "msg BC->RT" & vbCrLf & "cw 1/r/2/2" & vbCrLf & "dw 1234 x2" & vbCrLf & _
        "resp" & vbCrLf & "sw 1/0" & vbCrLf & "eom" & vbCrLf & "img" & vbCrLf

    <Fact>
    Public Sub WindowOpensWithTheNewScriptHeaderAndStatusPanels()
        ' Opened with no file, the form shows a new script header and "No File".
        Using Form As Script = OpenScript()
            Assert.StartsWith("; Name: <title>" & vbCrLf & "; Date: ", Form.txtScript.Text)
            Assert.Equal("No File", Form.stbPreview.Panels(0).Text)
            Assert.Equal("No Invalid Commands", Form.stbPreview.Panels(1).Text)
            Assert.Equal("No Errors", Form.stbPreview.Panels(2).Text)
            Assert.Equal("Stopped", Form.sbpStatus.Text)
            Assert.NotNull(Form.sbpStatus.Icon)
            Assert.True(Form.mnuFileDevice.MenuItems(0).Checked)
        End Using
    End Sub

    <Fact>
    Public Sub ScriptRegeneratesIntoBothBusesWithItsLength()
        Using Form As Script = OpenScript()
            ' The script covers bus A, then bus B after "bus b", and ends with set and gap; the
            ' third panel shows the position and the generated length.
            Regenerate(Form, BcToRt & "bus b" & vbCrLf & "cw 3/t/1/1" & vbCrLf & "resp" & vbCrLf & "sw 3/0" & vbCrLf & "dw abcd ; data" & vbCrLf & "set 0.5 hi" & vbCrLf & "gap 10")
            Assert.Equal("No Invalid Commands | No Errors | 0.000µs of 170.500µs", Status(Form))
            Regenerate(Form, "dw a 1234" & vbCrLf & "dw b 1234")
            ' A 1553 word lasts 20 µs, so a length of 20 µs for one word on bus a and one on bus b
            ' shows the two buses run side by side.
            Assert.Equal("0.000µs of 20.000µs", Form.lblTime.Text)
        End Using
    End Sub

    <Fact>
    Public Sub InvalidCommandsAndBadOrMissingFieldsAreCounted()
        Using Form As Script = OpenScript()
            ' bogus is an unknown command and counts as invalid. The other five faulty lines each
            ' count as an error: RT 40 is beyond the 5-bit address range, x is not r or t, dw has
            ' no value, sw has trailing junk, and bus c names no bus.
            Regenerate(Form, BcToRt & "bogus" & vbCrLf & "cw 40/t/1/1" & vbCrLf & "cw 5/x/1/1" & vbCrLf & "dw" & vbCrLf & "sw 1/0 junk" & vbCrLf & "bus c")
            Assert.Equal("1 Invalid Commands | 5 Errors | 0.000µs of 92.000µs", Status(Form))
        End Using
    End Sub

    <Fact>
    Public Sub CommandTemplatesPasteAndRegenerateWithoutErrors()
        Using Form As Script = OpenScript()
            ' Each template is pasted into the script; the four link labels below add msg, eom, tm
            ' and RT->RT text.
            For Each Item As MenuItem In New MenuItem() {Form.mnuCommandsCYCLEPERIOD, Form.mnuCommandsCYCLECOUNT, Form.mnuCommandsBUS, Form.mnuCommandsCW, _
                    Form.mnuCommandsDW, Form.mnuCommandsSW, Form.mnuCommandsGAP, Form.mnuCommandsIMG, Form.mnuEditCommandRES, Form.mnuCommandsSVC, _
                    Form.mnuCommandsBIT, Form.mnuCommandsMessagesBCRT, Form.mnuCommandsMessagesRTBC, Form.mnuCommandsMessagesRTRT, Form.mnuCommandsCOMMENT}
                Item.PerformClick()
            Next
            For Each Link As Control In New Control() {Form.lblCommandsMSG, Form.lblCommandsEOM, Form.lblCommandsTM, Form.lblCommandsRTRT}
                ClickLink(Link)
            Next
            Form.mnuCommandEND.PerformClick()
            ' The RT->RT template starts with a receive command word and then a transmit command
            ' word.
            Assert.Contains("cw 0/r/1/4" & vbCrLf & "cw 0/t/1/4", Form.txtScript.Text)
            Assert.EndsWith("tm Marker" & vbCrLf & "; RT to RT Message" & vbCrLf & "msg RT->RT Message" & vbCrLf & "cw 0/r/1/4" & vbCrLf & "cw 0/t/1/4" & vbCrLf & _
                "res" & vbCrLf & "sw 0/0" & vbCrLf & "dw 0 x4" & vbCrLf & "res" & vbCrLf & "sw 0/0" & vbCrLf & "eom" & vbCrLf & vbCrLf & "img" & vbCrLf & vbCrLf & _
                "; Traffic definitions following this statement will be ignored" & vbCrLf & "end" & vbCrLf, Form.txtScript.Text)

            ' Every template together still regenerates with no invalid commands and no errors.
            Form.mnuViewRefresh.PerformClick()
            WaitForGenerator(Form)
            Assert.Equal("No Invalid Commands", Form.stbPreview.Panels(1).Text)
            Assert.Equal("No Errors", Form.stbPreview.Panels(2).Text)
        End Using
    End Sub

    <Fact>
    Public Sub OpenedScriptIsSavedClearedAndEditedThroughTheClipboard()
        ' The file is written first and named when the form opens, so the form loads it.
        Dim File As String = TestFiles.Write("open.txt", BcToRt)
        Using Form As Script = OpenScript(File)
            Assert.Equal(File, Form.stbPreview.Panels(0).Text)
            Assert.Equal(BcToRt, Form.txtScript.Text)

            Form.txtScript.Text = "gap 5" & vbCrLf
            ' Save writes the edited text back to the opened file.
            Form.mnuFileSave.PerformClick()
            Assert.Equal("gap 5" & vbCrLf, IO.File.ReadAllText(File))

            ' Cuts "gap"; pasting at the start restores "gap 5"; copying "gap 5" and pasting at
            ' the end, after the CRLF, adds the second line.
            Form.txtScript.Select(0, 3)
            Form.mnuEditCut.PerformClick()
            Assert.Equal(" 5" & vbCrLf, Form.txtScript.Text)
            Form.txtScript.Select(0, 0)
            Form.mnuEditPaste.PerformClick()
            Form.txtScript.Select(0, 5)
            Form.mnuEditCopy.PerformClick()
            Form.txtScript.Select(Form.txtScript.TextLength, 0)
            Form.mnuEditPaste.PerformClick()
            Assert.Equal("gap 5" & vbCrLf & "gap 5", Form.txtScript.Text)

            Form.mnuEditClearScript.PerformClick()
            Assert.Equal("", Form.txtScript.Text)
        End Using
    End Sub

    <Fact>
    Public Sub HelpContentsRunsTheHelpViewerOnTheShippedHelpFile()
        Dim Viewer As String = TestFiles.Write("hh.exe", "#!/bin/sh" & vbLf & "echo ""$@"" > """ & TestFiles.Folder & "help.txt""" & vbLf)
        Dim Path As String = Environment.GetEnvironmentVariable("PATH")
        Shell("chmod +x " & Viewer, AppWinStyle.Hide, True)
        Environment.SetEnvironmentVariable("PATH", TestFiles.Folder & ":" & Path)
        Try
            Using Form As Script = OpenScript()
                Form.mnuHelpContents.PerformClick()
                ' Polls up to 100 times, 50 ms apart, because the viewer runs on its own.
                For i As Integer = 1 To 100
                    If IO.File.Exists(TestFiles.Folder & "help.txt") AndAlso IO.File.ReadAllText(TestFiles.Folder & "help.txt") <> "" Then Exit For
                    Threading.Thread.Sleep(50)
                Next
            End Using
        Finally
            ' Restored even if the form throws, so later tests see the original PATH.
            Environment.SetEnvironmentVariable("PATH", Path)
        End Try
        Assert.Equal("BririLin.chm", IO.File.ReadAllText(TestFiles.Folder & "help.txt").Trim)
        ' The help file shipped beside the assembly must document the cyclecount command.
        Assert.Contains("cyclecount", IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Script).Assembly.Location), "BririLin.chm")))
    End Sub

    <Fact>
    Public Sub BadParityStaysOnItsOwnWord()
        Using Form As Script = OpenScript()
            ' The p on the first word must not change the second word, which starts at 20 µs.
            Regenerate(Form, "cw 5/r/3/2 p" & vbCrLf & "cw 6/t/1/1")
            Dim Sent As PeriodCollection = CType(Field(Form, "_TG"), Generator).Streams(0).Markers.GetMarkers(20, 20).Marker(0).GetPeriods
            ' 0x3421 is 6/t/1/1 in 1553 fields: RT 00110, transmit 1, subaddress 00001 and word
            ' count 00001.
            Dim Good As PeriodCollection = Generator.GetWordPeriods(New CommandWord(&H3421, BUS.A))

            ' Compares the final period, where the parity bit ends, with a correctly built word.
            Assert.Equal(Good.Periods(Good.Count - 1).Value, Sent.Periods(Sent.Count - 1).Value)
        End Using
    End Sub

    <Fact>
    Public Sub AnEditDuringGenerationRestartsItFromTheTop()
        Using Form As Script = OpenScript()
            ' 2000 words on bus b keep the generator busy long enough for an edit to reach it
            ' mid-run.
            Form.txtScript.Text = "bus b" & vbCrLf & String.Join(vbCrLf, Enumerable.Repeat("dw 1234", 2000))
            Form.mnuViewRefresh.PerformClick()
            ' Waits until the generator has started writing stream 1.
            Do Until CType(Field(Form, "_TG"), Generator).Streams(1).Position > 0
                Threading.Thread.Sleep(1)
            Loop

            Regenerate(Form, "dw 5")
            Assert.Equal("No Invalid Commands | No Errors | 0.000µs of 20.000µs", Status(Form))
            ' Only the new script's single word is left, with nothing kept from the run that was
            ' interrupted.
            Assert.Equal(1, CType(Field(Form, "_TG"), Generator).Streams(0).Markers.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CtrlAOnTheEmptyLastLineSelectsTheWholeScript()
        Using Form As Script = OpenScript()
            ' The caret sits on the empty line after the final CRLF.
            Form.txtScript.Text = "dw 1" & vbCrLf & "dw 2" & vbCrLf
            Form.txtScript.Select(Form.txtScript.TextLength, 0)
            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form.txtScript, New Object() {New KeyEventArgs(Keys.Control Or Keys.A)})
            Assert.Equal(Form.txtScript.Text, Form.txtScript.SelectedText)
        End Using
    End Sub

    <Fact>
    Public Sub AnOpenedScriptHasNothingToSave()
        ' Loading a file's text does not mark the script as changed.
        Using Form As Script = OpenScript(TestFiles.Write("unchanged.txt", BcToRt))
            Assert.False(CBool(Field(Form, "_ScriptChanged")))
        End Using
    End Sub

End Class
