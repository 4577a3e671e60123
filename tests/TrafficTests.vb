Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports BririLin
Imports Raldemex.Interface.Device
Imports Xunit

''' <summary>
''' P7 and P8 through the Script form and the FTD2XX stand-in's device FT0001, the first one the
''' Device menu lists and selects, with the packet definitions the program loads into it.
''' </summary>
Public Class TrafficTests

    ''' <summary>
    ''' Bytes sent to device FT0001 collect in this file; the tests empty it before acting and then
    ''' compare what was written.
    ''' </summary>
    Private Shared ReadOnly Output As String = Environment.GetEnvironmentVariable("FTD2XX_DIR") & "/FT0001.out"

    ''' <summary>
    ''' Used to post WM_USER (&amp;H400) messages to the form, one character per message in lParam.
    ''' </summary>
    Private Declare Function PostMessage Lib "user32" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Opens a Script form with FT0001 selected and open, then regenerates it from the script. The
    ''' output file is emptied last, so only bytes from later clicks are counted.
    ''' </summary>
    Private Shared Function OpenWithDevice(ByVal Script As String) As Script
        Dim Form As Script = OpenScript()
        Dim Device As FTD2XX.Device = [Global]._DeviceGroup.Device("FT0001")
        Assert.Equal("FT0001", Form.mnuFileDevice.MenuItems(0).Text)
        Assert.Equal(DEV_STATUS.OPEN, Device.Status)
        Regenerate(Form, Script)
        IO.File.WriteAllBytes(Output, New Byte() {})
        Return Form
    End Function

    ''' <summary>
    ''' Pumps messages between checks so the form's handlers run on this thread. It gives up
    ''' silently after 300 × 10 ms = 3 s, so callers assert the condition afterwards.
    ''' </summary>
    Private Shared Sub WaitUntil(ByVal Done As Func(Of Boolean))
        For i As Integer = 1 To 300
            If Done() Then Exit Sub
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
    End Sub

    <Fact>
    Public Sub TrafficIsDownloadedAndStartedAndAnF7StopsIt()
        Using Form As Script = OpenWithDevice("cyclecount 2" & vbCrLf & "set a 1 hi" & vbCrLf & "set a 1 lo" & vbCrLf & "gap 2")
            Form.mnuTrafficStart.PerformClick()
            ' The click writes the whole download and start sequence before returning: 23 bytes.
            Assert.Equal(New Byte() {3, &HD8, &H52, 0, 5, 4, &H44, &H88, 0, &HC1, &H52, 0, 0, 5, 0, 1, 0, 9, 2, &HF0, 0, 1, 5}, IO.File.ReadAllBytes(Output))
            Assert.Equal("Started", Form.sbpStatus.Text)
            Assert.True(Form.mnuTrafficStop.Enabled)

            ' Appending to FT0001.in feeds &HF7 to the device as if received, which the form takes
            ' as a stop.
            Using Input As New IO.FileStream(Environment.GetEnvironmentVariable("FTD2XX_DIR") & "/FT0001.in", IO.FileMode.Append)
                Input.WriteByte(&HF7)
            End Using
            WaitUntil(Function() Form.sbpStatus.Text = "Stopped")
            Assert.Equal("Stopped", Form.sbpStatus.Text)
            Assert.True(Form.mnuTrafficStart.Enabled)
            ' The output is still 23 bytes long, so stopping on an incoming F7 writes nothing
            ' further.
            Assert.Equal(23, IO.File.ReadAllBytes(Output).Length)
        End Using
    End Sub

    <Fact>
    Public Sub UncompressedTrafficIsRestartedAndStopped()
        Using Form As Script = OpenWithDevice("set a 1 hi" & vbCrLf & "set a 1 lo" & vbCrLf & "gap 2")
            Form.mnuTrafficCompress.PerformClick()
            Form.mnuTrafficStart.PerformClick()
            Shortcut(Form, Keys.Control Or Keys.Shift Or Keys.F5)
            ' While the traffic runs, F6 still refreshes the view.
            Form.txtScript.Text = "gap 7"
            Shortcut(Form, Keys.F6)
            WaitForGenerator(Form)
            Assert.Equal("0.000µs of 7.000µs", Form.lblTime.Text)
            Form.mnuTrafficStop.PerformClick()
            Dim Started() As Byte = {3, &HD8, &H52, 0, 5, 4, &H44, &H88, 0, 0, &H52, 0, 0, 5, 0, 1, 0, 9, &HFF, &HF0, 0, 1, 5}
            ' Start writes Started, Ctrl+Shift+F5 writes 5 then Started again, and Stop writes a
            ' final 5.
            Assert.Equal(Started.Concat({CByte(5)}).Concat(Started).Concat({CByte(5)}).ToArray, IO.File.ReadAllBytes(Output))
            Assert.Equal("Stopped", Form.sbpStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub HighResolutionTrafficGoesOnBusAOnly()
        Using Form As Script = OpenWithDevice("set a 0.25 hi" & vbCrLf & "gap 0.75")
            Form.mnuTrafficStart.PerformClick()
            Dim Bytes() As Byte = IO.File.ReadAllBytes(Output)
            ' The test checks only the first 10 bytes and everything from index 19 on.
            Assert.Equal(New Byte() {3, &HD8, &H52, 0, 5, 13, &H55, &H55, &H55, 0}, Bytes.Take(10).ToArray)
            Assert.Equal(New Byte() {&H52, 0, 0, 5, 0, 1, 0, 18, &HFF, &HF0, 0, 3, 5}, Bytes.Skip(19).ToArray)

            ' The running traffic stops first (5); then 51 steps of 0.02083 µs make 13 bytes of four.
            Regenerate(Form, "set a 0.25 hi" & vbCrLf & "gap 0.8")
            ' The output is emptied so the next read holds only the bytes from the restart.
            IO.File.WriteAllBytes(Output, New Byte() {})
            Form.mnuTrafficStart.PerformClick()
            Assert.Equal(New Byte() {5, 3, &HD8, &H52, 0, 5, 13}, IO.File.ReadAllBytes(Output).Take(7).ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub KillMessageClosesTheWindowAfterWritingTheStopBytes()
        Dim TimedOut As Boolean = False
        ' If the kill message is never handled, the guard timer closes the form after 5 s and
        ' records TimedOut. It ticks on the UI thread while ShowDialog runs.
        Using Form As Script = NewScript(), Guard As New Timer With {.Interval = 5000}
            AddHandler Guard.Tick, Sub(s, e)
                                       TimedOut = True
                                       Form.Close()
                                   End Sub
            Guard.Start()
            ' Sends the text "x FT0001" and a line feed one character at a time once the window
            ' has a handle.
            AddHandler Form.Shown, Sub(s, e)
                                       IO.File.WriteAllBytes(Output, New Byte() {})
                                       For Each C As Char In "x FT0001" & vbLf
                                           PostMessage(Form.Handle.ToInt32, &H400, 0, AscW(C))
                                       Next
                                   End Sub
            ' Blocks in the dialog's message loop until the form closes.
            Form.ShowDialog()
        End Using
        ' AutoClose is cleared so later tests do not start with it set.
        [Global].AutoClose = False
        Assert.False(TimedOut)
        ' Between Shown and closing, only F0 00 00 was written to the device.
        Assert.Equal(New Byte() {&HF0, 0, 0}, IO.File.ReadAllBytes(Output))
    End Sub

    ''' <summary>
    ''' With no device selected, a message naming one is let go, and a plain "x" still closes.
    ''' </summary>
    <Fact>
    Public Sub KillMessageForADeviceWithNoneSelectedIsIgnored()
        Using Form As Script = NewScript(), Guard As New Timer With {.Interval = 5000}
            AddHandler Guard.Tick, Sub(s, e) Form.Close()
            Guard.Start()
            AddHandler Form.Shown, Sub(s, e)
                                       ' Unchecking every Device menu item leaves no device
                                       ' selected.
                                       For Each Item As MenuItem In Form.mnuFileDevice.MenuItems
                                           Item.Checked = False
                                       Next
                                       For Each C As Char In "x FT0001" & vbLf & "x" & vbLf
                                           PostMessage(Form.Handle.ToInt32, &H400, 0, AscW(C))
                                       Next
                                   End Sub
            Form.ShowDialog()
            ' Stopped here so the guard cannot tick after the form is disposed.
            Guard.Stop()
        End Using
        ' This shows that the plain "x" was handled; it is then reset for later tests.
        Assert.True([Global].AutoClose)
        [Global].AutoClose = False
    End Sub

End Class
