Public Class Import

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ReadOnly Property UseRTData() As Boolean
        Get
            Return chkUseRTData.Checked
        End Get
    End Property

    ''' <summary>
    ''' False means the dummy-data option is chosen, since the two radio buttons are exclusive.
    ''' </summary>
    ReadOnly Property UseGaps() As Boolean
        Get
            Return optUseGaps.Checked
        End Get
    End Property
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
