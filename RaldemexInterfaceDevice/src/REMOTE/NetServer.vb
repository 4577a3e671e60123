' Runs a TCP listener for a device and keeps a NetClient for each connection it accepts. Start
' binds and listens, then a background thread keeps one BeginAccept pending and waits on the stop
' event and on the accept event that ServerAccept sets. ServerAccept wraps each accepted socket in
' a server-type NetClient, adds it to _Clients, tells the device and subscribes to its
' OnDisconnected, whose handler removes it again. Stop signals the thread, disconnects every
' client, and closes and replaces the listening socket so Start can bind again; Write sends one
' buffer to every client.
Imports System
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace REMOTE
    Public Class NetServer
        Implements IDisposable

#Region "Variables"
        Dim _Device As IDevice
        Dim _ServerEP As IPEndPoint
        Dim _Server As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.IP)
        ''' <summary>
        ''' Filled on the accept callback thread and emptied from whichever thread raises a client's
        ''' OnDisconnected, as well as by Stop.
        ''' </summary>
        Dim _Clients As New ArrayList
        ''' <summary>
        ''' ServerAccept checks this flag, so clearing it before the listener closes keeps late
        ''' accepts from creating clients.
        ''' </summary>
        Dim _Running As Boolean = False

        Dim _ServerThread As Thread
        Dim _Server_Stop As ManualResetEvent = New ManualResetEvent(False)
        Dim _Accept_Event As AutoResetEvent = New AutoResetEvent(False)
#End Region

#Region "Properties"
        <Category("General"), _
        Description("States whether the NetServer is running or not")> _
        Property Running() As Boolean
            Get
                Return _Running
            End Get
            Set(ByVal Value As Boolean)
                ' Start can refuse or fail, so setting True does not ensure Running reads True
                ' afterwards.
                If Value = True Then
                    'Start the server.
                    If Not _Running Then Me.Start()
                Else
                    'Stop the server
                    If _Running Then Me.Stop()
                End If
            End Set
        End Property

        <Category("General"), _
        Description("The port on which the server will listen.")> _
        Property Port() As Integer
            Get
                Return _ServerEP.Port
            End Get
            Set(ByVal Value As Integer)
                ' Used at the next Bind; changing it while running does not move the listening
                ' socket.
                _ServerEP.Port = Value
            End Set
        End Property

        <Category("General"), _
        Description("The IP Address on which the server will listen.")> _
        Public ReadOnly Property IPAddress() As String
            Get
                Return _ServerEP.Address.ToString
            End Get
        End Property

        <Browsable(False)> _
        Default ReadOnly Property Clients(ByVal Index As Integer) As Raldemex.Interface.Device.REMOTE.NetClient
            Get
                ' An index at or past the count yields Nothing; a negative index reaches the
                ' ArrayList and throws.
                If Index < _Clients.Count Then
                    Return _Clients(Index)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        <Category("General"), _
        Description("The count of the number of clients currently attached to this server.")> _
        ReadOnly Property ClientCount() As Integer
            Get
                Return _Clients.Count
            End Get
        End Property
#End Region

#Region "Functions"
        Sub New(ByRef Device As Raldemex.Interface.Device.IDevice)
            _Device = Device
            ' Listens on the first address of the local host and on the next port from the device
            ' manager.
            _ServerEP = New IPEndPoint(System.Net.Dns.GetHostByName(System.Net.Dns.GetHostName).AddressList(0), _Device.DeviceGroup.DeviceManager.GetNextPort)
        End Sub

        Function Start() As Boolean
            'Check variables to make sure that everything is ok to start the server.
            If TypeOf _Device Is Device Then Return False
            If _Running Then Return False

            'Everything looks good, lets start the server.
            Try
                _Server.Bind(_ServerEP)
                ' Up to 10 connections may queue before accepts pick them up; a bind or listen
                ' failure returns False and leaves _Running False.
                _Server.Listen(10)

            Catch ex As Exception
                Return False
            End Try


            ' Set before the first accept is posted, as a connection already queued completes it
            ' at once.
            _Running = True
            Me.StartServerThread()
            _Device.OnNetServerStarted()

            Return True
        End Function

        Public Sub [Stop]()
            If Not _Running Then Exit Sub
            ' Cleared first so an accept completing during shutdown is ignored by ServerAccept.
            _Running = False
            Me.StopServerThread()

            Dim I As Integer
            ' Walked backwards because each Disconnect raises OnDisconnected, which removes that
            ' client from _Clients; lower indexes stay valid.
            For I = _Clients.Count - 1 To 0 Step -1
                _Clients(I).Disconnect()
            Next I
            ' Closing the listener completes the pending BeginAccept; ServerAccept then sees
            ' _Running False and does nothing.
            _Server.Close()
            ' A closed socket cannot bind again, so a fresh one lets Start run later.
            _Server = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.IP)

            _Device.OnNetServerStopped()
            ' Clears the list whatever the disconnect handlers already removed.
            _Clients.Clear()
        End Sub

        ''' <summary>
        ''' Sends the same bytes to every connected client. A client whose send fails disconnects
        ''' itself and leaves _Clients, as does one that hangs up meanwhile, so a copy is walked.
        ''' </summary>
        Public Sub Write(ByRef Buffer() As Byte, ByVal ByteCount As Long)
            If Not _Running Then Exit Sub
            For Each aClient As NetClient In _Clients.ToArray
                aClient.Write(Buffer, ByteCount)
            Next
        End Sub

        Public Overrides Function ToString() As String
            If TypeOf _Device Is Device Then Return "Not Available"
            If _Running Then
                Return _ServerEP.Address.ToString & ":" & _ServerEP.Port
            Else
                Return "Not Running"
            End If
        End Function

#Region " Functions/Subroutines for Thread "
        Private Sub StartServerThread()
            _Server_Stop.Reset()
            _ServerThread = New System.Threading.Thread(AddressOf ProcessServerThread)
            _ServerThread.IsBackground = True
            _ServerThread.Start()
        End Sub

        Private Sub ProcessServerThread()
            Dim arServerAccept As IAsyncResult
            Dim [Handles](1) As WaitHandle
            [Handles](0) = _Server_Stop
            [Handles](1) = _Accept_Event

            While (True)
                ' The listening socket is the async state, so ServerAccept ends the accept on the
                ' socket that began it even after Stop has swapped _Server.
                arServerAccept = _Server.BeginAccept(AddressOf ServerAccept, _Server)
                ' One accept is pending at a time; ServerAccept sets the accept event to let the
                ' next be posted, and the stop event at index 0 wins when both are set.
                If WaitHandle.WaitAny([Handles]) = 0 Then Exit While
            End While
        End Sub

        Private Sub ServerAccept(ByVal ar As IAsyncResult)
            Dim NewServer As Socket = ar.AsyncState
            If _Running Then
                Dim NewClient As New REMOTE.NetClient(_Device, NETCLIENT_TYPE.SERVER)
                ' EndAccept yields the connected socket, and SetConnectedSocket starts that
                ' client's own receive thread.
                NewClient.SetConnectedSocket(NewServer.EndAccept(ar))
                ' Signalled before the client is listed and announced, so the next accept can be
                ' posted while this one finishes.
                _Accept_Event.Set()
                _Clients.Add(NewClient)

                _Device.OnNetServerClientConnected(NewClient)
                ' The client's Disconnect raises OnDisconnected, which brings it back here for
                ' removal.
                AddHandler NewClient.OnDisconnected, AddressOf NetClient_OnDisconnected
            End If
        End Sub

        Private Sub NetClient_OnDisconnected(ByRef Client As Raldemex.Interface.Device.REMOTE.NetClient)
            ' The device hears of the disconnect before the client leaves the list; removing a
            ' client not in the list does nothing.
            _Device.OnNetServerClientDisconnected(Client)
            _Clients.Remove(Client)
        End Sub

        Private Sub StopServerThread()
            ' Only signals the loop; the pending accept completes when Stop closes the listener.
            _Server_Stop.Set()
        End Sub
#End Region

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            ' Stop returns at once if the server is not running, leaving only the socket close
            ' below.
            Me.Stop()
            ' A server never started still holds its listening socket.
            _Server.Close()
        End Sub
#End Region

    End Class
End Namespace
