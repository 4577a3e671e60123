Namespace Traffic

    ''' <summary>
    ''' One stretch of a bus signal: a state held for Length microseconds.
    ''' </summary>
    Public Class Period
        Private _Value As SIGNAL_STATE
        Private _Length As Double
        Private _Tag As Object
        Friend _Owner As PeriodCollection

        Public Sub New(ByVal Value As SIGNAL_STATE, ByVal Length As Double)
            _Value = Value
            _Length = Length
        End Sub

        Public Property Value() As SIGNAL_STATE
            Get
                Return _Value
            End Get
            Set(ByVal Value As SIGNAL_STATE)
                _Value = Value
            End Set
        End Property

        ''' <summary>
        ''' The length in microseconds. A change is carried into the owning collection's total.
        ''' </summary>
        Public Property Length() As Double
            Get
                Return _Length
            End Get
            Set(ByVal Value As Double)
                If Not _Owner Is Nothing Then _Owner._Length += Value - _Length
                _Length = Value
            End Set
        End Property

        Public Property Tag() As Object
            Get
                Return _Tag
            End Get
            Set(ByVal Value As Object)
                _Tag = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Periods in time order, with their total length kept as they are added or changed.
    ''' </summary>
    Public Class PeriodCollection
        Private _Periods As New List(Of Period)
        Friend _Length As Double

        Public ReadOnly Property Count() As Integer
            Get
                Return _Periods.Count
            End Get
        End Property

        ''' <summary>
        ''' The total of the periods' lengths in microseconds.
        ''' </summary>
        Public ReadOnly Property Length() As Double
            Get
                Return _Length
            End Get
        End Property

        Public ReadOnly Property Periods(ByVal Index As Integer) As Period
            Get
                Return _Periods(Index)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Period
            Get
                Return _Periods(Index)
            End Get
        End Property

        Public Function Add(ByVal Value As SIGNAL_STATE, ByVal Length As Double) As Period
            Dim p As New Period(Value, Length)
            p._Owner = Me
            _Periods.Add(p)
            _Length += Length
            Return p
        End Function

        Friend Sub Clear()
            _Periods.Clear()
            _Length = 0
        End Sub

        ''' <summary>
        ''' A new collection holding new periods with the same states and lengths.
        ''' </summary>
        Friend Function Copy() As PeriodCollection
            Copy = New PeriodCollection
            For Each p As Period In _Periods
                Copy.Add(p.Value, p.Length)
            Next
        End Function
    End Class

End Namespace
