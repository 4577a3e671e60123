Imports System.Drawing

Namespace Traffic

    ''' <summary>
    ''' Marks a span of a stream (a word, message, gap or time) with its type and text. Tag holds
    ''' the script position "line,offset" that made it; Rect is where the preview draws it.
    ''' </summary>
    Public Class Marker
        ''' <summary>
        ''' Where the marked span begins, in µs from the start of its stream; Generator.AddWord
        ''' passes the stream's Position before the word's periods are appended.
        ''' </summary>
        Private _Start As Double
        Private _Length As Double
        Private _Type As MARKER_TYPE
        ''' <summary>
        ''' Only time markers use this. Every other marker keeps MIDDLE.
        ''' </summary>
        Private _SubType As MARKER_SUBTYPE = MARKER_SUBTYPE.MIDDLE
        Private _Text As String
        Private _Tag As String
        Private _Selected As Boolean
        ''' <summary>
        ''' Markers start visible. Nothing in this class reads the flag.
        ''' </summary>
        Private _Visible As Boolean = True
        Private _Rect As RectangleF
        ''' <summary>
        ''' Only word markers get this, from Generator.AddWord, and it holds the word's periods
        ''' after any error edits. It stays Nothing for markers built through the constructor alone.
        ''' </summary>
        Friend _Periods As PeriodCollection
        ''' <summary>
        ''' ToString shows this for the four word types. AddWord fills it with the word's own
        ''' ToString and its bus, for example "Data Word 00FF on Bus A".
        ''' </summary>
        Friend _Description As String

        ''' <summary>
        ''' Start and Length are in µs. For a word marker, Text is its raw value as four hex digits.
        ''' </summary>
        Public Sub New(ByVal Start As Double, ByVal Length As Double, ByVal Type As MARKER_TYPE, ByVal Text As String, ByVal Tag As String)
            _Start = Start
            _Length = Length
            _Type = Type
            _Text = Text
            _Tag = Tag
        End Sub

        Public Property Start() As Double
            Get
                Return _Start
            End Get
            Set(ByVal Value As Double)
                _Start = Value
            End Set
        End Property

        Public Property Length() As Double
            Get
                Return _Length
            End Get
            Set(ByVal Value As Double)
                _Length = Value
            End Set
        End Property

        ''' <summary>
        ''' For example, a 20 µs word that starts at 40 ends at 60.
        ''' </summary>
        Public ReadOnly Property [End]() As Double
            Get
                Return _Start + _Length
            End Get
        End Property

        Public Property Type() As MARKER_TYPE
            Get
                Return _Type
            End Get
            Set(ByVal Value As MARKER_TYPE)
                _Type = Value
            End Set
        End Property

        Public Property SubType() As MARKER_SUBTYPE
            Get
                Return _SubType
            End Get
            Set(ByVal Value As MARKER_SUBTYPE)
                _SubType = Value
            End Set
        End Property

        ''' <summary>
        ''' A word marker's text is its raw word in hex.
        ''' </summary>
        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal Value As String)
                _Text = Value
            End Set
        End Property

        Public Property Tag() As String
            Get
                Return _Tag
            End Get
            Set(ByVal Value As String)
                _Tag = Value
            End Set
        End Property

        Public Property Selected() As Boolean
            Get
                Return _Selected
            End Get
            Set(ByVal Value As Boolean)
                _Selected = Value
            End Set
        End Property

        Public Property Visible() As Boolean
            Get
                Return _Visible
            End Get
            Set(ByVal Value As Boolean)
                _Visible = Value
            End Set
        End Property

        ''' <summary>
        ''' Nothing here sets it, so it stays an empty RectangleF until the preview assigns one.
        ''' </summary>
        Public Property Rect() As RectangleF
            Get
                Return _Rect
            End Get
            Set(ByVal Value As RectangleF)
                _Rect = Value
            End Set
        End Property

        ''' <summary>
        ''' A copy of the word's periods as they were generated, to edit; Nothing for other markers.
        ''' </summary>
        Public Function GetPeriods() As PeriodCollection
            ' A marker that AddWord did not create has no periods.
            If _Periods Is Nothing Then Return Nothing
            ' A copy is returned so that editing it cannot change the periods this marker
            ' recorded.
            Return _Periods.Copy
        End Function

        Public Overrides Function ToString() As String
            Dim Name As String
            Select Case _Type
                Case MARKER_TYPE.TIME : Name = "Time Marker"
                Case MARKER_TYPE.MESSAGE : Name = "Message"
                Case MARKER_TYPE.MESSAGE_BC2RT : Name = "BC->RT Message"
                Case MARKER_TYPE.MESSAGE_RT2BC : Name = "RT->BC Message"
                Case MARKER_TYPE.MESSAGE_RT2RT : Name = "RT->RT Message"
                Case MARKER_TYPE.GAP : Name = "Gap"
                ' Types 2 to 5 are the word types. An unset description gives an empty name here,
                ' because concatenating Nothing yields an empty string.
                Case Else : Name = _Description
            End Select
            ' Text is skipped for word markers because their description already contains the same
            ' hex.
            If _Type < MARKER_TYPE.RX_COMMAND_WORD OrElse _Type > MARKER_TYPE.STATUS_WORD Then
                If _Text <> "" Then Name &= " " & _Text
            End If
            ' For example, a gap from 20 to 24 µs prints as "Gap (20.000µs to 24.000µs)".
            Return Name & " (" & Format(_Start, "0.000") & "µs to " & Format([End], "0.000") & "µs)"
        End Function
    End Class

    ''' <summary>
    ''' Markers in the order they were added.
    ''' </summary>
    Public Class MarkerCollection
        ''' <summary>
        ''' Stored and passed on to every collection GetMarkers builds. Nothing in this class reads
        ''' it.
        ''' </summary>
        Private _Parent As Object
        Private _Markers As List(Of Marker)

        Public Sub New(ByVal Parent As Object, ByVal Capacity As Integer)
            _Parent = Parent
            ' Capacity only pre-sizes the list. More markers can still be added.
            _Markers = New List(Of Marker)(Capacity)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _Markers.Count
            End Get
        End Property

        Public ReadOnly Property Marker(ByVal Index As Integer) As Marker
            Get
                Return _Markers(Index)
            End Get
        End Property

        Public Function Add(ByVal Marker As Marker) As Marker
            _Markers.Add(Marker)
            ' The same marker is returned, which lets AddWord hand it straight back to its caller.
            Return Marker
        End Function

        Public Function Add(ByVal Start As Double, ByVal Length As Double, ByVal Type As MARKER_TYPE, ByVal Text As String, ByVal Tag As String) As Marker
            Return Add(New Marker(Start, Length, Type, Text, Tag))
        End Function

        Public Function IndexOf(ByVal Marker As Marker) As Integer
            ' Marker does not override Equals, so this matches by reference and gives -1 for a
            ' marker that is not here.
            Return _Markers.IndexOf(Marker)
        End Function

        Public Sub Clear()
            _Markers.Clear()
        End Sub

        ''' <summary>
        ''' The markers that start from FromTime to ToTime inclusive, in their order here.
        ''' </summary>
        Public Function GetMarkers(ByVal FromTime As Double, ByVal ToTime As Double) As MarkerCollection
            ' The result holds the same Marker objects, not copies, so selecting one there also
            ' selects it here.
            GetMarkers = New MarkerCollection(_Parent, 0)
            For Each m As Marker In _Markers
                ' Only the start is tested, so a marker running from 15 to 35 is left out of a
                ' search from 20 to 30.
                If m.Start >= FromTime AndAlso m.Start <= ToTime Then GetMarkers.Add(m)
            Next
        End Function
    End Class

End Namespace
