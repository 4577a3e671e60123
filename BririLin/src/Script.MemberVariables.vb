Imports Raldemex.Interface.Device.DI
Imports Raldemex.Interface.Databus.Traffic
Imports Zeus.UI
Imports Zeus.UI.Form
Imports Zeus.Drivers
Imports Zeus.Framework.ScriptFile
Imports BririLin.Logging
Imports Zeus.Constants

Partial Public Class Script
    Inherits System.Windows.Forms.Form


#Region "Member Variables"

#End Region

End Class
