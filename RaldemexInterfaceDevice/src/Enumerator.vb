''' <summary>
''' Walks a collection by position: _Pos starts before the first item, MoveNext checks it against
''' the live Count, and Current reads the item through the collection's late-bound default indexer,
''' so the collection passed in must also implement ICollection.
''' </summary>
Friend NotInheritable Class Enumerator
    Implements IEnumerator

    Private _Pos As Integer = -1
    Private _Collection As ICollection

    Public Sub New(ByVal Collection As IEnumerable)
        _Collection = Collection
    End Sub

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        If _Pos < (_Collection.Count - 1) Then
            _Pos += 1
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        _Pos = -1
    End Sub

    Public ReadOnly Property Current() As Object Implements IEnumerator.Current
        Get
            Return CObj(_Collection)(_Pos)
        End Get
    End Property
End Class
