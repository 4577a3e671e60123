Public Class PictureBoxEx

    Public Sub New()
        MyBase.New()
        
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.Selectable, True)
        
        'Add any initialization after the InitializeComponent() call
        
    End Sub

    Event InputKey(ByVal keyData As Keys)
    ''' <summary>
    ''' Returning True for every key keeps arrows and Tab as input here instead of moving focus.
    ''' </summary>
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' InputKey sees each key pressed once, with its modifiers; the runtime may ask IsInputKey more
    ''' than once a key.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        RaiseEvent InputKey(e.KeyData)
        MyBase.OnKeyDown(e)
    End Sub
End Class
