' A modal form for hand-editing the timing of one bus word taken from a Marker. The constructor
' reads the marker's hex text as a command, data or status word and gets the generator's reference
' periods for it, while Load takes the marker's own editable periods. CreateRawTransitions and
' CreateTransitions turn each collection into Transition objects kept in each period's Tag, and
' Paint draws the reference trace in dark green under the edited one. Clicks and arrow keys pick
' an edge, Ctrl+arrows move it through MoveTransition, and each rebuild writes the new total
' length back to the marker.
Imports Raldemex.Interface.Databus.Traffic
Imports Raldemex.Interface.Databus.M1553
Imports System.Drawing.Drawing2D

Public Class Word

    Public Sub New(ByVal Marker As Marker)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        _Marker = Marker

        Select Case _Marker.Type
            Case MARKER_TYPE.RX_COMMAND_WORD, MARKER_TYPE.TX_COMMAND_WORD
                ' The &H prefix makes CInt read the marker text as hexadecimal, so text 1A2B
                ' becomes 6699; a marker of any other type leaves _Word unset before the generator
                ' call.
                _Word = New CommandWord(CInt("&H" & _Marker.Text), 0)
            Case MARKER_TYPE.DATA_WORD
                _Word = New DataWord(CInt("&H" & _Marker.Text), BUS.A, Raldemex.Interface.Databus.PARITY.None)
            Case MARKER_TYPE.STATUS_WORD
                _Word = New StatusWord(CInt("&H" & _Marker.Text), 0)
        End Select

        ' _WordPeriods is the reference timing of the unmodified word: nothing here edits it,
        ' Reset copies it back, and ScriptEntry and the paint code compare against it.
        _WordPeriods = Raldemex.Interface.Databus.Traffic.M1553.Generator.GetWordPeriods(_Word)

    End Sub

    ''' <summary>
    ''' Lists only the periods whose edited length differs from the reference, each as index, first
    ''' letter of its level name and length with five decimals; if only period 3 differs, is LOW and
    ''' is 0.5 long, the result is [3L0.50000]. When no length differs, ret is never assigned and
    ''' Nothing is returned.
    ''' </summary>
    Public ReadOnly Property ScriptEntry() As String
        Get
            Dim Modified As Boolean = False

            ' Both collections are read by the same index, so the edited periods are expected to
            ' match the reference periods one for one.
            For i As Integer = 0 To _Periods.Count - 1
                If _Periods.Periods(i).Length <> _WordPeriods.Periods(i).Length Then Modified = True
            Next

            Dim ret As String

            If Modified = True Then
                ret = "["
                For i As Integer = 0 To _WordPeriods.Count - 1
                    If _Periods.Periods(i).Length <> _WordPeriods.Periods(i).Length Then
                        ret &= i & Mid(_Periods.Periods(i).Value.ToString, 1, 1) & FormatNumber(_Periods.Periods(i).Length, 5, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & ","
                    End If
                Next
                ret = Mid(ret, 1, ret.Length - 1) & "]"
            End If

            Return ret
        End Get
    End Property

    ''' <summary>
    ''' One edge of the drawn waveform: a vertical segment at a single X from the end of the
    ''' previous period at its level (Point1) to the start of a period at its own level (Point2),
    ''' with Value being the level that period is in.
    ''' </summary>
    Public Class Transition
        Private _Path As New Drawing2D.GraphicsPath
        Private _Point1, _Point2 As PointF
        Private _Selected As Boolean
        Private _Value As SIGNAL_STATE

        Public ReadOnly Property Point1() As PointF
            Get
                Return _Point1
            End Get
        End Property

        Public ReadOnly Property Point2() As PointF
            Get
                Return _Point2
            End Get
        End Property

        Public ReadOnly Property Path() As Drawing2D.GraphicsPath
            Get
                Return _Path
            End Get
        End Property

        Public Property Selected() As Boolean
            Get
                Return _Selected
            End Get
            Set(ByVal Value As Boolean)
                _Selected = Value
            End Set
        End Property

        Public ReadOnly Property Value() As SIGNAL_STATE
            Get
                Return _Value
            End Get
        End Property

        Public Sub New(ByVal Point1 As PointF, ByVal Point2 As PointF, ByVal Value As SIGNAL_STATE)
            _Point1 = Point1
            _Point2 = Point2
            _Value = Value
            ' PointF.IsEmpty is true only at (0,0); the first period's edge is built with an unset
            ' start point, so its path stays empty and never draws or takes a click.
            If _Point1.IsEmpty = False And _Point2.IsEmpty = False Then
                _Path.AddLine(_Point1, _Point2)
            End If
        End Sub

    End Class

    Private _Loading As Boolean = True
    Private _Marker As Marker
    Private _Periods As PeriodCollection
    Private _Word As BaseWord
    Private _WordPeriods As PeriodCollection
    ''' <summary>
    ''' Y position of each level, indexed by a period's SIGNAL_STATE value taken as an integer.
    ''' </summary>
    Private _VertPos(2) As Double

    Private _SelectionFont As New Font("Tahoma", 10, FontStyle.Regular)
    Private _SelectionBrush As New System.Drawing.SolidBrush(Color.Yellow)
    Private _SelectionFormat As New StringFormat(StringFormatFlags.NoWrap)

    Private _Pen As New Pen(Color.Lime)
    Private _RawPen As New Pen(Color.DarkGreen)
    Private _SelectedPen As New Pen(Color.Yellow)

    ''' <summary>
    ''' Screen pixels per period-length unit; Paint scales X by it, and every X measured in pixels
    ''' (arrow width, mouse X, hit-test pen) is divided by it to land in period units.
    ''' </summary>
    Private _XScale As Integer = 20

    Private Sub Word_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        lblDescription.Text = _Marker.ToString
        _Periods = _Marker.GetPeriods
        ' The pens are narrowed by the paint's X scale, so that they draw one pixel wide.
        _Pen.ScaleTransform(1 / _XScale, 1)
        _RawPen.ScaleTransform(1 / _XScale, 1)
        _SelectedPen.ScaleTransform(1 / _XScale, 1)

        ' Value 1 is drawn highest at y=20, value 0 at 50 and value 2 lowest at 80, since screen Y
        ' grows downward.
        _VertPos(1) = 20
        _VertPos(0) = 50
        _VertPos(2) = 80

        ' The reference edges are built first; CreateTransitions then selects index 1, since index
        ' 0 has no drawn edge and the selection code reads the period before the selected one.
        CreateRawTransitions()
        CreateTransitions(1)
        picOK.Image = imlWord.Images(0)
        picReset.Image = imlWord.Images(1)
    End Sub

    Private Sub Word_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        ' Only the first activation moves focus to the picture box; clearing _Loading stops later
        ' activations from taking it again.
        If _Loading = True Then
            picWord.Focus()
            _Loading = False
        End If
    End Sub

    Private Sub picWord_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picWord.Paint
        Dim i As Integer
        Dim SelectionArrow(3) As PointF
        Dim t As Transition
        With e.Graphics
            '/// set scale
            .ScaleTransform(_XScale, 1)

            ' First pass draws the reference trace: for each period after the first, the flat line
            ' back from its edge over the previous period's length, then the edge itself.
            For i = 0 To _WordPeriods.Count - 1

                t = _WordPeriods.Periods(i).Tag

                If i <> 0 Then
                    .DrawLine(_RawPen, t.Point1, New PointF(t.Point1.X - _WordPeriods.Periods(i - 1).Length, t.Point1.Y))
                End If

                If t.Path Is Nothing = False Then
                    .DrawPath(_RawPen, t.Path)
                End If

            Next

            ' After the loop i equals Count and t is the last edge, so this draws the flat line of
            ' the final period, which no edge closes.
            .DrawLine(_RawPen, t.Point2, New PointF(t.Point2.X + _WordPeriods.Periods(i - 1).Length, t.Point2.Y))

            '/// draw every transition and the spaces between them
            For i = 0 To _Periods.Count - 1

                '/// draw transition
                t = _Periods.Periods(i).Tag

                If i <> 0 Then  '/// do not draw a line for the first point on the axis (zero length)
                    .DrawLine(_Pen, t.Point1, New PointF(t.Point1.X - _Periods.Periods(i - 1).Length, t.Point1.Y))
                End If

                If t.Path Is Nothing = False Then
                    If t.Selected = True Then
                        .DrawPath(_SelectedPen, t.Path)

                        ' Point1 above Point2 means the edge runs downward on screen; a yellow
                        ' triangle is put with its tip on each end, a 5 pixel one above pointing
                        ' down and a 6 pixel one below pointing up, with X offsets divided by
                        ' _XScale so they keep their pixel width after scaling.
                        If t.Point1.Y < t.Point2.Y Then
                            SelectionArrow(0) = t.Point1
                            SelectionArrow(1).X = t.Point1.X - (5 / _XScale)
                            SelectionArrow(1).Y = t.Point1.Y - 5
                            SelectionArrow(2).X = t.Point1.X + (5 / _XScale)
                            SelectionArrow(2).Y = t.Point1.Y - 5
                            SelectionArrow(3) = t.Point1
                            .FillPolygon(New SolidBrush(Color.Yellow), SelectionArrow)
                            SelectionArrow(0) = t.Point2
                            SelectionArrow(1).X = t.Point2.X - (6 / _XScale)
                            SelectionArrow(1).Y = t.Point2.Y + 6
                            SelectionArrow(2).X = t.Point2.X + (6 / _XScale)
                            SelectionArrow(2).Y = t.Point2.Y + 6
                            SelectionArrow(3) = t.Point2
                            .FillPolygon(New SolidBrush(Color.Yellow), SelectionArrow)
                        Else
                            ' Upward edge: the same two arrows with the ends swapped, so the
                            ' smaller arrow again sits above.
                            SelectionArrow(0) = t.Point2
                            SelectionArrow(1).X = t.Point2.X - (5 / _XScale)
                            SelectionArrow(1).Y = t.Point2.Y - 5
                            SelectionArrow(2).X = t.Point2.X + (5 / _XScale)
                            SelectionArrow(2).Y = t.Point2.Y - 5
                            SelectionArrow(3) = t.Point2
                            .FillPolygon(New SolidBrush(Color.Yellow), SelectionArrow)
                            SelectionArrow(0) = t.Point1
                            SelectionArrow(1).X = t.Point1.X - (6 / _XScale)
                            SelectionArrow(1).Y = t.Point1.Y + 6
                            SelectionArrow(2).X = t.Point1.X + (6 / _XScale)
                            SelectionArrow(2).Y = t.Point1.Y + 6
                            SelectionArrow(3) = t.Point1
                            .FillPolygon(New SolidBrush(Color.Yellow), SelectionArrow)
                        End If

                        ' Lengths are in units where 1 is 1000 ns: with left 0.97917, right
                        ' 0.52083 and reference 0.5 it shows left: 979ns, right: 521ns, offset:
                        ' -21ns. Reading i - 1 needs the selected index to be at least 1.
                        lblSelectionText.Text = "left: " & CInt(_Periods.Periods(i - 1).Length * 1000) & "ns      right: " & CInt(_Periods.Periods(i).Length * 1000) & "ns      offset: " & CInt((_WordPeriods.Periods(i).Length - _Periods.Periods(i).Length) * 1000) & "ns"

                    Else
                        .DrawPath(_Pen, t.Path)
                    End If
                End If
            Next i

            ' Closes the edited trace with the flat line of its final period, as for the reference
            ' trace.
            .DrawLine(_Pen, t.Point2, New PointF(t.Point2.X + _Periods.Periods(i - 1).Length, t.Point2.Y))

        End With
    End Sub

    ''' <summary>
    ''' Hit-tests each edge in period units; a hit clears all selection and selects that edge, so
    ''' when several are hit the last in order stays selected, and a click that hits nothing keeps
    ''' the current selection.
    ''' </summary>
    Private Sub picWord_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picWord.MouseDown
        Dim t As Transition

        For i As Integer = 0 To _Periods.Count - 1
            t = _Periods.Periods(i).Tag
            If t Is Nothing = False Then
                ' The test pen is 1/_XScale units wide, so the click must fall within about one
                ' screen pixel of the edge's X.
                If t.Path.IsOutlineVisible(CSng(e.X / _XScale), e.Y, New System.Drawing.Pen(Color.Yellow, 1 / _XScale)) = True Then
                    ClearTransitionSelection()
                    t.Selected = True
                    picWord.Invalidate()
                End If
            End If
        Next
    End Sub

    Private Sub Word_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Ctrl+Left passes a positive offset, which MoveTransition takes from the period before
        ' the edge, so the edge moves left by 0.02083 units, about 20.83 ns; Shift is forwarded as
        ' AffectWordLength.
        Select Case e.KeyCode
            Case Keys.Escape
                DialogResult = Windows.Forms.DialogResult.Cancel
                Close()

            Case Keys.Enter
                DialogResult = Windows.Forms.DialogResult.OK
                Close()

            Case Keys.Left
                If e.Control = True Then
                    MoveTransition(0.02083, e.Shift)
                Else
                    SelectPreviousTransition()
                End If

            Case Keys.Right
                If e.Control = True Then
                    MoveTransition(-0.02083, e.Shift)
                Else
                    SelectNextTransition()
                End If
        End Select
    End Sub

    Private Sub picOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picOK.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub picReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picReset.Click
        ' The raw word is shown as hex padded to four places with spaces; on Yes each edited
        ' period takes back the reference level and length, and the edges are rebuilt with index 1
        ' selected.
        If MsgBox("Do you wish to revert this word back to its default raw word (" & Hex(_Word.Raw).PadLeft(4, " "c) & ") form?", MsgBoxStyle.YesNo Or MsgBoxStyle.Information, "Reset Word") = MsgBoxResult.Yes Then
            For i As Integer = 0 To _Periods.Count - 1
                _Periods.Periods(i).Value = _WordPeriods.Periods(i).Value
                _Periods.Periods(i).Length = _WordPeriods.Periods(i).Length
            Next i

            Call CreateTransitions()
            picWord.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Lays the edited word out centred in the picture box: the start X is half the spare width in
    ''' period units, so a 600 pixel box (30 units) and a word 20 units long start at 5. Only
    ''' SelectedIndex ends up selected, as each new Transition starts unselected.
    ''' </summary>
    Private Sub CreateTransitions(Optional ByVal SelectedIndex As Integer = 1)
        Dim p1, p2 As PointF
        Dim t As Transition
        Dim XPosition As Double = ((picWord.Width / _XScale) - _Periods.Length) / 2
        Dim Offset As Double = 0

        For i As Integer = 0 To _Periods.Count - 1
            p1 = New PointF(XPosition, _VertPos(_Periods.Periods(i).Value))
            ' p2 still holds the previous period's end, or (0,0) on the first pass, which leaves
            ' the first edge without a line.
            t = New Transition(p2, p1, _Periods.Periods(i).Value)
            If i = SelectedIndex Then
                t.Selected = True
            End If
            _Periods.Periods(i).Tag = t
            p2 = New PointF(XPosition + _Periods.Periods(i).Length, _VertPos(_Periods.Periods(i).Value))
            XPosition += _Periods.Periods(i).Length
            Offset += _Periods.Periods(i).Length
        Next

        ' The summed length goes to the marker, so moves made with Shift change the marker's
        ' length.
        _Marker.Length = Offset
    End Sub

    ''' <summary>
    ''' Same layout as CreateTransitions for the reference periods, with no selection; it is centred
    ''' on its own total, so the two traces line up only while their totals match.
    ''' </summary>
    Private Sub CreateRawTransitions()
        Dim p1, p2 As PointF
        Dim t As Transition
        Dim XPosition As Double = ((picWord.Width / _XScale) - _WordPeriods.Length) / 2
        Dim Offset As Double = 0

        For i As Integer = 0 To _WordPeriods.Count - 1
            p1 = New PointF(XPosition, _VertPos(_WordPeriods.Periods(i).Value))
            t = New Transition(p2, p1, _WordPeriods.Periods(i).Value)
            _WordPeriods.Periods(i).Tag = t
            p2 = New PointF(XPosition + _WordPeriods.Periods(i).Length, _VertPos(_WordPeriods.Periods(i).Value))
            XPosition += _WordPeriods.Periods(i).Length
            Offset += _WordPeriods.Periods(i).Length
        Next
    End Sub

    Private Sub ClearTransitionSelection()
        Dim t As Transition
        For i As Integer = 0 To _Periods.Count - 1
            t = _Periods.Periods(i).Tag
            If t Is Nothing = False Then
                t.Selected = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Searches from index 1, since index 0 never holds a drawn edge; if nothing is selected the
    ''' loop falls through and the function returns 0, the Integer default.
    ''' </summary>
    Private Function GetSelectedIndex() As Integer
        Dim t As Transition

        For i As Integer = 1 To _Periods.Count - 1
            'If(Periods(N_1).N or TAG).selected DO
            t = _Periods.Periods(i).Tag
            If t.Selected = True Then
                Return i
            End If
        Next
    End Function

    ''' <summary>
    ''' Moves the keyboard selection to the next edge, wrapping from the last index to 1 and passing
    ''' over edges into LOW.
    ''' </summary>
    Private Sub SelectNextTransition()
        Dim i As Integer = GetSelectedIndex()
        Dim t As Transition
        Dim nextIndex As Integer

        t = _Periods.Periods(i).Tag
        t.Selected = False

        If i = _Periods.Count - 1 Then
            nextIndex = 1
        Else
            nextIndex = i + 1
        End If
Retry:
        ' The scan leaves t on the first edge into a level other than LOW, or on the last edge
        ' checked if none is found.
        For i = nextIndex To _Periods.Count - 1
            'If(Periods(N_MOVE).N or TAG).isTransition DO"
            t = _Periods.Periods(i).Tag
            If t.Path Is Nothing Then Continue For
            If t.Value = SIGNAL_STATE.LOW Then Continue For
            Exit For
        Next

        ' A LOW edge left in t means the scan reached the end without a match, so it restarts from
        ' index 1.
        If t.Value = SIGNAL_STATE.LOW Then
            nextIndex = 1
            GoTo Retry
        End If

        t.Selected = True
        picWord.Invalidate()
    End Sub

    ''' <summary>
    ''' Mirror of SelectNextTransition, walking down from the current index and wrapping from 1 to
    ''' the last index.
    ''' </summary>
    Private Sub SelectPreviousTransition()
        Dim i As Integer = GetSelectedIndex()
        Dim t As Transition
        Dim nextIndex As Integer

        t = _Periods.Periods(i).Tag
        t.Selected = False

        If i = 1 Then
            nextIndex = _Periods.Count - 1
        Else
            nextIndex = i - 1
        End If

Retry:
        For i = nextIndex To 1 Step -1
            'If(Periods(N_MOVE).N or TAG).isTransition DO"
            t = _Periods.Periods(i).Tag
            ' Skips transitions into LOW. Searching past the start starts again from the end.
            If t.Path Is Nothing Then Continue For
            If t.Value = SIGNAL_STATE.LOW Then Continue For
            Exit For
        Next

        ' As in SelectNextTransition, a LOW edge left in t means nothing was found below, so the
        ' search resumes from the last index.
        If t.Value = SIGNAL_STATE.LOW Then
            nextIndex = _Periods.Count - 1
            GoTo Retry
        End If

        t.Selected = True
        picWord.Invalidate()
    End Sub

    ''' <summary>
    ''' Without AffectWordLength the edge slides: the period before it loses Offset and the selected
    ''' period gains it, keeping the word's total; 1.0 and 0.5 with Offset 0.02083 become 0.97917
    ''' and 0.52083, and a step leaving either under 0.02 is dropped whole. With it only the
    ''' selected period changes, so the word's total changes by Offset.
    ''' </summary>
    Private Sub MoveTransition(ByVal Offset As Double, ByVal AffectWordLength As Boolean)
        Dim i As Integer = GetSelectedIndex()
        Dim t As Transition = _Periods.Periods(i).Tag

        If AffectWordLength = False Then
            'If ((Periods(A-1).N or LENGTH)-O or LENGTH < 20ns) or ((Periods(A).N or LENGTH)+O or LENGTH < 20ns)
            If _Periods.Periods(i - 1).Length - Offset < 0.02 Or _Periods.Periods(i).Length + Offset < 0.02 Then Exit Sub
            _Periods.Periods(i - 1).Length = _Periods.Periods(i - 1).Length - Offset
        ElseIf _Periods.Periods(i).Length + Offset < 0.02 Then
            ' A period is never made shorter than 20 ns.
            Exit Sub
        End If

        _Periods.Periods(i).Length = _Periods.Periods(i).Length + Offset

        ' Rebuilding with i keeps the moved edge selected and passes the new total to the marker.
        CreateTransitions(i)
        picWord.Invalidate()
    End Sub

End Class
