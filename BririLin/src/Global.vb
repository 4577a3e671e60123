' Starts the program and holds its shared state and helpers. Main opens the FTD2XX device group
' and reads the command-line switches into the public flags. With -x it only sends an x command to
' other running instances; otherwise it shows the Script form modally and calls CloseAll on the
' group once the form returns. The text-box helpers use Win32 messages to get an edit control's
' caret line and the character under a screen point.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ControlChars
Imports Raldemex.Interface.Device
Imports Raldemex.Interface.Device.FTD2XX



Module [Global]
    Public _DeviceManager As New DeviceManager
    Public _DeviceGroup As DeviceGroup
    Public _Patch As String = "d"
    Private Const EM_LINEFROMCHAR As Integer = &HC9
    Private Const EM_LINEINDEX As Integer = &HBB
    Private Const EM_CHARFROMPOS As Integer = &HD7
    Private Structure POINTAPI
        Dim X As Integer
        Dim Y As Integer
    End Structure
    Private Declare Function SendMessage Lib "user32" Alias _
            "SendMessage" (ByVal hWnd As Integer, ByVal wMsg As Integer, _
            ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function SendMessageLong Lib "user32" Alias _
            "SendMessage" (ByVal hWnd As Integer, ByVal wMsg As Integer, _
            ByVal wParam As Integer, ByVal lParam As Integer) As Long

    Private Declare Function PostMessage Lib "user32" Alias _
            "PostMessage" (ByVal hwnd As Integer, ByVal wMsg As Integer, _
            ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Public AutoRun As Boolean = False, AutoHide As Boolean = False, AutoClose As Boolean = False
    Public KillApp As Boolean = False, AutoScript As String = "", PreferredDevice As String = ""

    <STAThread()> _
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.DoEvents()
        _DeviceGroup = _DeviceManager.AddDeviceGroup(DEV_TYPE.FTD2XX)
        _DeviceGroup.Refresh()
        ParseCommandLine()

        If KillApp Then
            SendKillAppMessage()
        Else
            Dim frm As New Script
            frm.ShowDialog()
            _DeviceGroup.CloseAll()
        End If

    End Sub
    Public Function GetTextBoxCurrentLine(ByVal tb As TextBox) As Integer
        Dim res As Integer
        ' wParam -1 asks for the line holding the caret, and the message counts from zero, so one
        ' is added to give a 1-based line.
        res = SendMessage(tb.Handle.ToInt32, EM_LINEFROMCHAR, -1, 0)
        GetTextBoxCurrentLine = res + 1
    End Function
    Public Function TextBoxCursorPos(ByVal tb As TextBox, ByVal X As Single, ByVal Y As Single) As Long
        Dim MyPoint As Point
        MyPoint = tb.PointToClient(New Point(X, Y))
        ' The client point is packed with X in the low word and Y in the high word, so (10, 3)
        ' becomes 196618; masking with 65535 keeps the character index from the low word of the
        ' reply.
        TextBoxCursorPos = SendMessageLong(tb.Handle.ToInt32, EM_CHARFROMPOS, 0, MyPoint.X + (MyPoint.Y * 65536)) And 65535
    End Function
    Public Sub ShowHelp()
        Dim HelpCommand As String
        ' Mid$ keeps the path up to and including its last backslash, so the help file is looked
        ' for in the executable's folder.
        HelpCommand = "hh.exe " & Mid$(Application.ExecutablePath, 1, InStrRev(Application.ExecutablePath, "\")) + "BririLin.chm"
        Try
            Shell(HelpCommand, AppWinStyle.NormalFocus)
        Catch ex As Exception
            MsgBox("An error occured loading the Help file, please check the installation and try again.", MsgBoxStyle.Critical, "Cannot Find Help File")
        End Try
    End Sub
    Public Sub ParseCommandLine()
        Dim SwitchPos As Integer
        Dim CmdLine As String
        ' Padding with spaces lets switches at the very start or end match the space-bounded
        ' patterns.
        CmdLine = " " & Command() & " "
        If InStr(CmdLine, " -r ") > 0 Then
            AutoRun = True
            CmdLine = CmdLine.Replace(" -r ", " ")
        End If
        If InStr(CmdLine, " -h ") > 0 Then
            AutoHide = True
            CmdLine = CmdLine.Replace(" -h ", " ")
        End If
        If InStr(CmdLine, " -c ") > 0 Then
            AutoClose = True
            CmdLine = CmdLine.Replace(" -c ", " ")
        End If
        If InStr(CmdLine, " -x ") > 0 Then
            KillApp = True
            CmdLine = CmdLine.Replace(" -x ", " ")
        End If
        If InStr(CmdLine, " -d ") > 0 Then
            SwitchPos = InStr(CmdLine, " -d ")
            ' SwitchPos is the 1-based place of the space before -d; for " -d Dev1 s.txt " it is
            ' 1, the name starts at 5 and the next space from 6 is at 9, giving length 4 and
            ' "Dev1".
            PreferredDevice = Mid$(CmdLine, SwitchPos + 4, InStr(SwitchPos + 5, CmdLine, " ") - SwitchPos - 4)
            ' Only the switch and the name that follows it are taken out, so a script path that
            ' holds the same text keeps it.
            CmdLine = CmdLine.Replace(" -d ", " ")
            ' The replace shortens the text by three, so the 1-based SwitchPos now equals the
            ' 0-based index where the name starts, and " Dev1 s.txt " becomes "  s.txt ".
            CmdLine = CmdLine.Remove(SwitchPos, PreferredDevice.Length)
        End If

        ' Whatever remains, with quotes dropped and ends trimmed, is taken as the script path.
        CmdLine = CmdLine.Replace("""", "")
        AutoScript = CmdLine.Trim()
    End Sub
    Public Sub SendKillAppMessage()
        Dim Processes() As Process
        Dim myProcess As Process
        Dim KillStr As String, CharIndex As Integer
        Processes = Process.GetProcesses
        ' Trim drops the trailing space when no device was named, leaving "x" and a line feed.
        KillStr = Trim("x" & " " & PreferredDevice) + vbLf
        For Each myProcess In Processes
            If myProcess.HandleCount > 0 Then
                If Not (myProcess.MainWindowTitle = "") Then
                    If (myProcess.ProcessName = "BririLin") Then
                        For CharIndex = 0 To KillStr.Length - 1
                            ' Each character is posted as its own WM_USER message, with its code
                            ' in lParam, to every process named BririLin that has a window title.
                            PostMessage(myProcess.MainWindowHandle.ToInt32, &H400, 0, Asc(KillStr(CharIndex)))
                        Next
                    End If
                End If
            End If
        Next
    End Sub
End Module
