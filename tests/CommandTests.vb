Imports System.Windows.Forms
Imports Raldemex.Interface.Device
Imports Xunit

''' <summary>
''' L11: commands loaded with a configuration are compiled (by the vbnc stand-in) and run against an
''' emulated device.
''' </summary>
Public Class CommandTests

    <Fact>
    Public Sub LoadedCommandsActOnAnEmulatedDevice()
        Dim Manager As New DeviceManager
        Dim Written As New List(Of String)
        Dim Results() As String = Nothing
        ' The library's Unit function looks the device up by name, so every command reaches the
        ' same device through _DeviceManager. The packet collection "run" invokes Send, and "fail"
        ' invokes Fail.
        Assert.Equal(0, Manager.Load(TestFiles.Write("commands.xml", _
            "<devicemanager><commandmanager name=""tools""><library>" & vbLf & _
            "Public Shared Function Unit(ByVal Manager As DeviceManager) As IDevice" & vbLf & "Return Manager.GetDevice(""Unit"")" & vbLf & "End Function" & vbLf & _
            "</library><command name=""Open Unit"">" & vbLf & "Return Unit(_DeviceManager).Open()" & vbLf & _
            "</command><command name=""Send"">" & vbLf & "_Params = New String() {Unit(_DeviceManager).Status.ToString}" & vbLf & "Return Unit(_DeviceManager).Write(New Byte() {1, 2})" & vbLf & _
            "</command><command name=""Fail"">Return 5</command></commandmanager>" & _
            "<packetcolmanager name=""cols""><packetcol name=""run""><item type=""cmd"" name=""Send""/></packetcol>" & _
            "<packetcol name=""fail""><item type=""cmd"" name=""Fail""/></packetcol></packetcolmanager>" & _
            "<devicegroup type=""0""><device serial=""000001"" name=""Unit"" packetcol=""cols""/></devicegroup></devicemanager>")))
        Dim Device As IDevice = Manager.GetDevice("Unit")
        ' Each write is logged as hyphenated hex; for example, the bytes {1, 2} become "01-02".
        AddHandler Device.RawDataWritten, Sub(s, e) Written.Add(BitConverter.ToString(e.Bytes))

        Assert.True(Manager.CommandManager.Compiled)
        ' The command named "Open Unit" is called here as "Open_Unit".
        Assert.Equal(0, Manager.Execute("Open_Unit"))
        Assert.Equal(DEV_STATUS.OPEN, Device.Status)
        Assert.Equal(0, Manager.Execute("Send", Results))
        ' Send fills _Params with the device status, and Execute hands those values back through
        ' Results.
        Assert.Equal(New String() {"OPEN"}, Results)
        Assert.Equal(0, Device.WritePacketCol("run"))
        ' There are two identical entries: one from Execute("Send") and one from the "run"
        ' collection, which runs Send again.
        Assert.Equal(New String() {"01-02", "01-02"}, Written.ToArray)
        ' The Fail command returns 5, and WritePacketCol passes that nonzero result back
        ' unchanged.
        Assert.Equal(5, Device.WritePacketCol("fail"))
        ' No command named "Close" was loaded, so Execute reports it as not found.
        Assert.Equal(DEV_ERROR.COMMAND_NOT_FOUND, CType(Manager.Execute("Close"), DEV_ERROR))
    End Sub

    <Fact>
    Public Sub ACommandThatDoesNotCompileFailsTheLoad()
        Dim Manager As New DeviceManager
        Dim Shown As String = Nothing
        TestFiles.Write("broken.xml", "<commandmanager><command name=""Broken"">" & vbLf & "Return Undeclared" & vbLf & "</command></commandmanager>")
        ' The load shows a modal dialog, so this timer closes the first open form it finds on its
        ' 100 ms tick and records that form's caption; without it, Load would wait on the dialog
        ' and the test would hang.
        Using Closer As New Timer With {.Interval = 100}
            AddHandler Closer.Tick, Sub(s, e)
                                        For Each Open As Form In Application.OpenForms
                                            Shown = Open.Text
                                            Open.Close()
                                            Exit For
                                        Next
                                    End Sub
            Closer.Start()
            ' The device manager file pulls the command file in through its file attribute, so the
            ' compile error surfaces from Manager.Load.
            Assert.Equal(DEV_ERROR.XML_COMMANDS_COMPILE_FAIL, CType(Manager.Load(TestFiles.Write("uses-broken.xml", "<devicemanager><commandmanager file=""broken.xml""/></devicemanager>")), DEV_ERROR))
        End Using
        Assert.Equal("Debug Compile Fail Warning", Shown)
        Assert.False(Manager.CommandManager.Compiled)
        ' Once compilation has failed, any command run reports INVALID.
        Assert.Equal(CInt(Commands.CMD_ERROR.INVALID), Manager.Execute("Broken"))
    End Sub

    <Fact>
    Public Sub ASecondCommandManagerCompilesBesideTheFirst()
        Dim First As New DeviceManager, Second As New DeviceManager

        Assert.Equal(0, First.CommandManager.Load(TestFiles.Write("one.xml", "<commandmanager><command name=""One"">Return 1</command></commandmanager>")))
        Assert.Equal(0, Second.CommandManager.Load(TestFiles.Write("two.xml", "<commandmanager><command name=""Two"">Return 2</command></commandmanager>")))
        ' Each manager keeps its own compiled commands, so loading the second manager leaves the
        ' first manager's One still callable.
        Assert.Equal(1, First.Execute("One"))
        Assert.Equal(2, Second.Execute("Two"))
    End Sub

    <Fact>
    Public Sub BodiesAndLibrariesAreTheirElementsText()
        Dim Manager As New DeviceManager

        ' The library is wrapped in CDATA, while the command escapes & and < as entities; the body
        ' must receive the decoded text for all three conditions to hold and yield 7.
        Assert.Equal(0, Manager.CommandManager.Load(TestFiles.Write("text.xml", "<commandmanager><library><![CDATA[" & vbLf & _
            "Public Shared Function Less(ByVal A As Integer, ByVal B As Integer) As Boolean" & vbLf & "Return A < B" & vbLf & "End Function" & vbLf & "]]></library>" & _
            "<command name=""Join"">" & vbLf & "Return If(""A"" &amp; ""B"" = ""AB"" And Less(1, 2) And 1 &lt; 2, 7, 0)" & vbLf & "</command></commandmanager>")))
        Assert.Equal(7, Manager.Execute("Join"))
    End Sub

End Class
