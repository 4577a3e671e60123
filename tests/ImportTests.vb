Imports System.Reflection
Imports System.Windows.Forms
Imports BririLin
Imports Xunit

''' <summary>
''' P9: File > Import Package's conversion of the sample package (tests/data/sample.xpa) through
''' the Zeus_Hardware stand-in, with the Import Settings answered as a user would.
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' The sample package is read from a data folder beside the test assembly.
    ''' </summary>
    Private Shared ReadOnly Sample As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ImportTests).Assembly.Location), "data", "sample.xpa")

    ''' <summary>
    ''' The timer is started before the conversion because its ticks answer the Import dialog while
    ''' ConvertPacketToScript runs; a Windows Forms timer ticks through the UI thread's message
    ''' loop. It stops before calling Answer, so the dialog is answered only once. The conversion is
    ''' non-public, so it is called by reflection, and the script's lines are then returned.
    ''' </summary>
    Private Shared Function Import(ByVal Form As Script, ByVal File As String, ByVal Answer As Action(Of BririLin.Import)) As String()
        Using Driver As New Timer With {.Interval = 50}
            AddHandler Driver.Tick, Sub(s, e)
                                        For Each Open As Form In Application.OpenForms
                                            If TypeOf Open Is BririLin.Import Then
                                                Driver.Stop()
                                                Answer(CType(Open, BririLin.Import))
                                                Exit For
                                            End If
                                        Next
                                    End Sub
            Driver.Start()
            GetType(Script).GetMethod("ConvertPacketToScript", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, New Object() {File})
        End Using
        Return Form.txtScript.Lines
    End Function

    <Fact>
    Public Sub SampleImportWritesEachKindOfMessage()
        Using Form As Script = OpenScript()
            Dim Lines() As String = Import(Form, Sample, Sub(Dialog) Dialog.btnOK.PerformClick())

            ' The first line names the package after a tab.
            Assert.Equal("; Package:" & vbTab & "Sample", Lines(0))
            Assert.Contains("tm Minor Cycle 1", Lines)
            Dim Text As String = String.Join(vbLf, Lines)
            ' Each message is checked as a block of consecutive lines joined by line feeds, so
            ' both the order and the content of its lines must match.
            Assert.Contains(String.Join(vbLf, "msg Mode", "cw 3\r\1\2", "dw 0001" & vbTab & vbTab & "; Mode", "dw 00FF", "resp", "gap 20" & vbTab & vbTab & "; RT 3 status word gap", "eom", "", "img 4"), Text)
            Assert.Contains(String.Join(vbLf, "msg Speed", "cw 5\t\2\2", "resp 6", "sw 5\009" & vbTab & "; RT 5 status word", "dw 1234" & vbTab & vbTab & "; Speed", "dw 5678", "eom"), Text)
            ' After "bus B", the Relay message carries two command words, and each RT answers
            ' after its own resp line.
            Assert.Contains(String.Join(vbLf, "bus B", "", "; Relay", "msg Relay", "cw 3\r\4\1", "cw 5\t\2\1", "resp 6", "sw 5\009" & vbTab & "; RT 5 status word", "dw 1234" & vbTab & vbTab & "; Speed", "resp", "sw 3\000" & vbTab & "; RT 3 status word", "eom"), Text)
            Assert.Contains(String.Join(vbLf, "msg Sync", "cw 31\r\1\1", "dw 0A0A", "eom"), Text)
            ' The minor cycle is padded out with a final gap.
            Assert.Contains("gap 659.5" & vbTab & "; Minor Cycle Padding", Text)

            ' Refresh regenerates the traffic from the imported script. The first 31 characters of
            ' the status bar must report no invalid commands and no errors.
            Form.mnuViewRefresh.PerformClick()
            WaitForGenerator(Form)
            Assert.Equal("No Invalid Commands | No Errors", Status(Form).Substring(0, 31))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutRTDataTheResponsesAreDummyWordsAndCancelKeepsTheScript()
        Using Form As Script = OpenScript()
            Dim Text As String = String.Join(vbLf, Import(Form, Sample, Sub(Dialog)
                                                                          ' Without RT data, a response becomes a plain resp
                                                                          ' line and a status word with no flags, and the RT's
                                                                          ' data words become 0000.
                                                                          Dialog.chkUseRTData.Checked = False
                                                                          Dialog.optUseDummyData.Checked = True
                                                                          Dialog.btnOK.PerformClick()
                                                                      End Sub))
            Assert.Contains(String.Join(vbLf, "msg Speed", "cw 5\t\2\2", "resp", "sw 5\000" & vbTab & "; RT 5 status word", "dw 0000", "dw 0000", "eom"), Text)
            Assert.Contains(String.Join(vbLf, "msg Mode", "cw 3\r\1\2", "dw 0001" & vbTab & vbTab & "; Mode", "dw 00FF", "resp", "sw 3\000" & vbTab & "; RT 3 status word", "eom"), Text)

            ' The script is replaced first, so Cancel can be shown to leave it exactly as it was.
            Form.txtScript.Text = "gap 5"
            Assert.Equal(New String() {"gap 5"}, Import(Form, Sample, Sub(Dialog) Dialog.btnCancel.PerformClick()))
        End Using
    End Sub

End Class
