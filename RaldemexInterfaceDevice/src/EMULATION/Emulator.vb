' Loads emulator definitions from XML and uses them to answer device traffic with prepared
' packets. Each monitor element becomes an EmulatorMonitor, which subscribes to one device's
' written or received packet event and keeps responses keyed by the trigger packet's string form.
' When a matching packet passes while the Emulator is Enabled, the matching EmulatorResponse
' starts a thread. That thread feeds the reply packets to a device as raw received data, after an
' optional delay and for a set number of rounds. Devices are looked up through the DeviceManager
' at load time, and Clear disposes monitors to detach their handlers.
Imports System.Xml

Namespace EMULATION
    Public Class Emulator
#Region "Dependency Properties"
        Implements IDisposable
#End Region

#Region "Public Interface"
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property DeviceManager() As DeviceManager
            Get
                Return _DeviceManager
            End Get
        End Property

        <ComponentModel.Category("Emulator"), _
        ComponentModel.Description("Emulator defintions file name")> _
        Public ReadOnly Property FileName() As String
            Get
                Return _FileName
            End Get
        End Property

        ''' <summary>
        ''' Every monitor handler reads this at event time, so toggling it takes effect at once
        ''' without reloading. Load may also set it from the root's enabled attribute.
        ''' </summary>
        Public Property Enabled() As Boolean
            Get
                Return _Enabled
            End Get
            Set(ByVal Value As Boolean)
                _Enabled = Value
            End Set
        End Property

        Public Sub New(ByRef DeviceManager As DeviceManager)
            _DeviceManager = DeviceManager
        End Sub

        ''' <summary>
        ''' Sets FileName only when loading returned 0. When GetXMLReader gives Nothing,
        ''' FILE_NOT_FOUND is returned and the current monitors stay.
        ''' </summary>
        Public Function Load(ByVal FileName As String, Optional ByVal Append As Boolean = False) As Integer
            Dim xmlrd As XmlTextReader = GetXMLReader(FileName)
            Dim ret As Integer
            If Not xmlrd Is Nothing Then
                ret = Load(xmlrd, Append)
                If ret = 0 Then _FileName = FileName
                xmlrd.Close()
            Else
                If Not xmlrd Is Nothing Then xmlrd.Close()
                Return DEV_ERROR.FILE_NOT_FOUND
            End If
            Return ret
        End Function

        Public Sub Clear()
            ' Each monitor is disposed before the list is emptied so that its event handlers are
            ' detached; otherwise dropped monitors would keep answering device traffic.
            For Each Monitor As EmulatorMonitor In _Monitors
                Monitor.Dispose()
            Next
            _Monitors.Clear()
        End Sub
#End Region

#Region "Private Implementation"
        ''' <summary>
        ''' Loads definitions from an XML string, and FileName is left unchanged.
        ''' </summary>
        Friend Function LoadXML(ByVal XML As String, Optional ByVal Append As Boolean = False) As Integer
            Dim xmlrd As XmlTextReader
            Dim stringrd As IO.StringReader

            Try
                stringrd = New IO.StringReader(XML)
                xmlrd = New Xml.XmlTextReader(stringrd)
            Catch ex As Exception
                Return DEV_ERROR.FILE_NOT_FOUND
            End Try

            Dim ret As Integer
            ret = Load(xmlrd, Append)
            xmlrd.Close()
            stringrd.Close()

            Return ret
        End Function

        ''' <summary>
        ''' Expects a root element whose optional "enabled" attribute sets Enabled. The loop ends at
        ''' the root's end tag, named "emulator". An unexpected element returns MALFORMED_XML at
        ''' once, leaving any monitors added so far in place.
        ''' </summary>
        Private Function Load(ByVal xmlrd As XmlTextReader, Optional ByVal Append As Boolean = False) As Integer
            ' Failed conversions, such as a non-Boolean "enabled" or a non-numeric "delay", land
            ' at Fail and return MALFORMED_XML.
            On Error GoTo Fail
            ' Without Append, existing monitors are disposed first, even if the XML then turns out
            ' to be malformed.
            If Not Append Then Clear()

            With xmlrd
                .WhitespaceHandling = Xml.WhitespaceHandling.All
                .Normalization = False

                .MoveToContent()
                ' Enabled keeps its current value when the attribute is missing.
                If Not .GetAttribute("enabled") Is Nothing Then _Enabled = CType(.GetAttribute("enabled"), Boolean)
                .Read()

                ' A self-closing root leaves the reader at the end of the file.
                Do While (.LocalName.ToLower <> "emulator") And Not .EOF
                    Select Case .LocalName.ToLower
                        Case "monitor"
                            ' An empty <monitor/> element adds nothing, and the Read at the end of
                            ' the outer loop moves past it.
                            If Not .IsEmptyElement And .IsStartElement Then
                                ' When GetDevice gives Nothing, the whole monitor element and its
                                ' responses are skipped without an error.
                                Dim monitorDevice As IDevice = _DeviceManager.GetDevice(.GetAttribute("devicename"))
                                Dim monitorDirection As DIRECTION
                                If Not monitorDevice Is Nothing Then
                                    ' Only the exact lowercase value "read" selects READ. Any
                                    ' other value, or a missing attribute, makes a WRITE monitor.
                                    If .GetAttribute("direction") = "read" Then
                                        monitorDirection = DIRECTION.READ
                                    Else
                                        monitorDirection = DIRECTION.WRITE
                                    End If

                                    ' The monitor subscribes to its device in its constructor. It
                                    ' is stored before its responses are read, so a later
                                    ' MALFORMED_XML still leaves it in the list for Clear to
                                    ' dispose.
                                    Dim emulatormon As New EmulatorMonitor(Me, monitorDevice, monitorDirection)
                                    _Monitors.Add(emulatormon)
                                    .Read()
                                    ' The inner loop stops at the monitor end tag, and then the
                                    ' outer loop's Read moves on. A response that fails inside
                                    ' EmulatorMonitor.Add is dropped silently and does not fail
                                    ' the load.
                                    Do While (.LocalName.ToLower <> "monitor")
                                        Select Case .LocalName.ToLower
                                            Case "response"
                                                ' Delay and loop are converted with CType. A missing
                                                ' attribute converts to 0, and non-numeric text
                                                ' fails the whole load with MALFORMED_XML.
                                                emulatormon.Add(.GetAttribute("todef"), _
                                                                .GetAttribute("todata"), _
                                                                .GetAttribute("withdef"), _
                                                                .GetAttribute("withdata"), _
                                                                .GetAttribute("devicename"), _
                                                                CType(.GetAttribute("delay"), Integer), _
                                                                CType(.GetAttribute("loop"), Integer))
                                            Case ""
                                            Case Else
                                                ' Any element other than response inside a monitor
                                                ' aborts the load, and this monitor and earlier ones
                                                ' stay subscribed.
                                                Return DEV_ERROR.MALFORMED_XML
                                        End Select
                                        .Read()
                                    Loop
                                Else
                                    ' ReadOuterXml leaves the reader on the next node, which the
                                    ' loop then reads as it is.
                                    .ReadOuterXml()
                                    Continue Do
                                End If
                            End If
                        ' Nodes with no local name, such as whitespace text, are skipped.
                        Case ""
                        Case Else
                            Return DEV_ERROR.MALFORMED_XML
                    End Select
                    .Read()
                Loop

            End With

            Return 0
Fail:
            Return DEV_ERROR.MALFORMED_XML
        End Function

        Public Sub Dispose() Implements System.IDisposable.Dispose

        End Sub

#End Region

#Region "Dependency Properties & Events"
        Private _DeviceManager As DeviceManager
        Private _FileName As String = ""
        Private _Enabled As Boolean = False
        Private _Monitors As New Collections.ArrayList
#End Region

    End Class

    ''' <summary>
    ''' Owns the event subscription on one device and a table of responses keyed by each trigger
    ''' packet's FullPacketStr. Its handlers look up the passing packet there and start the matching
    ''' response.
    ''' </summary>
    Public Class EmulatorMonitor
#Region "Dependency Properties"
        Implements IDisposable
#End Region

#Region "Public Interface"
        ''' <summary>
        ''' Subscribes only to the event for the chosen direction: PacketDataWritten for WRITE,
        ''' PacketDataReceived for READ.
        ''' </summary>
        Public Sub New(ByRef Emulator As Emulator, ByRef Device As IDevice, ByVal Direction As DIRECTION)
            _Emulator = Emulator
            _Device = Device
            _Direction = Direction
            If _Direction = DIRECTION.WRITE Then
                AddHandler _Device.PacketDataWritten, AddressOf Device_PacketDataWritten
            Else
                AddHandler _Device.PacketDataReceived, AddressOf Device_PacketDataReceived
            End If
        End Sub

#End Region

#Region "Private Implementation"
        ''' <summary>
        ''' Builds the trigger packet from ToDef and ToData, and the reply packets from the
        ''' comma-separated WithDef and WithData lists, all from packet definitions of the monitored
        ''' device. Data text goes through StringToBytes for ASCII definitions and HexStringToBytes
        ''' for BYTE definitions. Any exception is swallowed and the response is not added; examples
        ''' are a missing withdef attribute, where Split is called on Nothing, or a response device
        ''' that is not a Device.
        ''' </summary>
        Friend Sub Add(ByVal ToDef As String, ByVal ToData As String, ByVal WithDef As String, ByVal WithData As String, ByVal DeviceName As String, Optional ByVal Delay As Integer = 0, Optional ByVal [Loop] As Integer = 0)
            Dim responseDevice As Device
            Dim toPacket As Packets.Packet = Nothing
            Dim fromPacketDef As Packets.PacketDef
            Dim withData_arr() As String
            Dim withDef_arr() As String
            Dim withPacketDef As Packets.PacketDef
            Dim withPackets() As Packets.Packet
            Dim i As Integer

            Try
                responseDevice = CType(_Emulator.DeviceManager.GetDevice(DeviceName), Device)

                Dim Data As Byte() = Nothing
                fromPacketDef = _Device.GetPacketDef(ToDef)
                If Not ToData Is Nothing Then
                    Select Case fromPacketDef.PacketDefManager.DefinitionType
                        Case Packets.DEFINITION_TYPE.ASCII
                            Data = StringToBytes(ToData)
                        Case Packets.DEFINITION_TYPE.BYTE
                            Data = HexStringToBytes(ToData)
                    End Select
                End If
                toPacket = New Packets.Packet(fromPacketDef, Data)

                Data = Nothing
                ' Entries are paired by position; for example WithDef "ACK,STATUS" with WithData
                ' "06,01" builds two reply packets, the first from "06" and the second from "01".
                withDef_arr = WithDef.Split(","c)
                withData_arr = WithData.Split(","c)

                ' The array is sized by WithDef, so extra WithData entries are ignored.
                ReDim withPackets(withDef_arr.Length - 1)
                For i = 0 To withDef_arr.Length - 1
                    withPacketDef = _Device.GetPacketDef(withDef_arr(i))
                    If i < withData_arr.Length Then
                        If Not withData_arr(i) Is Nothing Then
                            Select Case withPacketDef.PacketDefManager.DefinitionType
                                Case Packets.DEFINITION_TYPE.ASCII
                                    Data = StringToBytes(withData_arr(i))
                                Case Packets.DEFINITION_TYPE.BYTE
                                    Data = HexStringToBytes(withData_arr(i))
                            End Select
                        End If
                        withPackets(i) = New Packets.Packet(withPacketDef, Data)
                    Else
                        withPackets(i) = New Packets.Packet(withPacketDef, Data)
                    End If
                Next

                ' The key is the trigger packet's full string, which the handlers look up on each
                ' event.
                _Responses.Add(toPacket.FullPacketStr, New EmulatorResponse(responseDevice, toPacket, withPackets, Delay, [Loop]))
            Catch ex As Exception
            End Try
        End Sub

        Private Sub Device_PacketDataWritten(ByVal sender As Object, ByVal e As PacketDataEventArgs)
            If Not _Emulator.Enabled Then Exit Sub
            Dim response As EmulatorResponse
            ' An exact match on the full packet comes first. Otherwise the lookup falls back to
            ' the key equal to the packet definition's HeaderStr.
            response = CType(_Responses(e.Packet.FullPacketStr), EmulatorResponse)
            If response Is Nothing Then
                response = CType(_Responses(e.Packet.PacketDef.HeaderStr), EmulatorResponse)
            End If
            If Not response Is Nothing Then response.Respond()
        End Sub

        ''' <summary>
        ''' Received packets are matched only on their full packet string, with no header fallback.
        ''' </summary>
        Private Sub Device_PacketDataReceived(ByVal sender As Object, ByVal e As PacketDataEventArgs)
            If Not _Emulator.Enabled Then Exit Sub
            Dim response As EmulatorResponse
            response = CType(_Responses(e.Packet.FullPacketStr), EmulatorResponse)
            If Not response Is Nothing Then response.Respond()
        End Sub

        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' Both handlers are removed because the direction is not checked here; removing the
            ' one that was never added does nothing.
            RemoveHandler _Device.PacketDataWritten, AddressOf Device_PacketDataWritten
            RemoveHandler _Device.PacketDataReceived, AddressOf Device_PacketDataReceived
        End Sub

#End Region

#Region "Dependency Properties & Events"
        Private _Emulator As Emulator
        Private _Device As IDevice
        Private _Direction As DIRECTION
        ''' <summary>
        ''' The handlers treat a Nothing result from this table as no matching response.
        ''' </summary>
        Private _Responses As New List
#End Region

    End Class

    Partial Public Class EmulatorResponse
#Region "Public Interface"
        Public Sub New(ByRef Device As Device, ByVal toPacket As Packets.Packet, ByVal withPackets() As Packets.Packet, Optional ByVal Delay As Integer = 0, Optional ByVal [Loop] As Integer = 0)
            _Device = Device
            _toPacket = toPacket
            _withPackets = withPackets
            _Delay = Delay
            _Loop = [Loop]
            ' A Loop of 0, which is what a missing loop attribute gives, becomes one round. A
            ' negative Loop runs no rounds.
            If _Loop = 0 Then _Loop = 1
        End Sub

        Public Sub Respond()
            ' Each trigger gets its own thread, so the device's event is not held up by the delay,
            ' and overlapping triggers may reply at the same time. The thread is a foreground
            ' thread, which keeps the process alive until it finishes.
            Dim thread As New Threading.Thread(AddressOf ProcessResponse)
            thread.Start()
        End Sub
#End Region

#Region "Private Implementation"
        ''' <summary>
        ''' Each round waits Delay milliseconds and then sends all reply packets in order. For
        ''' example, Delay 500 and Loop 3 with two reply packets send six packets in three bursts
        ''' about half a second apart.
        ''' </summary>
        Private Sub ProcessResponse()
            Dim i, j As Integer
            For i = 1 To _Loop
                If _Delay > 0 Then Threading.Thread.Sleep(_Delay)
                For j = 0 To _withPackets.Length - 1
                    ' Direct send to device, i.e: antenna or crypto module.
                    _Device.RaiseRawDataRecieved(_withPackets(j).FullPacket, _withPackets(j).FullPacket.Length)
                Next
            Next
        End Sub
#End Region

#Region "Dependency Properties & Events"
        ''' <summary>
        ''' This is the device that receives the replies, and it may differ from the monitored
        ''' device.
        ''' </summary>
        Private _Device As Device
        Private _toPacket As Packets.Packet
        Private _withPackets() As Packets.Packet
        Private _Delay As Integer = 0
        Private _Loop As Integer = 0

#End Region

    End Class
End Namespace
