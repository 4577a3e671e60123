Partial Class Script
    Inherits System.Windows.Forms.Form

    Friend WithEvents mnuCommandsCYCLECOUNT As System.Windows.Forms.MenuItem
    Friend WithEvents timButtonRepeat As System.Windows.Forms.Timer
    Friend WithEvents MenuItem16 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTrafficCompress As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem18 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem22 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileDeviceReset As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem23 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCommandEND As System.Windows.Forms.MenuItem
End Class
