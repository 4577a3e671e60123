Partial Class Word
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
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents picWord As System.Windows.Forms.PictureBox
    Friend WithEvents lblSelectionText As System.Windows.Forms.Label
    Friend WithEvents imlWord As System.Windows.Forms.ImageList
    Friend WithEvents pnlWord As System.Windows.Forms.Panel
    Friend WithEvents picOK As System.Windows.Forms.PictureBox
    Friend WithEvents picReset As System.Windows.Forms.PictureBox
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Word))
        Me.picWord = New System.Windows.Forms.PictureBox
        Me.lblDescription = New System.Windows.Forms.Label
        Me.lblSelectionText = New System.Windows.Forms.Label
        Me.imlWord = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlWord = New System.Windows.Forms.Panel
        Me.picOK = New System.Windows.Forms.PictureBox
        Me.picReset = New System.Windows.Forms.PictureBox
        Me.pnlWord.SuspendLayout()
        Me.SuspendLayout()
        '
        'picWord
        '
        Me.picWord.BackColor = System.Drawing.Color.Black
        Me.picWord.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picWord.Location = New System.Drawing.Point(0, 24)
        Me.picWord.Name = "picWord"
        Me.picWord.Size = New System.Drawing.Size(482, 114)
        Me.picWord.TabIndex = 0
        Me.picWord.TabStop = False
        '
        'lblDescription
        '
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblDescription.Location = New System.Drawing.Point(0, 0)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(389, 24)
        Me.lblDescription.TabIndex = 3
        Me.lblDescription.Text = "<unknown>"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSelectionText
        '
        Me.lblSelectionText.BackColor = System.Drawing.Color.Black
        Me.lblSelectionText.ForeColor = System.Drawing.Color.Yellow
        Me.lblSelectionText.Location = New System.Drawing.Point(8, 120)
        Me.lblSelectionText.Name = "lblSelectionText"
        Me.lblSelectionText.Size = New System.Drawing.Size(464, 16)
        Me.lblSelectionText.TabIndex = 5
        Me.lblSelectionText.Text = "?"
        Me.lblSelectionText.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'imlWord
        '
        Me.imlWord.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlWord.ImageStream = CType(resources.GetObject("imlWord.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlWord.TransparentColor = System.Drawing.Color.Magenta
        '
        'pnlWord
        '
        Me.pnlWord.Controls.Add(Me.picOK)
        Me.pnlWord.Controls.Add(Me.lblDescription)
        Me.pnlWord.Controls.Add(Me.picReset)
        Me.pnlWord.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlWord.Location = New System.Drawing.Point(0, 0)
        Me.pnlWord.Name = "pnlWord"
        Me.pnlWord.Size = New System.Drawing.Size(482, 24)
        Me.pnlWord.TabIndex = 6
        '
        'picOK
        '
        Me.picOK.Location = New System.Drawing.Point(462, 3)
        Me.picOK.Name = "picOK"
        Me.picOK.Size = New System.Drawing.Size(16, 16)
        Me.picOK.TabIndex = 4
        Me.picOK.TabStop = False
        '
        'picReset
        '
        Me.picReset.Location = New System.Drawing.Point(440, 4)
        Me.picReset.Name = "picReset"
        Me.picReset.Size = New System.Drawing.Size(16, 16)
        Me.picReset.TabIndex = 4
        Me.picReset.TabStop = False
        '
        'Word
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(482, 138)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblSelectionText)
        Me.Controls.Add(Me.picWord)
        Me.Controls.Add(Me.pnlWord)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Word"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.pnlWord.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
