Imports Raldemex.Interface.Databus.Traffic

Partial Public Class Script
    Inherits System.Windows.Forms.Form


#Region "Member Variables"

#End Region

End Class
