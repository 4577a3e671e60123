Imports Raldemex.Interface.Databus.Traffic
Imports System.IO
Imports Zeus_Hardware
Imports Raldemex.Interface.Databus

Partial Public Class Script
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Script))
        Me.picBus = New BririLin.PictureBoxEx
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblTime = New System.Windows.Forms.Label
        Me.mnuPreview = New System.Windows.Forms.MainMenu
        Me.mnuFile = New System.Windows.Forms.MenuItem
        Me.mnuFileNew = New System.Windows.Forms.MenuItem
        Me.mnuFileOpen = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.mnuFileImport = New System.Windows.Forms.MenuItem
        Me.MenuItem20 = New System.Windows.Forms.MenuItem
        Me.mnuFileSave = New System.Windows.Forms.MenuItem
        Me.mnuFileSaveAs = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.mnuFileDevice = New System.Windows.Forms.MenuItem
        Me.mnuFileDevice1 = New System.Windows.Forms.MenuItem
        Me.MenuItem11 = New System.Windows.Forms.MenuItem
        Me.mnuFileDeviceRefresh = New System.Windows.Forms.MenuItem
        Me.MenuItem22 = New System.Windows.Forms.MenuItem
        Me.mnuFileDeviceReset = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.mnuFileExit = New System.Windows.Forms.MenuItem
        Me.mnuEdit = New System.Windows.Forms.MenuItem
        Me.mnuEditClearScript = New System.Windows.Forms.MenuItem
        Me.MenuItem10 = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.mnuCommandsCYCLEPERIOD = New System.Windows.Forms.MenuItem
        Me.mnuCommandsCYCLECOUNT = New System.Windows.Forms.MenuItem
        Me.mnuCommandsBUS = New System.Windows.Forms.MenuItem
        Me.MenuItem12 = New System.Windows.Forms.MenuItem
        Me.mnuCommandsCW = New System.Windows.Forms.MenuItem
        Me.mnuCommandsDW = New System.Windows.Forms.MenuItem
        Me.mnuCommandsSW = New System.Windows.Forms.MenuItem
        Me.MenuItem14 = New System.Windows.Forms.MenuItem
        Me.mnuCommandsGAP = New System.Windows.Forms.MenuItem
        Me.mnuCommandsIMG = New System.Windows.Forms.MenuItem
        Me.mnuEditCommandRES = New System.Windows.Forms.MenuItem
        Me.MenuItem17 = New System.Windows.Forms.MenuItem
        Me.mnuCommandsBIT = New System.Windows.Forms.MenuItem
        Me.MenuItem19 = New System.Windows.Forms.MenuItem
        Me.mnuCommandsSVC = New System.Windows.Forms.MenuItem
        Me.MenuItem21 = New System.Windows.Forms.MenuItem
        Me.mnuCommandsCOMMENT = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.mnuCommandMessages = New System.Windows.Forms.MenuItem
        Me.mnuCommandsMessagesBCRT = New System.Windows.Forms.MenuItem
        Me.mnuCommandsMessagesRTBC = New System.Windows.Forms.MenuItem
        Me.mnuCommandsMessagesRTRT = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.mnuEditCut = New System.Windows.Forms.MenuItem
        Me.mnuEditCopy = New System.Windows.Forms.MenuItem
        Me.mnuEditPaste = New System.Windows.Forms.MenuItem
        Me.MenuItem13 = New System.Windows.Forms.MenuItem
        Me.mnuEditDynamicUpdate = New System.Windows.Forms.MenuItem
        Me.MenuItem9 = New System.Windows.Forms.MenuItem
        Me.mnuEditGotoTimeMarker = New System.Windows.Forms.MenuItem
        Me.mnuEditGotoTimeMarkerNone = New System.Windows.Forms.MenuItem
        Me.mnuTraffic = New System.Windows.Forms.MenuItem
        Me.mnuTrafficStart = New System.Windows.Forms.MenuItem
        Me.mnuTrafficStop = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuTrafficRestart = New System.Windows.Forms.MenuItem
        Me.MenuItem16 = New System.Windows.Forms.MenuItem
        Me.mnuTrafficCompress = New System.Windows.Forms.MenuItem
        Me.mnuView = New System.Windows.Forms.MenuItem
        Me.mnuViewZoom = New System.Windows.Forms.MenuItem
        Me.mnuViewZoomSignal = New System.Windows.Forms.MenuItem
        Me.mnuViewZoomWord = New System.Windows.Forms.MenuItem
        Me.mnuViewZoomMessage = New System.Windows.Forms.MenuItem
        Me.MenuItem15 = New System.Windows.Forms.MenuItem
        Me.mnuViewGrid = New System.Windows.Forms.MenuItem
        Me.mnuViewCentreLine = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuViewRefresh = New System.Windows.Forms.MenuItem
        Me.mnuHelp = New System.Windows.Forms.MenuItem
        Me.mnuHelpContents = New System.Windows.Forms.MenuItem
        Me.MenuItem18 = New System.Windows.Forms.MenuItem
        Me.mnuHelpAbout = New System.Windows.Forms.MenuItem
        Me.stbPreview = New System.Windows.Forms.StatusBar
        Me.sbpFileName = New System.Windows.Forms.StatusBarPanel
        Me.sbpInvalidCmds = New System.Windows.Forms.StatusBarPanel
        Me.sbpError = New System.Windows.Forms.StatusBarPanel
        Me.sbpStatus = New System.Windows.Forms.StatusBarPanel
        Me.sbpSpacer = New System.Windows.Forms.StatusBarPanel
        Me.txtScript = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.timScriptUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.grpCommands = New System.Windows.Forms.GroupBox
        Me.lblCommandsCYCLEPERIOD = New System.Windows.Forms.LinkLabel
        Me.lblCommandsCYCLECOUNT = New System.Windows.Forms.LinkLabel
        Me.lblCommandsCW = New System.Windows.Forms.LinkLabel
        Me.lblCommandsDW = New System.Windows.Forms.LinkLabel
        Me.lblCommandsSW = New System.Windows.Forms.LinkLabel
        Me.lblCommandsGAP = New System.Windows.Forms.LinkLabel
        Me.lblCommandsIMG = New System.Windows.Forms.LinkLabel
        Me.lblCommandsRES = New System.Windows.Forms.LinkLabel
        Me.lblCommandsSET = New System.Windows.Forms.LinkLabel
        Me.lblCommandsBUS = New System.Windows.Forms.LinkLabel
        Me.lblCommandsBCRT = New System.Windows.Forms.LinkLabel
        Me.lblCommandsRTBC = New System.Windows.Forms.LinkLabel
        Me.lblCommandsRTRT = New System.Windows.Forms.LinkLabel
        Me.lblCommandsMSG = New System.Windows.Forms.LinkLabel
        Me.lblCommandsEOM = New System.Windows.Forms.LinkLabel
        Me.lblCommandsTM = New System.Windows.Forms.LinkLabel
        Me.Label4 = New System.Windows.Forms.Label
        Me.ttpPreview = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnMoveEnd = New System.Windows.Forms.Button
        Me.btnMoveNext = New System.Windows.Forms.Button
        Me.btnMovePrevious = New System.Windows.Forms.Button
        Me.btnMoveStart = New System.Windows.Forms.Button
        Me.btnMovePreviousWord = New System.Windows.Forms.Button
        Me.btnMovePreviousMessage = New System.Windows.Forms.Button
        Me.btnMoveNextWord = New System.Windows.Forms.Button
        Me.btnMoveNextMessage = New System.Windows.Forms.Button
        Me.tbrZoom = New System.Windows.Forms.TrackBar
        Me.lblInfo = New System.Windows.Forms.Label
        Me.mnuGoto = New System.Windows.Forms.ContextMenu
        Me.timButtonRepeat = New System.Windows.Forms.Timer(Me.components)
        Me.MenuItem23 = New System.Windows.Forms.MenuItem
        Me.mnuCommandEND = New System.Windows.Forms.MenuItem
        CType(Me.sbpFileName, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpInvalidCmds, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpError, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sbpSpacer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpCommands.SuspendLayout()
        CType(Me.tbrZoom, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picBus
        '
        Me.picBus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picBus.BackColor = System.Drawing.Color.Black
        Me.picBus.Cursor = System.Windows.Forms.Cursors.NoMoveHoriz
        Me.picBus.Location = New System.Drawing.Point(48, 24)
        Me.picBus.Name = "picBus"
        Me.picBus.Size = New System.Drawing.Size(656, 176)
        Me.picBus.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(16, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(25, 32)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "A"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(16, 136)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(25, 32)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "B"
        '
        'lblTime
        '
        Me.lblTime.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTime.Location = New System.Drawing.Point(152, 200)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(448, 24)
        Me.lblTime.TabIndex = 3
        Me.lblTime.Text = "0.0 µs"
        Me.lblTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'mnuPreview
        '
        Me.mnuPreview.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuEdit, Me.mnuTraffic, Me.mnuView, Me.mnuHelp})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFileNew, Me.mnuFileOpen, Me.MenuItem7, Me.mnuFileImport, Me.MenuItem20, Me.mnuFileSave, Me.mnuFileSaveAs, Me.MenuItem4, Me.mnuFileDevice, Me.MenuItem3, Me.mnuFileExit})
        Me.mnuFile.Text = "&File"
        '
        'mnuFileNew
        '
        Me.mnuFileNew.Index = 0
        Me.mnuFileNew.Text = "New"
        '
        'mnuFileOpen
        '
        Me.mnuFileOpen.Index = 1
        Me.mnuFileOpen.Text = "&Open..."
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 2
        Me.MenuItem7.Text = "-"
        '
        'mnuFileImport
        '
        Me.mnuFileImport.Index = 3
        Me.mnuFileImport.Text = "Import Package..."
        '
        'MenuItem20
        '
        Me.MenuItem20.Index = 4
        Me.MenuItem20.Text = "-"
        '
        'mnuFileSave
        '
        Me.mnuFileSave.Index = 5
        Me.mnuFileSave.Text = "Save"
        '
        'mnuFileSaveAs
        '
        Me.mnuFileSaveAs.Index = 6
        Me.mnuFileSaveAs.Text = "Save As..."
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 7
        Me.MenuItem4.Text = "-"
        '
        'mnuFileDevice
        '
        Me.mnuFileDevice.Index = 8
        Me.mnuFileDevice.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFileDevice1, Me.MenuItem11, Me.mnuFileDeviceRefresh, Me.MenuItem22, Me.mnuFileDeviceReset})
        Me.mnuFileDevice.Text = "Device"
        '
        'mnuFileDevice1
        '
        Me.mnuFileDevice1.Checked = True
        Me.mnuFileDevice1.Index = 0
        Me.mnuFileDevice1.Text = "No Device"
        '
        'MenuItem11
        '
        Me.MenuItem11.Index = 1
        Me.MenuItem11.Text = "-"
        '
        'mnuFileDeviceRefresh
        '
        Me.mnuFileDeviceRefresh.Index = 2
        Me.mnuFileDeviceRefresh.Text = "Refresh"
        '
        'MenuItem22
        '
        Me.MenuItem22.Index = 3
        Me.MenuItem22.Text = "-"
        '
        'mnuFileDeviceReset
        '
        Me.mnuFileDeviceReset.Index = 4
        Me.mnuFileDeviceReset.Text = "Reset"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 9
        Me.MenuItem3.Text = "-"
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Index = 10
        Me.mnuFileExit.Text = "E&xit"
        '
        'mnuEdit
        '
        Me.mnuEdit.Index = 1
        Me.mnuEdit.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuEditClearScript, Me.MenuItem10, Me.MenuItem5, Me.MenuItem6, Me.mnuEditCut, Me.mnuEditCopy, Me.mnuEditPaste, Me.MenuItem13, Me.mnuEditDynamicUpdate, Me.MenuItem9, Me.mnuEditGotoTimeMarker})
        Me.mnuEdit.Text = "&Edit"
        '
        'mnuEditClearScript
        '
        Me.mnuEditClearScript.Index = 0
        Me.mnuEditClearScript.Text = "Clear Script"
        '
        'MenuItem10
        '
        Me.MenuItem10.Index = 1
        Me.MenuItem10.Text = "-"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 2
        Me.MenuItem5.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuCommandsCYCLEPERIOD, Me.mnuCommandsCYCLECOUNT, Me.mnuCommandsBUS, Me.MenuItem12, Me.mnuCommandsCW, Me.mnuCommandsDW, Me.mnuCommandsSW, Me.MenuItem14, Me.mnuCommandsGAP, Me.mnuCommandsIMG, Me.mnuEditCommandRES, Me.MenuItem17, Me.mnuCommandsBIT, Me.MenuItem19, Me.mnuCommandsSVC, Me.MenuItem21, Me.mnuCommandsCOMMENT, Me.MenuItem8, Me.mnuCommandMessages, Me.MenuItem23, Me.mnuCommandEND})
        Me.MenuItem5.Text = "Commands"
        '
        'mnuCommandsCYCLEPERIOD
        '
        Me.mnuCommandsCYCLEPERIOD.Index = 0
        Me.mnuCommandsCYCLEPERIOD.Text = "Cycle Period"
        '
        'mnuCommandsCYCLECOUNT
        '
        Me.mnuCommandsCYCLECOUNT.Index = 1
        Me.mnuCommandsCYCLECOUNT.Text = "Cycle Count"
        '
        'mnuCommandsBUS
        '
        Me.mnuCommandsBUS.Index = 2
        Me.mnuCommandsBUS.Text = "Bus"
        '
        'MenuItem12
        '
        Me.MenuItem12.Index = 3
        Me.MenuItem12.Text = "-"
        '
        'mnuCommandsCW
        '
        Me.mnuCommandsCW.Index = 4
        Me.mnuCommandsCW.Text = "Command Word"
        '
        'mnuCommandsDW
        '
        Me.mnuCommandsDW.Index = 5
        Me.mnuCommandsDW.Text = "Data Word"
        '
        'mnuCommandsSW
        '
        Me.mnuCommandsSW.Index = 6
        Me.mnuCommandsSW.Text = "Status Word"
        '
        'MenuItem14
        '
        Me.MenuItem14.Index = 7
        Me.MenuItem14.Text = "-"
        '
        'mnuCommandsGAP
        '
        Me.mnuCommandsGAP.Index = 8
        Me.mnuCommandsGAP.Text = "Gap"
        '
        'mnuCommandsIMG
        '
        Me.mnuCommandsIMG.Index = 9
        Me.mnuCommandsIMG.Text = "Intermessage Gap"
        '
        'mnuEditCommandRES
        '
        Me.mnuEditCommandRES.Index = 10
        Me.mnuEditCommandRES.Text = "Response Time Gap"
        '
        'MenuItem17
        '
        Me.MenuItem17.Index = 11
        Me.MenuItem17.Text = "-"
        '
        'mnuCommandsBIT
        '
        Me.mnuCommandsBIT.Index = 12
        Me.mnuCommandsBIT.Text = "Set Bit"
        '
        'MenuItem19
        '
        Me.MenuItem19.Index = 13
        Me.MenuItem19.Text = "-"
        '
        'mnuCommandsSVC
        '
        Me.mnuCommandsSVC.Index = 14
        Me.mnuCommandsSVC.Text = "Superseded Valid Command"
        '
        'MenuItem21
        '
        Me.MenuItem21.Index = 15
        Me.MenuItem21.Text = "-"
        '
        'mnuCommandsCOMMENT
        '
        Me.mnuCommandsCOMMENT.Index = 16
        Me.mnuCommandsCOMMENT.Text = "Comment"
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 17
        Me.MenuItem8.Text = "-"
        '
        'mnuCommandMessages
        '
        Me.mnuCommandMessages.Index = 18
        Me.mnuCommandMessages.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuCommandsMessagesBCRT, Me.mnuCommandsMessagesRTBC, Me.mnuCommandsMessagesRTRT})
        Me.mnuCommandMessages.Text = "Messages"
        '
        'mnuCommandsMessagesBCRT
        '
        Me.mnuCommandsMessagesBCRT.Index = 0
        Me.mnuCommandsMessagesBCRT.Text = "BC -> RT"
        '
        'mnuCommandsMessagesRTBC
        '
        Me.mnuCommandsMessagesRTBC.Index = 1
        Me.mnuCommandsMessagesRTBC.Text = "RT -> BC"
        '
        'mnuCommandsMessagesRTRT
        '
        Me.mnuCommandsMessagesRTRT.Index = 2
        Me.mnuCommandsMessagesRTRT.Text = "RT -> RT"
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 3
        Me.MenuItem6.Text = "-"
        '
        'mnuEditCut
        '
        Me.mnuEditCut.Index = 4
        Me.mnuEditCut.Text = "Cu&t"
        '
        'mnuEditCopy
        '
        Me.mnuEditCopy.Index = 5
        Me.mnuEditCopy.Text = "&Copy"
        '
        'mnuEditPaste
        '
        Me.mnuEditPaste.Index = 6
        Me.mnuEditPaste.Text = "&Paste"
        '
        'MenuItem13
        '
        Me.MenuItem13.Index = 7
        Me.MenuItem13.Text = "-"
        '
        'mnuEditDynamicUpdate
        '
        Me.mnuEditDynamicUpdate.Checked = True
        Me.mnuEditDynamicUpdate.Index = 8
        Me.mnuEditDynamicUpdate.Text = "Dynamic Update"
        '
        'MenuItem9
        '
        Me.MenuItem9.Index = 9
        Me.MenuItem9.Text = "-"
        '
        'mnuEditGotoTimeMarker
        '
        Me.mnuEditGotoTimeMarker.Index = 10
        Me.mnuEditGotoTimeMarker.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuEditGotoTimeMarkerNone})
        Me.mnuEditGotoTimeMarker.Text = "Goto Time Marker"
        '
        'mnuEditGotoTimeMarkerNone
        '
        Me.mnuEditGotoTimeMarkerNone.Index = 0
        Me.mnuEditGotoTimeMarkerNone.Text = "<none defined>"
        '
        'mnuTraffic
        '
        Me.mnuTraffic.Index = 2
        Me.mnuTraffic.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuTrafficStart, Me.mnuTrafficStop, Me.MenuItem1, Me.mnuTrafficRestart, Me.MenuItem16, Me.mnuTrafficCompress})
        Me.mnuTraffic.Text = "&Traffic"
        '
        'mnuTrafficStart
        '
        Me.mnuTrafficStart.Index = 0
        Me.mnuTrafficStart.Shortcut = System.Windows.Forms.Shortcut.F5
        Me.mnuTrafficStart.Text = "Start"
        '
        'mnuTrafficStop
        '
        Me.mnuTrafficStop.Enabled = False
        Me.mnuTrafficStop.Index = 1
        Me.mnuTrafficStop.Shortcut = System.Windows.Forms.Shortcut.ShiftF5
        Me.mnuTrafficStop.Text = "Stop"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 2
        Me.MenuItem1.Text = "-"
        '
        'mnuTrafficRestart
        '
        Me.mnuTrafficRestart.Enabled = False
        Me.mnuTrafficRestart.Index = 3
        Me.mnuTrafficRestart.Shortcut = System.Windows.Forms.Shortcut.CtrlShiftF5
        Me.mnuTrafficRestart.Text = "Restart"
        '
        'MenuItem16
        '
        Me.MenuItem16.Index = 4
        Me.MenuItem16.Text = "-"
        '
        'mnuTrafficCompress
        '
        Me.mnuTrafficCompress.Checked = True
        Me.mnuTrafficCompress.Index = 5
        Me.mnuTrafficCompress.Text = "Compress"
        '
        'mnuView
        '
        Me.mnuView.Index = 3
        Me.mnuView.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuViewZoom, Me.MenuItem15, Me.mnuViewGrid, Me.mnuViewCentreLine, Me.MenuItem2, Me.mnuViewRefresh})
        Me.mnuView.Text = "&View"
        '
        'mnuViewZoom
        '
        Me.mnuViewZoom.Index = 0
        Me.mnuViewZoom.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuViewZoomSignal, Me.mnuViewZoomWord, Me.mnuViewZoomMessage})
        Me.mnuViewZoom.Text = "Zoom"
        '
        'mnuViewZoomSignal
        '
        Me.mnuViewZoomSignal.Index = 0
        Me.mnuViewZoomSignal.Text = "Signal"
        '
        'mnuViewZoomWord
        '
        Me.mnuViewZoomWord.Index = 1
        Me.mnuViewZoomWord.Text = "Word"
        '
        'mnuViewZoomMessage
        '
        Me.mnuViewZoomMessage.Index = 2
        Me.mnuViewZoomMessage.Text = "Message"
        '
        'MenuItem15
        '
        Me.MenuItem15.Index = 1
        Me.MenuItem15.Text = "-"
        '
        'mnuViewGrid
        '
        Me.mnuViewGrid.Index = 2
        Me.mnuViewGrid.Text = "Grid"
        '
        'mnuViewCentreLine
        '
        Me.mnuViewCentreLine.Checked = True
        Me.mnuViewCentreLine.Index = 3
        Me.mnuViewCentreLine.Text = "Centre Line"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 4
        Me.MenuItem2.Text = "-"
        '
        'mnuViewRefresh
        '
        Me.mnuViewRefresh.Index = 5
        Me.mnuViewRefresh.Shortcut = System.Windows.Forms.Shortcut.F6
        Me.mnuViewRefresh.Text = "Refresh"
        '
        'mnuHelp
        '
        Me.mnuHelp.Index = 4
        Me.mnuHelp.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuHelpContents, Me.MenuItem18, Me.mnuHelpAbout})
        Me.mnuHelp.Text = "&Help"
        '
        'mnuHelpContents
        '
        Me.mnuHelpContents.Index = 0
        Me.mnuHelpContents.Shortcut = System.Windows.Forms.Shortcut.F1
        Me.mnuHelpContents.Text = "Contents"
        '
        'MenuItem18
        '
        Me.MenuItem18.Index = 1
        Me.MenuItem18.Text = "-"
        '
        'mnuHelpAbout
        '
        Me.mnuHelpAbout.Index = 2
        Me.mnuHelpAbout.Text = "&About"
        '
        'stbPreview
        '
        Me.stbPreview.Location = New System.Drawing.Point(0, 601)
        Me.stbPreview.Name = "stbPreview"
        Me.stbPreview.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.sbpFileName, Me.sbpInvalidCmds, Me.sbpError, Me.sbpStatus, Me.sbpSpacer})
        Me.stbPreview.ShowPanels = True
        Me.stbPreview.Size = New System.Drawing.Size(752, 24)
        Me.stbPreview.TabIndex = 6
        Me.stbPreview.Text = "No File"
        '
        'sbpFileName
        '
        Me.sbpFileName.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.sbpFileName.Text = "No File"
        Me.sbpFileName.Width = 459
        '
        'sbpInvalidCmds
        '
        Me.sbpInvalidCmds.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Me.sbpInvalidCmds.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Contents
        Me.sbpInvalidCmds.Text = "No Invalid Commands"
        Me.sbpInvalidCmds.Width = 125
        '
        'sbpError
        '
        Me.sbpError.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Me.sbpError.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Contents
        Me.sbpError.Text = "No Errors"
        Me.sbpError.Width = 62
        '
        'sbpStatus
        '
        Me.sbpStatus.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Me.sbpStatus.Text = "Stopped"
        Me.sbpStatus.Width = 80
        '
        'sbpSpacer
        '
        Me.sbpSpacer.Alignment = System.Windows.Forms.HorizontalAlignment.Center
        Me.sbpSpacer.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Contents
        Me.sbpSpacer.BorderStyle = System.Windows.Forms.StatusBarPanelBorderStyle.None
        Me.sbpSpacer.Width = 10
        '
        'txtScript
        '
        Me.txtScript.AcceptsReturn = True
        Me.txtScript.AcceptsTab = True
        Me.txtScript.AllowDrop = True
        Me.txtScript.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtScript.Font = New System.Drawing.Font("Lucida Console", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtScript.HideSelection = False
        Me.txtScript.Location = New System.Drawing.Point(8, 248)
        Me.txtScript.MaxLength = 65534
        Me.txtScript.Multiline = True
        Me.txtScript.Name = "txtScript"
        Me.txtScript.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtScript.Size = New System.Drawing.Size(544, 344)
        Me.txtScript.TabIndex = 1
        Me.txtScript.Text = ""
        Me.txtScript.WordWrap = False
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 232)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 16)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Script:"
        '
        'timScriptUpdate
        '
        Me.timScriptUpdate.Interval = 800
        '
        'grpCommands
        '
        Me.grpCommands.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpCommands.Controls.Add(Me.lblCommandsCYCLEPERIOD)
        Me.grpCommands.Controls.Add(Me.lblCommandsCYCLECOUNT)
        Me.grpCommands.Controls.Add(Me.lblCommandsCW)
        Me.grpCommands.Controls.Add(Me.lblCommandsDW)
        Me.grpCommands.Controls.Add(Me.lblCommandsSW)
        Me.grpCommands.Controls.Add(Me.lblCommandsGAP)
        Me.grpCommands.Controls.Add(Me.lblCommandsIMG)
        Me.grpCommands.Controls.Add(Me.lblCommandsRES)
        Me.grpCommands.Controls.Add(Me.lblCommandsSET)
        Me.grpCommands.Controls.Add(Me.lblCommandsBUS)
        Me.grpCommands.Controls.Add(Me.lblCommandsBCRT)
        Me.grpCommands.Controls.Add(Me.lblCommandsRTBC)
        Me.grpCommands.Controls.Add(Me.lblCommandsRTRT)
        Me.grpCommands.Controls.Add(Me.lblCommandsMSG)
        Me.grpCommands.Controls.Add(Me.lblCommandsEOM)
        Me.grpCommands.Controls.Add(Me.lblCommandsTM)
        Me.grpCommands.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpCommands.Location = New System.Drawing.Point(560, 242)
        Me.grpCommands.Name = "grpCommands"
        Me.grpCommands.Size = New System.Drawing.Size(176, 344)
        Me.grpCommands.TabIndex = 9
        Me.grpCommands.TabStop = False
        '
        'lblCommandsCYCLEPERIOD
        '
        Me.lblCommandsCYCLEPERIOD.LinkArea = New System.Windows.Forms.LinkArea(0, 12)
        Me.lblCommandsCYCLEPERIOD.Location = New System.Drawing.Point(8, 16)
        Me.lblCommandsCYCLEPERIOD.Name = "lblCommandsCYCLEPERIOD"
        Me.lblCommandsCYCLEPERIOD.Size = New System.Drawing.Size(160, 16)
        Me.lblCommandsCYCLEPERIOD.TabIndex = 0
        Me.lblCommandsCYCLEPERIOD.TabStop = True
        Me.lblCommandsCYCLEPERIOD.Text = "Cycle Period (cycleperiod)"
        '
        'lblCommandsCYCLECOUNT
        '
        Me.lblCommandsCYCLECOUNT.LinkArea = New System.Windows.Forms.LinkArea(0, 11)
        Me.lblCommandsCYCLECOUNT.Location = New System.Drawing.Point(8, 32)
        Me.lblCommandsCYCLECOUNT.Name = "lblCommandsCYCLECOUNT"
        Me.lblCommandsCYCLECOUNT.Size = New System.Drawing.Size(160, 16)
        Me.lblCommandsCYCLECOUNT.TabIndex = 0
        Me.lblCommandsCYCLECOUNT.TabStop = True
        Me.lblCommandsCYCLECOUNT.Text = "Cycle Count (cyclecount)"
        '
        'lblCommandsCW
        '
        Me.lblCommandsCW.LinkArea = New System.Windows.Forms.LinkArea(0, 12)
        Me.lblCommandsCW.Location = New System.Drawing.Point(16, 88)
        Me.lblCommandsCW.Name = "lblCommandsCW"
        Me.lblCommandsCW.Size = New System.Drawing.Size(120, 16)
        Me.lblCommandsCW.TabIndex = 0
        Me.lblCommandsCW.TabStop = True
        Me.lblCommandsCW.Text = "Command Word (cw)"
        '
        'lblCommandsDW
        '
        Me.lblCommandsDW.LinkArea = New System.Windows.Forms.LinkArea(0, 9)
        Me.lblCommandsDW.Location = New System.Drawing.Point(16, 104)
        Me.lblCommandsDW.Name = "lblCommandsDW"
        Me.lblCommandsDW.Size = New System.Drawing.Size(120, 16)
        Me.lblCommandsDW.TabIndex = 0
        Me.lblCommandsDW.TabStop = True
        Me.lblCommandsDW.Text = "Data Word (dw)"
        '
        'lblCommandsSW
        '
        Me.lblCommandsSW.LinkArea = New System.Windows.Forms.LinkArea(0, 11)
        Me.lblCommandsSW.Location = New System.Drawing.Point(16, 120)
        Me.lblCommandsSW.Name = "lblCommandsSW"
        Me.lblCommandsSW.Size = New System.Drawing.Size(120, 16)
        Me.lblCommandsSW.TabIndex = 0
        Me.lblCommandsSW.TabStop = True
        Me.lblCommandsSW.Text = "Status Word (sw)"
        '
        'lblCommandsGAP
        '
        Me.lblCommandsGAP.LinkArea = New System.Windows.Forms.LinkArea(0, 3)
        Me.lblCommandsGAP.Location = New System.Drawing.Point(16, 176)
        Me.lblCommandsGAP.Name = "lblCommandsGAP"
        Me.lblCommandsGAP.Size = New System.Drawing.Size(120, 16)
        Me.lblCommandsGAP.TabIndex = 0
        Me.lblCommandsGAP.TabStop = True
        Me.lblCommandsGAP.Text = "Gap (gap)"
        '
        'lblCommandsIMG
        '
        Me.lblCommandsIMG.LinkArea = New System.Windows.Forms.LinkArea(0, 16)
        Me.lblCommandsIMG.Location = New System.Drawing.Point(16, 192)
        Me.lblCommandsIMG.Name = "lblCommandsIMG"
        Me.lblCommandsIMG.Size = New System.Drawing.Size(152, 16)
        Me.lblCommandsIMG.TabIndex = 0
        Me.lblCommandsIMG.TabStop = True
        Me.lblCommandsIMG.Text = "Intermessage Gap (img)"
        '
        'lblCommandsRES
        '
        Me.lblCommandsRES.LinkArea = New System.Windows.Forms.LinkArea(0, 16)
        Me.lblCommandsRES.Location = New System.Drawing.Point(16, 208)
        Me.lblCommandsRES.Name = "lblCommandsRES"
        Me.lblCommandsRES.Size = New System.Drawing.Size(152, 16)
        Me.lblCommandsRES.TabIndex = 0
        Me.lblCommandsRES.TabStop = True
        Me.lblCommandsRES.Text = "RT Response Time (resp)"
        '
        'lblCommandsSET
        '
        Me.lblCommandsSET.LinkArea = New System.Windows.Forms.LinkArea(0, 7)
        Me.lblCommandsSET.Location = New System.Drawing.Point(8, 232)
        Me.lblCommandsSET.Name = "lblCommandsSET"
        Me.lblCommandsSET.Size = New System.Drawing.Size(120, 16)
        Me.lblCommandsSET.TabIndex = 0
        Me.lblCommandsSET.TabStop = True
        Me.lblCommandsSET.Text = "Set Bit (set)"
        '
        'lblCommandsBUS
        '
        Me.lblCommandsBUS.LinkArea = New System.Windows.Forms.LinkArea(0, 3)
        Me.lblCommandsBUS.Location = New System.Drawing.Point(8, 48)
        Me.lblCommandsBUS.Name = "lblCommandsBUS"
        Me.lblCommandsBUS.Size = New System.Drawing.Size(160, 16)
        Me.lblCommandsBUS.TabIndex = 0
        Me.lblCommandsBUS.TabStop = True
        Me.lblCommandsBUS.Text = "Bus (bus)"
        '
        'lblCommandsBCRT
        '
        Me.lblCommandsBCRT.LinkArea = New System.Windows.Forms.LinkArea(0, 20)
        Me.lblCommandsBCRT.Location = New System.Drawing.Point(8, 264)
        Me.lblCommandsBCRT.Name = "lblCommandsBCRT"
        Me.lblCommandsBCRT.Size = New System.Drawing.Size(120, 16)
        Me.lblCommandsBCRT.TabIndex = 0
        Me.lblCommandsBCRT.TabStop = True
        Me.lblCommandsBCRT.Text = "BC -> RT Message"
        '
        'lblCommandsRTBC
        '
        Me.lblCommandsRTBC.LinkArea = New System.Windows.Forms.LinkArea(0, 20)
        Me.lblCommandsRTBC.Location = New System.Drawing.Point(8, 280)
        Me.lblCommandsRTBC.Name = "lblCommandsRTBC"
        Me.lblCommandsRTBC.Size = New System.Drawing.Size(120, 16)
        Me.lblCommandsRTBC.TabIndex = 0
        Me.lblCommandsRTBC.TabStop = True
        Me.lblCommandsRTBC.Text = "RT -> BC Message"
        '
        'lblCommandsRTRT
        '
        Me.lblCommandsRTRT.LinkArea = New System.Windows.Forms.LinkArea(0, 20)
        Me.lblCommandsRTRT.Location = New System.Drawing.Point(8, 296)
        Me.lblCommandsRTRT.Name = "lblCommandsRTRT"
        Me.lblCommandsRTRT.Size = New System.Drawing.Size(120, 16)
        Me.lblCommandsRTRT.TabIndex = 0
        Me.lblCommandsRTRT.TabStop = True
        Me.lblCommandsRTRT.Text = "RT -> RT Message"
        '
        'lblCommandsMSG
        '
        Me.lblCommandsMSG.LinkArea = New System.Windows.Forms.LinkArea(0, 14)
        Me.lblCommandsMSG.Location = New System.Drawing.Point(8, 72)
        Me.lblCommandsMSG.Name = "lblCommandsMSG"
        Me.lblCommandsMSG.Size = New System.Drawing.Size(120, 16)
        Me.lblCommandsMSG.TabIndex = 0
        Me.lblCommandsMSG.TabStop = True
        Me.lblCommandsMSG.Text = "Message Marker (msg)"
        '
        'lblCommandsEOM
        '
        Me.lblCommandsEOM.LinkArea = New System.Windows.Forms.LinkArea(0, 21)
        Me.lblCommandsEOM.Location = New System.Drawing.Point(8, 136)
        Me.lblCommandsEOM.Name = "lblCommandsEOM"
        Me.lblCommandsEOM.Size = New System.Drawing.Size(160, 16)
        Me.lblCommandsEOM.TabIndex = 0
        Me.lblCommandsEOM.TabStop = True
        Me.lblCommandsEOM.Text = "End of Message Marker (eom)"
        '
        'lblCommandsTM
        '
        Me.lblCommandsTM.LinkArea = New System.Windows.Forms.LinkArea(0, 11)
        Me.lblCommandsTM.Location = New System.Drawing.Point(8, 160)
        Me.lblCommandsTM.Name = "lblCommandsTM"
        Me.lblCommandsTM.Size = New System.Drawing.Size(120, 16)
        Me.lblCommandsTM.TabIndex = 0
        Me.lblCommandsTM.TabStop = True
        Me.lblCommandsTM.Text = "Time Marker (tm)"
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.Location = New System.Drawing.Point(560, 232)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(100, 14)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Commands:"
        '
        'btnMoveEnd
        '
        Me.btnMoveEnd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMoveEnd.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnMoveEnd.Location = New System.Drawing.Point(680, 200)
        Me.btnMoveEnd.Name = "btnMoveEnd"
        Me.btnMoveEnd.Size = New System.Drawing.Size(24, 23)
        Me.btnMoveEnd.TabIndex = 13
        Me.btnMoveEnd.Text = ">|"
        Me.ttpPreview.SetToolTip(Me.btnMoveEnd, "Move Last")
        '
        'btnMoveNext
        '
        Me.btnMoveNext.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMoveNext.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnMoveNext.Location = New System.Drawing.Point(656, 200)
        Me.btnMoveNext.Name = "btnMoveNext"
        Me.btnMoveNext.Size = New System.Drawing.Size(24, 23)
        Me.btnMoveNext.TabIndex = 13
        Me.btnMoveNext.Text = ">"
        Me.ttpPreview.SetToolTip(Me.btnMoveNext, "Move Next")
        '
        'btnMovePrevious
        '
        Me.btnMovePrevious.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnMovePrevious.Location = New System.Drawing.Point(72, 200)
        Me.btnMovePrevious.Name = "btnMovePrevious"
        Me.btnMovePrevious.Size = New System.Drawing.Size(24, 23)
        Me.btnMovePrevious.TabIndex = 15
        Me.btnMovePrevious.Text = "<"
        Me.ttpPreview.SetToolTip(Me.btnMovePrevious, "Move Previous")
        '
        'btnMoveStart
        '
        Me.btnMoveStart.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnMoveStart.Location = New System.Drawing.Point(48, 200)
        Me.btnMoveStart.Name = "btnMoveStart"
        Me.btnMoveStart.Size = New System.Drawing.Size(24, 23)
        Me.btnMoveStart.TabIndex = 14
        Me.btnMoveStart.Text = "|<"
        Me.ttpPreview.SetToolTip(Me.btnMoveStart, "Move First")
        '
        'btnMovePreviousWord
        '
        Me.btnMovePreviousWord.Enabled = False
        Me.btnMovePreviousWord.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnMovePreviousWord.Location = New System.Drawing.Point(96, 200)
        Me.btnMovePreviousWord.Name = "btnMovePreviousWord"
        Me.btnMovePreviousWord.Size = New System.Drawing.Size(24, 23)
        Me.btnMovePreviousWord.TabIndex = 16
        Me.btnMovePreviousWord.Text = "W"
        Me.ttpPreview.SetToolTip(Me.btnMovePreviousWord, "Move Previous Word")
        '
        'btnMovePreviousMessage
        '
        Me.btnMovePreviousMessage.Enabled = False
        Me.btnMovePreviousMessage.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnMovePreviousMessage.Location = New System.Drawing.Point(120, 200)
        Me.btnMovePreviousMessage.Name = "btnMovePreviousMessage"
        Me.btnMovePreviousMessage.Size = New System.Drawing.Size(24, 23)
        Me.btnMovePreviousMessage.TabIndex = 17
        Me.btnMovePreviousMessage.Text = "M"
        Me.ttpPreview.SetToolTip(Me.btnMovePreviousMessage, "Move Previous Message")
        '
        'btnMoveNextWord
        '
        Me.btnMoveNextWord.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMoveNextWord.Enabled = False
        Me.btnMoveNextWord.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnMoveNextWord.Location = New System.Drawing.Point(632, 200)
        Me.btnMoveNextWord.Name = "btnMoveNextWord"
        Me.btnMoveNextWord.Size = New System.Drawing.Size(24, 23)
        Me.btnMoveNextWord.TabIndex = 18
        Me.btnMoveNextWord.Text = "W"
        Me.ttpPreview.SetToolTip(Me.btnMoveNextWord, "Move Next Word")
        '
        'btnMoveNextMessage
        '
        Me.btnMoveNextMessage.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMoveNextMessage.Enabled = False
        Me.btnMoveNextMessage.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnMoveNextMessage.Location = New System.Drawing.Point(608, 200)
        Me.btnMoveNextMessage.Name = "btnMoveNextMessage"
        Me.btnMoveNextMessage.Size = New System.Drawing.Size(24, 23)
        Me.btnMoveNextMessage.TabIndex = 19
        Me.btnMoveNextMessage.Text = "M"
        Me.ttpPreview.SetToolTip(Me.btnMoveNextMessage, "Move Next Message")
        '
        'tbrZoom
        '
        Me.tbrZoom.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbrZoom.LargeChange = 50
        Me.tbrZoom.Location = New System.Drawing.Point(704, 24)
        Me.tbrZoom.Maximum = 120
        Me.tbrZoom.Minimum = 1
        Me.tbrZoom.Name = "tbrZoom"
        Me.tbrZoom.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.tbrZoom.Size = New System.Drawing.Size(45, 176)
        Me.tbrZoom.SmallChange = 10
        Me.tbrZoom.TabIndex = 10
        Me.tbrZoom.TickFrequency = 10
        Me.tbrZoom.TickStyle = System.Windows.Forms.TickStyle.TopLeft
        Me.tbrZoom.Value = 120
        '
        'lblInfo
        '
        Me.lblInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInfo.Location = New System.Drawing.Point(56, 8)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(640, 16)
        Me.lblInfo.TabIndex = 11
        Me.lblInfo.Text = "<none selected>"
        Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'timButtonRepeat
        '
        Me.timButtonRepeat.Interval = 500
        '
        'MenuItem23
        '
        Me.MenuItem23.Index = 19
        Me.MenuItem23.Text = "-"
        '
        'mnuCommandEND
        '
        Me.mnuCommandEND.Index = 20
        Me.mnuCommandEND.Text = "End"
        '
        'Script
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(752, 625)
        Me.Controls.Add(Me.btnMoveNextMessage)
        Me.Controls.Add(Me.btnMoveNextWord)
        Me.Controls.Add(Me.btnMovePreviousMessage)
        Me.Controls.Add(Me.btnMovePreviousWord)
        Me.Controls.Add(Me.btnMovePrevious)
        Me.Controls.Add(Me.btnMoveStart)
        Me.Controls.Add(Me.btnMoveEnd)
        Me.Controls.Add(Me.stbPreview)
        Me.Controls.Add(Me.txtScript)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.tbrZoom)
        Me.Controls.Add(Me.picBus)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.grpCommands)
        Me.Controls.Add(Me.lblTime)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnMoveNext)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.mnuPreview
        Me.MinimumSize = New System.Drawing.Size(500, 350)
        Me.Name = "Script"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MIL-STD 1553 Traffic Generator"
        CType(Me.sbpFileName, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpInvalidCmds, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpError, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sbpSpacer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpCommands.ResumeLayout(False)
        CType(Me.tbrZoom, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region


End Class
