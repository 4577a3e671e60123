Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports BririLin
Imports Raldemex.Interface.Device

''' <summary>
''' Opens and drives BririLin's Script form as Global.Main shows it.
''' </summary>
Friend Module ScriptDriver

    ''' <summary>
    ''' Main's part: the FTD2XX group refreshed, and the script named on the command line.
    ''' </summary>
    Friend Function NewScript(Optional ByVal ScriptFile As String = "") As Script
        If [Global]._DeviceGroup Is Nothing Then [Global]._DeviceGroup = [Global]._DeviceManager.AddDeviceGroup(DEV_TYPE.FTD2XX)
        [Global]._DeviceGroup.Refresh()
        [Global].AutoScript = ScriptFile
        Return New Script
    End Function

    Friend Function OpenScript(Optional ByVal ScriptFile As String = "") As Script
        Dim Form As Script = NewScript(ScriptFile)
        Form.Show()
        Application.DoEvents()
        Form.mnuEditDynamicUpdate.Checked = False
        Return Form
    End Function

    Friend Function Field(ByVal Form As Script, ByVal Name As String) As Object
        Return GetType(Script).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
    End Function

    ''' <summary>
    ''' Sets the script's text and regenerates it through View > Refresh.
    ''' </summary>
    Friend Sub Regenerate(ByVal Form As Script, ByVal Text As String)
        Form.txtScript.Text = Text
        Form.mnuViewRefresh.PerformClick()
        WaitForGenerator(Form)
    End Sub

    ''' <summary>
    ''' Messages wait until the generator thread is done: it invalidates the preview from its own
    ''' thread, which races a paint on this one.
    ''' </summary>
    Friend Sub WaitForGenerator(ByVal Form As Script)
        Dim Thread As Thread = Field(Form, "_GenBitStreamThread")
        Do While CBool(Field(Form, "_ProcessGen")) OrElse (Thread IsNot Nothing AndAlso Thread.IsAlive)
            Threading.Thread.Sleep(5)
        Loop
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Clicks a link label as the user does.
    ''' </summary>
    Friend Sub ClickLink(ByVal Link As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Link, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' A key pressed on the preview.
    ''' </summary>
    Friend Sub Press(ByVal Form As Script, ByVal Key As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.picBus, New Object() {New KeyEventArgs(Key)})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A menu shortcut pressed on the form.
    ''' </summary>
    Friend Sub Shortcut(ByVal Form As Script, ByVal Key As Keys)
        GetType(Form).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, New Object() {New Message, Key})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A double-click on a script line.
    ''' </summary>
    Friend Sub DoubleClickLine(ByVal Form As Script, ByVal Line As Integer)
        Form.txtScript.Select(Form.txtScript.GetFirstCharIndexFromLine(Line), 0)
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form.txtScript, New Object() {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    Friend Function Status(ByVal Form As Script) As String
        Return Form.stbPreview.Panels(1).Text & " | " & Form.stbPreview.Panels(2).Text & " | " & Form.lblTime.Text
    End Function

End Module
