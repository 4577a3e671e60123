' Wraps the NetClient given at construction so a server event can hand that client to its
' handlers.
Namespace REMOTE

    Public Class NetServerClientEventArgs

        Private _NetClient As NetClient

        Public ReadOnly Property NetClient() As NetClient
            Get
                Return _NetClient
            End Get
        End Property

        Public Sub New(ByRef NetClient As NetClient)
            _NetClient = NetClient
        End Sub
    End Class

End Namespace
