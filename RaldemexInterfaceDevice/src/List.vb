''' <summary>
''' Pairs a Hashtable of keyed objects with an ArrayList of the keys in insertion order, so entries
''' can be read or replaced by key or by position. Add, Clear and both Remove overloads change the
''' two together to keep them aligned.
''' </summary>
Friend Class List

    Private _Hashtable As Hashtable
    Private _ArrayList As ArrayList

    Public Sub New()

        _Hashtable = New Hashtable
        _ArrayList = New ArrayList
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _Hashtable.Count
        End Get
    End Property

    Default Public Property Item(ByVal Key As String) As Object
        Get
            Return _Hashtable(Key)
        End Get
        Set(ByVal Value As Object)
            ' Setting by key only replaces an existing entry holding a non-Nothing value; an
            ' unknown key is ignored, not added.
            If _Hashtable(Key) Is Nothing Then Exit Property
            _Hashtable(Key) = Value
        End Set
    End Property

    Default Public Property Item(ByVal Index As Integer) As Object
        Get
            ' A position at or past the key count gives Nothing on read and is ignored on write.
            If Index < _ArrayList.Count Then
                Return _Hashtable.Item(_ArrayList.Item(Index))
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Object)
            If Index < _ArrayList.Count Then
                _Hashtable.Item(_ArrayList.Item(Index)) = Value
            Else
                Exit Property
            End If
        End Set
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean
        Get
            Return _Hashtable.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object
        Get
            Return _Hashtable.SyncRoot
        End Get
    End Property

    Public Sub Clear()
        _Hashtable.Clear()
        _ArrayList.Clear()
    End Sub

    Public Sub Add(ByVal Key As String, ByVal Item As Object)
        ' Hashtable.Add throws on a duplicate key before the key is appended, so the key list
        ' stays in step with the table.
        _Hashtable.Add(Key, Item)
        _ArrayList.Add(Key)
    End Sub

    Public Sub Remove(ByVal Key As String)
        _Hashtable.Remove(Key)
        _ArrayList.Remove(Key)
    End Sub

    Public Sub Remove(ByVal Index As Integer)
        ' The key is looked up by position before it leaves the list.
        _Hashtable.Remove(_ArrayList(Index))
        _ArrayList.RemoveAt(Index)
    End Sub
End Class
