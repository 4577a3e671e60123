' Stand-in for the Zeus_Hardware library: a small working replacement that reads a package of
' MIL-STD-1553 bus controller and RT emulation settings in a plain format of its own, with only
' the members that BririLin's package import calls.
'
' A package is one XML document; a .xpa file holds it as text, a .zpa file gzip-compressed:
'
'   <package name="Demo" author="A. User">
'     <channel number="1" name="Channel 1" buscontrol="true" rtemulation="true">
'       <rtemulator enabled="true" responsetime="6"/>               (response time in µs)
'       <rt number="5" emulated="true" activeset="Normal">
'         <status instrumentation="0" servicerequest="0" busy="1" subsystemflag="0" terminalflag="0"/>
'         <emulationset name="Normal">
'           <message subaddress="2"><dataword raw="1234" name="Speed"/></message>   (raw in hex)
'         </emulationset>
'       </rt>
'       <bcset name="Main" active="true" minorcycleperiod="1" img="4">   (period in ms, gap in µs)
'         <transmititem name="Speed" wordcount="1">
'           <source rt="5" subaddress="2"/>          (no source: BC to RT; no destination: RT to BC)
'           <destination rt="3" subaddress="1"/>
'           <dataword raw="0001" name="Mode"/>       (data the BC sends)
'         </transmititem>
'         <minorcycle><item bus="A" transmititem="Speed"/></minorcycle>
'       </bcset>
'     </channel>
'   </package>
'
' RTs named by a transmit item but not listed are plain, not emulated. A minor cycle's used period
' is worked out from its messages: 20 µs a word, a response time before each status word and
' the intermessage gap after each message.

Public Class HW
    Private _Package As Package
    Private _Channels As New List(Of M1553.Channel)

    Public Sub New()
        _Package = New Package(Me)
    End Sub

    Public ReadOnly Property Package() As Package
        Get
            Return _Package
        End Get
    End Property

    Public ReadOnly Property M1553_Channels() As List(Of M1553.Channel)
        Get
            Return _Channels
        End Get
    End Property
End Class

Public Class Package
    Private _HW As HW
    Private _Name As String = ""
    Private _Author As String = ""

    Friend Sub New(ByVal HW As HW)
        _HW = HW
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property Author() As String
        Get
            Return _Author
        End Get
    End Property

    ''' <summary>
    ''' Reads the package into the hardware's channels. Gives 0 on success and 1 when the file
    ''' cannot be read or is not a package.
    ''' </summary>
    Public Function Open(ByVal FileName As String, ByVal ReadOnlyAccess As Boolean) As Integer
        Dim Doc As New XmlDocument
        Try
            Using File As IO.Stream = IO.File.OpenRead(FileName)
                If FileName.ToLower.EndsWith(".zpa") Then
                    Doc.Load(New IO.Compression.GZipStream(File, IO.Compression.CompressionMode.Decompress))
                Else
                    Doc.Load(File)
                End If
            End Using
            If Doc.DocumentElement.Name <> "package" Then Return 1
            _HW.M1553_Channels.Clear()
            For Each Node As XmlElement In Doc.DocumentElement.SelectNodes("channel")
                _HW.M1553_Channels.Add(New M1553.Channel(Node))
            Next
        Catch ex As Exception
            Return 1
        End Try
        _Name = Doc.DocumentElement.GetAttribute("name")
        _Author = Doc.DocumentElement.GetAttribute("author")
        Return 0
    End Function
End Class

Namespace M1553

    Public Enum BUS_HALF
        A = 0
        B = 1
    End Enum

    Public Class Channel
        Public ReadOnly Number As Integer
        Public ReadOnly Name As String
        Public ReadOnly AllowBusControl As Boolean
        Public ReadOnly AllowRTEmulation As Boolean
        Public ReadOnly RTEmulator As RTEmulator
        Public ReadOnly BusController As BusController
        Friend ReadOnly RTs As New Dictionary(Of Integer, RT)

        Friend Sub New(ByVal Node As XmlElement)
            Number = CInt(Node.GetAttribute("number"))
            Name = Node.GetAttribute("name")
            AllowBusControl = Flag(Node, "buscontrol")
            AllowRTEmulation = Flag(Node, "rtemulation")
            RTEmulator = New RTEmulator(Node.SelectSingleNode("rtemulator"))
            For Each RTNode As XmlElement In Node.SelectNodes("rt")
                RTs(CInt(RTNode.GetAttribute("number"))) = New RT(RTNode)
            Next
            BusController = New BusController(Me, Node)
        End Sub

        Friend Function GetRT(ByVal Number As Integer) As RT
            If Not RTs.ContainsKey(Number) Then RTs(Number) = New RT(Number)
            Return RTs(Number)
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class RTEmulator
        Public ReadOnly Enabled As Boolean
        Public ReadOnly RTResponseTime As Double = 8

        Friend Sub New(ByVal Node As XmlElement)
            If Node Is Nothing Then Exit Sub
            Enabled = Flag(Node, "enabled")
            If Node.HasAttribute("responsetime") Then RTResponseTime = Val(Node.GetAttribute("responsetime"))
        End Sub

        ' An emulated RT's data word holds the same raw value and name as a bus controller's.
        Public Class DataWord
            Inherits BusController.DataWord

            Friend Sub New(ByVal Node As XmlElement)
                MyBase.New(Node)
            End Sub
        End Class

        Public Class Message
            Public ReadOnly DataWords As New List(Of DataWord)
        End Class

        Public Class EmulationSet
            Private _Messages As New Dictionary(Of Integer, Message)

            Friend Sub New(ByVal Node As XmlElement)
                For Each MessageNode As XmlElement In Node.SelectNodes("message")
                    Dim M As New Message
                    For Each Word As XmlElement In MessageNode.SelectNodes("dataword")
                        M.DataWords.Add(New DataWord(Word))
                    Next
                    _Messages(CInt(MessageNode.GetAttribute("subaddress"))) = M
                Next
            End Sub

            Public ReadOnly Property Message(ByVal SubAddress As Integer) As Message
                Get
                    Return _Messages(SubAddress)
                End Get
            End Property
        End Class

        Public Class StatusWord
            Public ReadOnly Instrumentation, ServiceRequest, Busy, SubSystemFlag, TerminalFlag As Boolean

            Friend Sub New(ByVal Node As XmlElement)
                If Node Is Nothing Then Exit Sub
                Instrumentation = Flag(Node, "instrumentation")
                ServiceRequest = Flag(Node, "servicerequest")
                Busy = Flag(Node, "busy")
                SubSystemFlag = Flag(Node, "subsystemflag")
                TerminalFlag = Flag(Node, "terminalflag")
            End Sub
        End Class
    End Class

    Public Class RT
        Public ReadOnly Number As Integer
        Public ReadOnly Emulated As Boolean
        Public ReadOnly ActiveEmulationSet As RTEmulator.EmulationSet
        Public ReadOnly EmulatedStatusWord As RTEmulator.StatusWord

        Friend Sub New(ByVal Number As Integer)
            Me.Number = Number
            EmulatedStatusWord = New RTEmulator.StatusWord(Nothing)
        End Sub

        Friend Sub New(ByVal Node As XmlElement)
            Number = CInt(Node.GetAttribute("number"))
            Emulated = Flag(Node, "emulated")
            EmulatedStatusWord = New RTEmulator.StatusWord(Node.SelectSingleNode("status"))
            For Each SetNode As XmlElement In Node.SelectNodes("emulationset")
                If SetNode.GetAttribute("name") = Node.GetAttribute("activeset") Then ActiveEmulationSet = New RTEmulator.EmulationSet(SetNode)
            Next
        End Sub
    End Class

    Public Class BusController
        Public ReadOnly ActiveSet As [Set]

        Friend Sub New(ByVal Channel As Channel, ByVal Node As XmlElement)
            For Each SetNode As XmlElement In Node.SelectNodes("bcset")
                If Flag(SetNode, "active") Then ActiveSet = New [Set](Channel, SetNode)
            Next
        End Sub

        Public Class DataWord
            Public ReadOnly Raw As Integer
            Public ReadOnly Name As String

            Friend Sub New(ByVal Node As XmlElement)
                Raw = CInt("&H" & Node.GetAttribute("raw"))
                Name = Node.GetAttribute("name")
            End Sub
        End Class

        Public Class Terminal
            Public ReadOnly RT As RT
            Public ReadOnly SubAddress As Integer

            Friend Sub New(ByVal Channel As Channel, ByVal Node As XmlElement)
                RT = Channel.GetRT(CInt(Node.GetAttribute("rt")))
                SubAddress = CInt(Node.GetAttribute("subaddress"))
            End Sub
        End Class

        Public Class TransmitItem
            Public ReadOnly Name As String
            Public ReadOnly WordCount As Integer
            Public ReadOnly Source, Destination As Terminal
            Public ReadOnly DataWords As New List(Of DataWord)

            Friend Sub New(ByVal Channel As Channel, ByVal Node As XmlElement)
                Name = Node.GetAttribute("name")
                WordCount = CInt(Node.GetAttribute("wordcount"))
                If Not Node.SelectSingleNode("source") Is Nothing Then Source = New Terminal(Channel, Node.SelectSingleNode("source"))
                If Not Node.SelectSingleNode("destination") Is Nothing Then Destination = New Terminal(Channel, Node.SelectSingleNode("destination"))
                For Each Word As XmlElement In Node.SelectNodes("dataword")
                    DataWords.Add(New DataWord(Word))
                Next
            End Sub

            ''' <summary>
            ''' The words on the bus: command words, data words and a status word from each RT that
            ''' answers (not the broadcast address 31).
            ''' </summary>
            Friend ReadOnly Property StatusWords() As Integer
                Get
                    If Not Source Is Nothing AndAlso Source.RT.Number <> 31 Then StatusWords += 1
                    If Not Destination Is Nothing AndAlso Destination.RT.Number <> 31 Then StatusWords += 1
                End Get
            End Property

            Friend ReadOnly Property Words() As Integer
                Get
                    Return IIf(Source Is Nothing Or Destination Is Nothing, 1, 2) + WordCount + StatusWords
                End Get
            End Property
        End Class

        Public Class SequenceItem
            Public ReadOnly Bus As BUS_HALF
            Public ReadOnly TransmitItem As TransmitItem

            Friend Sub New(ByVal Bus As BUS_HALF, ByVal TransmitItem As TransmitItem)
                Me.Bus = Bus
                Me.TransmitItem = TransmitItem
            End Sub
        End Class

        Public Class MinorCycle
            Private _Set As [Set]
            Private _Number As Integer
            Public ReadOnly SequenceItems As New List(Of SequenceItem)

            Friend Sub New(ByVal BCSet As [Set], ByVal Number As Integer)
                _Set = BCSet
                _Number = Number
            End Sub

            ''' <summary>
            ''' The minor cycle's length in milliseconds.
            ''' </summary>
            Public ReadOnly Property Period() As Double
                Get
                    Return _Set.MinorCyclePeriod
                End Get
            End Property

            ''' <summary>
            ''' The time its messages take, in milliseconds.
            ''' </summary>
            Public ReadOnly Property UsedPeriod() As Double
                Get
                    Dim Time As Double = 0
                    For Each Item As SequenceItem In SequenceItems
                        Time += Item.TransmitItem.Words * 20 + Item.TransmitItem.StatusWords * _Set.Channel.RTEmulator.RTResponseTime + _Set.IntermessageGap
                    Next
                    Return Time / 1000
                End Get
            End Property

            Public Overrides Function ToString() As String
                Return "Minor Cycle " & _Number
            End Function
        End Class

        Public Class [Set]
            Public ReadOnly Channel As Channel
            Public ReadOnly Name As String
            Public ReadOnly MinorCyclePeriod As Double
            Public ReadOnly IntermessageGap As Double
            Public ReadOnly MinorCycles As New List(Of MinorCycle)

            Friend Sub New(ByVal Channel As Channel, ByVal Node As XmlElement)
                Dim Items As New Dictionary(Of String, TransmitItem)
                Me.Channel = Channel
                Name = Node.GetAttribute("name")
                MinorCyclePeriod = Val(Node.GetAttribute("minorcycleperiod"))
                IntermessageGap = Val(Node.GetAttribute("img"))
                For Each ItemNode As XmlElement In Node.SelectNodes("transmititem")
                    Items(ItemNode.GetAttribute("name")) = New TransmitItem(Channel, ItemNode)
                Next
                For Each CycleNode As XmlElement In Node.SelectNodes("minorcycle")
                    Dim Cycle As New MinorCycle(Me, MinorCycles.Count + 1)
                    For Each ItemNode As XmlElement In CycleNode.SelectNodes("item")
                        Cycle.SequenceItems.Add(New SequenceItem(CType([Enum].Parse(GetType(BUS_HALF), ItemNode.GetAttribute("bus"), True), BUS_HALF), Items(ItemNode.GetAttribute("transmititem"))))
                    Next
                    MinorCycles.Add(Cycle)
                Next
            End Sub
        End Class
    End Class

    Friend Module Attributes
        ''' <summary>
        ''' An attribute read as a flag: "true" or "1".
        ''' </summary>
        Friend Function Flag(ByVal Node As XmlElement, ByVal Name As String) As Boolean
            Return Node.GetAttribute(Name).ToLower = "true" Or Node.GetAttribute(Name) = "1"
        End Function
    End Module

End Namespace
