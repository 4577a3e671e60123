Partial Class Import
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents optUseGaps As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkUseRTData As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents optUseDummyData As System.Windows.Forms.RadioButton
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.chkUseRTData = New System.Windows.Forms.CheckBox
        Me.optUseGaps = New System.Windows.Forms.RadioButton
        Me.optUseDummyData = New System.Windows.Forms.RadioButton
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'chkUseRTData
        '
        Me.chkUseRTData.Checked = True
        Me.chkUseRTData.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseRTData.Location = New System.Drawing.Point(16, 40)
        Me.chkUseRTData.Name = "chkUseRTData"
        Me.chkUseRTData.Size = New System.Drawing.Size(296, 24)
        Me.chkUseRTData.TabIndex = 0
        Me.chkUseRTData.Text = "Defined (emulated) data output as defined in package"
        '
        'optUseGaps
        '
        Me.optUseGaps.Checked = True
        Me.optUseGaps.Location = New System.Drawing.Point(16, 64)
        Me.optUseGaps.Name = "optUseGaps"
        Me.optUseGaps.Size = New System.Drawing.Size(288, 24)
        Me.optUseGaps.TabIndex = 1
        Me.optUseGaps.TabStop = True
        Me.optUseGaps.Text = "Undefined (not emulated) data output as gaps"
        '
        'optUseDummyData
        '
        Me.optUseDummyData.Location = New System.Drawing.Point(16, 88)
        Me.optUseDummyData.Name = "optUseDummyData"
        Me.optUseDummyData.Size = New System.Drawing.Size(336, 24)
        Me.optUseDummyData.TabIndex = 1
        Me.optUseDummyData.Text = "Undefined (not emulated) data output as dummy data (0000)"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(264, 120)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(184, 120)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(336, 32)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Only active set data will be used for Bus Controller and RT Emulator output."
        '
        'Import
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(352, 152)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.optUseGaps)
        Me.Controls.Add(Me.chkUseRTData)
        Me.Controls.Add(Me.optUseDummyData)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Import"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Import Settings"
        Me.ResumeLayout(False)

    End Sub

End Class
