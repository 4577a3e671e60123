' Holds the state for a Windows Forms window that edits a script and draws bus signal traces:
' geometry paths, fonts, pens, brushes, marker collections, view settings and designer-created
' controls. The constructor must call InitializeComponent first so the designer controls exist,
' and then it fills the two signal paths. Most fields start with fixed defaults (form loading,
' unchanged script, signal zoom, scroll of -1, horizontal scale of 6), while the grid, centre-line
' and line-map arrays stay Nothing until assigned. Dispose releases the designer's component
' container and then always defers to the base form.
Imports System.Threading

Partial Public Class Script
    Inherits System.Windows.Forms.Form

#Region " Initialization "

    Private _TG As New Raldemex.Interface.Databus.Traffic.M1553.Generator
    ''' <summary>
    ''' Loading starts in the FORM state, so the window begins in its form-loading mode before any
    ''' script or other object is considered.
    ''' </summary>
    Private _Loading As LOADING_OBJECT = LOADING_OBJECT.FORM
    ''' <summary>
    ''' Starts False, so a freshly built window counts as having no unsaved script edits.
    ''' </summary>
    Private _ScriptChanged As Boolean = False

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' ReDim without Preserve replaces the array declared on the field with a new two-element
        ' array (indexes 0 and 1). Its elements start as Nothing, so both paths must be created
        ' here before anything can add figures to them.
        ReDim _Path(1)
        _Path(0) = New System.Drawing.Drawing2D.GraphicsPath
        _Path(1) = New System.Drawing.Drawing2D.GraphicsPath
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' A two-element jagged array whose inner Single arrays are Nothing until assigned; the indexes
    ''' 0 and 1 line up with the two elements of _Path.
    ''' </summary>
    Private _VertPos(1)() As Single
    Private _Path(1) As System.Drawing.Drawing2D.GraphicsPath
    ''' <summary>
    ''' Declared without a size, so this and the centre-line array are Nothing until an array is
    ''' assigned; any code that reads them must allow for that.
    ''' </summary>
    Private _PathGrid() As System.Drawing.Drawing2D.GraphicsPath
    Private _PathCentreLine() As System.Drawing.Drawing2D.GraphicsPath
    Private _MarkerFont As New System.Drawing.Font("Tahoma", 14, System.Drawing.FontStyle.Bold)
    Private _MarkerBrush As New System.Drawing.SolidBrush(System.Drawing.Color.White)
    ''' <summary>
    ''' FitBlackBox keeps every glyph inside the layout rectangle, so marker labels in the larger
    ''' bold font are not clipped by or drawn past their box.
    ''' </summary>
    Private _MarkerFormat As New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.FitBlackBox)
    ''' <summary>
    ''' The cyan pen and the cyan brush below share one colour, so a time marker's line and its
    ''' label match.
    ''' </summary>
    Private _TimeMarkerPen As New System.Drawing.Pen(Drawing.Color.Cyan)
    Private _TimeMarkerFont As New System.Drawing.Font("Tahoma", 10, System.Drawing.FontStyle.Regular)
    Private _TimeMarkerBrush As New System.Drawing.SolidBrush(Drawing.Color.Cyan)
    ''' <summary>
    ''' NoWrap keeps each time marker label on a single line even if it is wider than its layout
    ''' rectangle.
    ''' </summary>
    Private _TimeMarkerFormat As New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.NoWrap)
    ''' <summary>
    ''' The three marker collections are built the same way and differ only in the second argument:
    ''' 4095 for word markers and 255 for message and time markers.
    ''' </summary>
    Private _WordMarkers As New Raldemex.Interface.Databus.Traffic.MarkerCollection(Nothing, 4095)
    Private _MessageMarkers As New Raldemex.Interface.Databus.Traffic.MarkerCollection(Nothing, 255)
    Private _TimeMarkers As New Raldemex.Interface.Databus.Traffic.MarkerCollection(Nothing, 255)


    ''' <summary>
    ''' The Thread field is Nothing until a thread object is assigned to it; the two Boolean flags
    ''' below both start False.
    ''' </summary>
    Private _GenBitStreamThread As Thread
    Private _ProcessGen As Boolean = False
    Private _RestartGen As Boolean = False
    ''' <summary>
    ''' These hold the most recently selected word and message markers and are Nothing until a
    ''' selection is stored.
    ''' </summary>
    Private _LastWordSelectedMarker As Raldemex.Interface.Databus.Traffic.Marker
    Private _LastMessageSelectedMarker As Raldemex.Interface.Databus.Traffic.Marker
    Private _Time As Double
    Private _TGLength As Double
    Private _LastByteWasCompressed As Boolean = False
    ''' <summary>
    ''' The two last-state fields are kept apart, one per line, so each can be compared on its own.
    ''' </summary>
    Private _LastStateA As Raldemex.Interface.Databus.Traffic.SIGNAL_STATE
    Private _LastStateB As Raldemex.Interface.Databus.Traffic.SIGNAL_STATE
    Private _SuppressMouseUp As Boolean
    ''' <summary>
    ''' Starts at -1 rather than 0, so a scroll position that has never been set can be told apart
    ''' from a real position of 0.
    ''' </summary>
    Private _Scroll As Integer = -1
    Private _ScrollValue As Double = 0
    ''' <summary>
    ''' The horizontal scale starts at 6; any X distance drawn through this factor is six times its
    ''' unscaled value until the field changes.
    ''' </summary>
    Private _ScaleX As Single = 6
    ''' <summary>
    ''' Unsized like the grid arrays, so the line map is Nothing until an array of markers is
    ''' assigned.
    ''' </summary>
    Private _LineMap() As Raldemex.Interface.Databus.Traffic.Marker

#End Region

#Region " Private Variables "

    ''' <summary>
    ''' The view opens at the SIGNALS zoom level; the window start and end times both start at 0
    ''' until set.
    ''' </summary>
    Private _ZoomLevel As ZOOM_LEVEL = ZOOM_LEVEL.SIGNALS
    Private _WindowStartTime As Double
    Private _WindowEndTime As Double
    Private _RepeatButton As Windows.Forms.Button
    Private _KillMsg As String

#End Region

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Follows the standard dispose pattern: the component container is released only on an
    ''' explicit Dispose (disposing True), not during finalization, when other managed objects may
    ''' already be gone.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The container can be Nothing if the designer created no components that need it, so
            ' it is checked before Dispose is called.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' Runs whether disposing is True or False, so the base form always releases its own window
        ' resources.
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' WithEvents lets event handlers bind to these controls through Handles clauses, and the
    ''' bindings follow the control whenever the field is reassigned. The fields are Nothing until
    ''' InitializeComponent creates and wires them.
    ''' </summary>
    Friend WithEvents btnMoveEnd As System.Windows.Forms.Button
    Friend WithEvents mnuEditGotoTimeMarkerNone As System.Windows.Forms.MenuItem
    Friend WithEvents btnMovePrevious As System.Windows.Forms.Button
    Friend WithEvents mnuEditGotoTimeMarker As System.Windows.Forms.MenuItem
    Friend WithEvents btnMovePreviousWord As System.Windows.Forms.Button
    Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
    Friend WithEvents lblCommandsTM As System.Windows.Forms.LinkLabel
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditClearScript As System.Windows.Forms.MenuItem
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents lblCommandsEOM As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCommandsMSG As System.Windows.Forms.LinkLabel
    Friend WithEvents btnMovePreviousMessage As System.Windows.Forms.Button
    Friend WithEvents tbrZoom As System.Windows.Forms.TrackBar
    Friend WithEvents btnMoveNextWord As System.Windows.Forms.Button
    Friend WithEvents btnMoveNextMessage As System.Windows.Forms.Button
    Friend WithEvents lblCommandsRTRT As System.Windows.Forms.LinkLabel
    Friend WithEvents btnMoveStart As System.Windows.Forms.Button
    Friend WithEvents lblCommandsRTBC As System.Windows.Forms.LinkLabel
    Friend WithEvents mnuHelpContents As System.Windows.Forms.MenuItem
    Friend WithEvents lblCommandsBCRT As System.Windows.Forms.LinkLabel
    Friend WithEvents sbpStatus As System.Windows.Forms.StatusBarPanel
    Friend WithEvents mnuFileImport As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem20 As System.Windows.Forms.MenuItem
    Friend WithEvents sbpSpacer As System.Windows.Forms.StatusBarPanel
    Friend WithEvents mnuCommandsMessagesRTRT As System.Windows.Forms.MenuItem
    Friend WithEvents mnuGoto As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuCommandsMessagesRTBC As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCommandsMessagesBCRT As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewZoom As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCommandMessages As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewZoomSignal As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewZoomWord As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewZoomMessage As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem15 As System.Windows.Forms.MenuItem
    Friend WithEvents ttpPreview As System.Windows.Forms.ToolTip
    Friend WithEvents mnuTrafficRestart As System.Windows.Forms.MenuItem
    Friend WithEvents lblCommandsCYCLEPERIOD As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCommandsCYCLECOUNT As System.Windows.Forms.LinkLabel
    Friend WithEvents mnuCommandsCYCLEPERIOD As System.Windows.Forms.MenuItem
    Friend WithEvents lblCommandsRES As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCommandsBUS As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCommandsSET As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCommandsIMG As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCommandsGAP As System.Windows.Forms.LinkLabel
    Friend WithEvents lblCommandsSW As System.Windows.Forms.LinkLabel
    Friend WithEvents btnMoveNext As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents lblCommandsDW As System.Windows.Forms.LinkLabel
    ''' <summary>
    ''' The bus trace is drawn on a PictureBoxEx rather than a plain PictureBox.
    ''' </summary>
    Friend WithEvents picBus As PictureBoxEx
    Friend WithEvents mnuPreview As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFileOpen As System.Windows.Forms.MenuItem
    Friend WithEvents lblCommandsCW As System.Windows.Forms.LinkLabel
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCommandsBUS As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents stbPreview As System.Windows.Forms.StatusBar
    Friend WithEvents MenuItem12 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuView As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileDevice As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents mnuFileDevice1 As System.Windows.Forms.MenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents MenuItem11 As System.Windows.Forms.MenuItem
    Friend WithEvents grpCommands As System.Windows.Forms.GroupBox
    Friend WithEvents mnuFileDeviceRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTraffic As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTrafficStart As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewCentreLine As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewGrid As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTrafficStop As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCommandRES As System.Windows.Forms.MenuItem
    Friend WithEvents mnuHelpAbout As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCommandsCOMMENT As System.Windows.Forms.MenuItem
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtScript As System.Windows.Forms.TextBox
    Friend WithEvents MenuItem21 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCommandsBIT As System.Windows.Forms.MenuItem
    Friend WithEvents sbpFileName As System.Windows.Forms.StatusBarPanel
    Friend WithEvents sbpError As System.Windows.Forms.StatusBarPanel
    Friend WithEvents mnuCommandsSVC As System.Windows.Forms.MenuItem
    Friend WithEvents sbpInvalidCmds As System.Windows.Forms.StatusBarPanel
    ''' <summary>
    ''' A Windows Forms Timer raises its Tick event on the UI thread, so its handlers can touch
    ''' these controls directly, unlike work done on the generator thread field.
    ''' </summary>
    Friend WithEvents timScriptUpdate As System.Windows.Forms.Timer
    Friend WithEvents mnuCommandsIMG As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileNew As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSave As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCommandsGAP As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileSaveAs As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCommandsSW As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCommandsDW As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCut As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditPaste As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCommandsCW As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditDynamicUpdate As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem19 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem14 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem17 As System.Windows.Forms.MenuItem

End Class
