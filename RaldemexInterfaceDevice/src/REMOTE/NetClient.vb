' Wraps one TCP connection for a device, either opened outward by Connect or handed over already
' accepted through SetConnectedSocket; both paths start a background receive thread. That thread
' keeps one BeginReceive pending, then waits on the stop event and on the receive event that
' ClientReceive sets after it has handled a block. ClientReceive copies each received block and
' routes it to the device by the client's type, while a failed or empty receive tears the
' connection down through StopClientThread and Disconnect. Disconnect closes the socket, swaps in
' a fresh one so Connect can run again, and raises OnDisconnected. Write and Read are synchronous
' and disconnect on failure.
Imports System
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Runtime.InteropServices

Namespace REMOTE
    Public Class NetClient
        Implements IDisposable

#Region "Class Definitions"
        'Class State Object
        Private Class StateObject
            Public Socket As Socket = Nothing
            ''' <summary>
            ''' The byte count asked of each BeginReceive. It is set from the constructor argument,
            ''' and Buffer is sized to hold it.
            ''' </summary>
            Public BufferSize As Integer
            Public Buffer(256) As Byte

            ''' <summary>
            ''' ReDim Buffer(Size) sets the upper bound, so the array holds Size + 1 bytes and a
            ''' receive of BufferSize bytes always fits; with the default 256 the buffer has 257
            ''' elements.
            ''' </summary>
            Sub New(Optional ByVal Size As Integer = 256)
                BufferSize = Size
                ReDim Buffer(Size)
            End Sub
        End Class
#End Region

#Region "Variables"
        Dim _Device As Raldemex.Interface.Device.IDevice
        Dim _Type As NETCLIENT_TYPE
        Dim _LocalEP As IPEndPoint
        Dim _RemoteEP As IPEndPoint
        Dim _Socket As Socket
        ''' <summary>
        ''' Read only when a receive thread starts, so a new BufferSize takes effect from the next
        ''' Connect or SetConnectedSocket, not on a thread already running.
        ''' </summary>
        Dim _BufferSize As Integer = 256

        Dim _ClientThread As Thread
        ''' <summary>
        ''' Signalled by Disconnect and StopClientThread to end the receive loop and reset by
        ''' StartClientThread; ClientReceive also polls it to tell a teardown already under way from
        ''' a fresh failure.
        ''' </summary>
        Dim _Client_Stop As ManualResetEvent = New ManualResetEvent(False)
        ''' <summary>
        ''' Auto-reset, so each Set by ClientReceive releases one wait in the receive loop, which
        ''' then posts the next BeginReceive.
        ''' </summary>
        Dim _Receive_Event As AutoResetEvent = New AutoResetEvent(False)
#End Region

#Region "Events"
        Public Event OnDisconnected(ByRef NetClient As NetClient)
        Public Event OnConnected(ByRef NetClient As NetClient)
#End Region

#Region "Properties"
        <Category("General"), _
        Description("States whether the NetServer is running or not")> _
        ReadOnly Property Connected() As Boolean
            Get
                If _Socket Is Nothing Then Return False
                ' Socket.Connected reflects the last send or receive, so it can stay True after
                ' the peer has gone until an operation fails.
                Return _Socket.Connected
            End Get
        End Property

        Property RemoteIP() As String
            Get
                Return _RemoteEP.Address.ToString
            End Get
            Set(ByVal Value As String)
                ' A value that does not parse as an address leaves the current address unchanged.
                Try
                    _RemoteEP.Address = System.Net.IPAddress.Parse(Value)
                Catch ex As Exception

                End Try
            End Set
        End Property

        Property RemotePort() As Integer
            Get
                Return _RemoteEP.Port
            End Get
            Set(ByVal Value As Integer)
                _RemoteEP.Port = Value
            End Set
        End Property

        Property BufferSize() As Integer
            Get
                Return _BufferSize
            End Get
            Set(ByVal Size As Integer)
                _BufferSize = Size
            End Set
        End Property
#End Region

#Region "Functions"
        Sub New(ByRef Device As Raldemex.Interface.Device.IDevice, ByVal Type As NETCLIENT_TYPE)
            _Device = Device
            _Type = Type

            Dim aPort As Integer = _Device.DeviceGroup.DeviceManager.GetNextPort
            ' Both endpoints start as the first address of the local host with the same port from
            ' the device manager; until RemoteIP and RemotePort are set, Connect targets that
            ' local endpoint.
            _LocalEP = New IPEndPoint(System.Net.Dns.GetHostByName(System.Net.Dns.GetHostName).AddressList(0), aPort)
            _RemoteEP = New IPEndPoint(System.Net.Dns.GetHostByName(System.Net.Dns.GetHostName).AddressList(0), aPort)
            _Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.IP)
        End Sub

        Public Function Connect() As Boolean
            Try
                ' If the connect or the thread start throws, False is returned and OnConnected is
                ' not raised.
                _Socket.Connect(_RemoteEP)
                StartClientThread()
            Catch ex As Exception
                Return False
            End Try

            RaiseEvent OnConnected(Me)
            Return True
        End Function

        Public Sub Disconnect()
            If _Socket Is Nothing Then Exit Sub
            ' The receive thread ends too; the receive it left pending fails on the closed socket.
            _Client_Stop.Set()
            _Socket.Close()
            ' A closed socket cannot be reused, so a new one is made here; that lets a later
            ' Connect succeed on the same client.
            _Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.IP)
            ' NetServer handles this event to drop the client from its list.
            RaiseEvent OnDisconnected(Me)
        End Sub

        Public Overloads Sub Write(ByRef Buffer() As Byte, ByVal ByteCount As Integer)
            If Not Connected Then Exit Sub
            Try
                ' Sends the first ByteCount bytes of Buffer; only a device of type Device is then
                ' told of the written bytes.
                _Socket.Send(Buffer, ByteCount, Net.Sockets.SocketFlags.None)

                If TypeOf _Device Is Device Then
                    _Device.OnRawDataWritten(Buffer, ByteCount)
                End If
            Catch ex As Exception
                Me.Disconnect()
            End Try
        End Sub

        Public Overloads Sub Read(ByRef Buffer() As Byte, ByVal BytesToRead As Integer, Optional ByRef BytesRead As Integer = 0)
            If Not Connected Then Exit Sub

            ' Passing Nothing gets a buffer of exactly BytesToRead bytes; a passed buffer shorter
            ' than that makes Receive throw, which disconnects.
            If Buffer Is Nothing Then ReDim Buffer(0 To BytesToRead - 1)
            Try
                ' BytesRead is set only when Receive returns; on an exception it keeps the
                ' caller's value.
                BytesRead = _Socket.Receive(Buffer, BytesToRead, SocketFlags.None)
            Catch ex As Exception
                Me.Disconnect()
            End Try
        End Sub

        Public Overrides Function ToString() As String
            If Connected Then
                Return _RemoteEP.Address.ToString & ":" & _RemoteEP.Port
            Else
                Return "Not Connected"
            End If
        End Function

#Region "Thread Functions/Subroutines"
        Friend Sub SetConnectedSocket(ByRef Socket As Socket)
            ' Takes a socket already accepted by NetServer, so the endpoints, and thus RemoteIP
            ' and ToString, report the real peer.
            _Socket = Socket
            _LocalEP = _Socket.LocalEndPoint
            _RemoteEP = _Socket.RemoteEndPoint

            StartClientThread()
        End Sub

        Private Sub StartClientThread()
            ' Reset first, as a previous Disconnect left the stop event signalled and the new loop
            ' would otherwise end at once.
            _Client_Stop.Reset()
            _ClientThread = New Thread(AddressOf ProcessClientThread)
            _ClientThread.IsBackground = True
            _ClientThread.Start()
        End Sub

        Private Sub ProcessClientThread()
            Dim arClientReceive As IAsyncResult
            Dim [Handles](1) As WaitHandle
            ' One state object, and so one buffer and one socket reference, serves every receive
            ' of this thread; the socket is captured now, so a later swap by Disconnect does not
            ' redirect it.
            Dim State As New StateObject(_BufferSize)
            [Handles](0) = _Client_Stop
            [Handles](1) = _Receive_Event

            State.Socket = _Socket
            While (True)
                Try
                    arClientReceive = _Socket.BeginReceive(State.Buffer, 0, State.BufferSize, SocketFlags.None, AddressOf ClientReceive, State)
                Catch ex As Exception
                    ' A BeginReceive failure, such as on a closed socket, ends the thread without
                    ' raising a disconnect.
                    Exit While
                End Try

                ' The next receive is posted only after ClientReceive sets the receive event;
                ' WaitAny returns the lowest signalled index, so a stop wins when both are set.
                If WaitHandle.WaitAny([Handles]) = 0 Then Exit While
            End While
        End Sub

        ''' <summary>
        ''' Runs on the pool thread of a failed receive, or from Dispose; Disconnect sets the stop
        ''' event again, which a manual-reset event ignores.
        ''' </summary>
        Private Sub StopClientThread()
            _Client_Stop.Set()
            Me.Disconnect()
        End Sub

        Private Sub ClientReceive(ByVal ar As IAsyncResult)
            Dim State As StateObject = CType(ar.AsyncState, StateObject)
            Dim BytesRead As Integer
            Dim Buffer() As Byte

            Try
                BytesRead = State.Socket.EndReceive(ar)
            Catch ex As Exception
                ' A failed EndReceive means the connection is gone. The thread is stopped and the
                ' client disconnects, unless a disconnect is under way or done, after which the
                ' client may hold a new socket.
                If State.Socket Is _Socket And Not _Client_Stop.WaitOne(0) Then Me.StopClientThread()
                Exit Sub
            End Try
            ' Zero bytes means the other side has closed the connection, as a failed EndReceive.
            If BytesRead = 0 Then
                If State.Socket Is _Socket And Not _Client_Stop.WaitOne(0) Then Me.StopClientThread()
                Exit Sub
            End If
            If BytesRead > 0 Then
                'The Socket is connected and data has arrived
                ReDim Buffer(0 To BytesRead - 1)
                System.Array.Copy(State.Buffer, Buffer, BytesRead)

                With Me
                    ' RX clients report the bytes as received, TX clients as written, and
                    ' server-side clients pass them to the device's Write with a second argument
                    ' of 0.
                    Select Case _Type
                        Case NETCLIENT_TYPE.RX
                            _Device.OnRawDataReceived(Buffer, BytesRead)
                            Exit Select

                        Case NETCLIENT_TYPE.TX
                            _Device.OnRawDataWritten(Buffer, BytesRead)
                            Exit Select

                        Case NETCLIENT_TYPE.SERVER
                            _Device.Write(Buffer, 0)
                            Exit Select
                    End Select
                End With
            End If
            ' Set only after the device calls return, so no receive is posted until this block is
            ' handled; the failure paths above skip it and rely on the stop event instead.
            _Receive_Event.Set()
        End Sub
#End Region

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            ' Ends the loop and disconnects, which raises OnDisconnected.
            StopClientThread()
            ' Disconnect leaves a fresh socket for a later Connect, which a disposed client never
            ' makes.
            _Socket.Close()
        End Sub
#End Region

    End Class
End Namespace
