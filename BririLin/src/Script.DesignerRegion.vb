Imports System
Imports System.Math
Imports System.Threading
Imports System.Threading.Thread
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms


Partial Public Class Script
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

End Class
