Namespace Traffic

    ''' <summary>
    ''' One bus's signal as periods from time 0, with the markers that describe it.
    ''' </summary>
    Public Class Stream
        Private _Periods As New PeriodCollection
        Private _Markers As MarkerCollection

        Public Sub New()
            _Markers = New MarkerCollection(Me, 4095)
        End Sub

        Public ReadOnly Property Periods() As PeriodCollection
            Get
                Return _Periods
            End Get
        End Property

        Public ReadOnly Property Markers() As MarkerCollection
            Get
                Return _Markers
            End Get
        End Property

        ''' <summary>
        ''' The end of what has been added, in microseconds.
        ''' </summary>
        Public ReadOnly Property Position() As Double
            Get
                Return _Periods.Length
            End Get
        End Property

        ''' <summary>
        ''' The most traffic a cycle may hold: 2 seconds, in microseconds.
        ''' </summary>
        Public ReadOnly Property MaxLength() As Double
            Get
                Return 2000000
            End Get
        End Property

        ''' <summary>
        ''' The state in the middle of each Resolution-microsecond step from 0 to the end. A 20 µs
        ''' stream at 0.5 gives 40 states.
        ''' </summary>
        Public Function GetStateArray(ByVal Resolution As Double) As SIGNAL_STATE()
            Dim States(CInt(Math.Ceiling(Position / Resolution - 0.000001)) - 1) As SIGNAL_STATE
            Dim Index As Integer = 0
            Dim PeriodEnd As Double = 0
            Dim Time As Double

            For i As Integer = 0 To States.Length - 1
                Time = (i + 0.5) * Resolution
                Do While Index < _Periods.Count AndAlso PeriodEnd + _Periods(Index).Length <= Time
                    PeriodEnd += _Periods(Index).Length
                    Index += 1
                Loop
                If Index < _Periods.Count Then States(i) = _Periods(Index).Value
            Next

            Return States
        End Function

        Friend Sub Clear()
            _Periods.Clear()
            _Markers.Clear()
        End Sub
    End Class

End Namespace
