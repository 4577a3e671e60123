' Builds, from a packetcol XML element, an ordered list of items to send, and sends them in order.
' The constructor reads the element's attributes, then each item child. It turns each child into a
' Packet from a definition, a nested PacketCol, a File or a command, wrapped in a PacketColItem
' with its own pauses and optional fixed data. Write walks the items through Enumerator and the
' default Item property, passing either the item's fixed data or the caller's parameter bytes down
' to each writable. The number of Parameters entries decides how many {n} placeholders are
' zero-filled at load time.
Imports System.Collections
Imports System.Xml

Namespace Packets

    Public Class PacketCol
        Implements IWritable
        Implements IEnumerable
        Implements IDisposable
        Implements ICollection

        Private _PacketColManager As PacketColManager
        Private _Name As String = ""
        Private _Category As String = ""
        Private _Description As String = ""
        Private _Log As String = ""
        Private _LogEnd As String = ""
        ''' <summary>
        ''' Trimmed names from the parameters attribute; only their count is used here, by
        ''' SetDefaultParameters.
        ''' </summary>
        Private _Parameters As New ArrayList
        Private _WaitBefore As Integer = 0
        Private _WaitAfter As Integer = 0


        ''' <summary>
        ''' Created in the constructor; holds PacketColItem objects in send order.
        ''' </summary>
        Private _PacketColItems As ArrayList

#Region " Properties "

        Public ReadOnly Property PacketColManager() As PacketColManager
            Get
                Return _PacketColManager
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public Property Category() As String
            Get
                Return _Category
            End Get
            Set(ByVal Value As String)
                _Category = Value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal Value As String)
                _Description = Value
            End Set
        End Property

        Public Property Log() As String
            Get
                Return _Log
            End Get
            Set(ByVal Value As String)
                _Log = Value
            End Set

        End Property

        Public Property LogEnd() As String
            Get
                Return _LogEnd
            End Get
            Set(ByVal Value As String)
                _LogEnd = Value
            End Set
        End Property

        Default Public Property Item(ByVal Index As Integer) As PacketColItem
            Get
                ' A position at or past Count reads as Nothing; setting there is ignored.
                If Index < _PacketColItems.Count Then
                    Return _PacketColItems(Index)
                Else
                    Return Nothing
                End If
            End Get
            Set(ByVal Value As PacketColItem)
                If Index < _PacketColItems.Count Then
                    _PacketColItems(Index) = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The list itself is returned, so callers can change it directly.
        ''' </summary>
        Public ReadOnly Property Parameters() As ArrayList
            Get
                Return _Parameters
            End Get
        End Property
#End Region

#Region " Methods "

        Public Function Add(ByRef Item As IWritable, _
                            Optional ByVal WaitBefore As Integer = 0, _
                            Optional ByVal WaitAfter As Integer = 0, _
                            Optional ByVal Data As String = "") _
                    As PacketColItem

            ' Any exception while building the item, such as bad data text, makes Add return
            ' Nothing without adding anything.
            Try
                Dim NewItem As PacketColItem
                NewItem = New PacketColItem(Me, Item, WaitBefore, WaitAfter, Data)
                _PacketColItems.Add(NewItem)
                Add = NewItem
            Catch ex As Exception
                Add = Nothing
            End Try
        End Function

        Public Sub Clear()
            _PacketColItems.Clear()
        End Sub

#Region " Writes "
        Public Function Write() As Integer Implements IWritable.Write
            Return Write(Nothing)
        End Function

        ''' <summary>
        ''' Order per run: start log line, the collection's own pause before, then for each item its
        ''' pause before, its write and its pause after. The end log line and final pause happen
        ''' only when every item returns 0. An item with no writable gives ITEM_NOT_FOUND; otherwise the first
        ''' nonzero item result is returned.
        ''' </summary>
        Public Function Write(ByVal ParameterData() As Byte) As Integer Implements IWritable.Write

            Dim I As Integer
            ' The log text goes to the device's log file tagged with the write direction.
            If _Log <> "" Then _PacketColManager.Device.LogFileWrite(DIRECTION.WRITE, _Log)
            If _WaitBefore > 0 Then System.Threading.Thread.Sleep(_WaitBefore)
            Dim PacketColItem As Device.Packets.PacketColItem
            ' Items are visited by position through Enumerator, which reads Count afresh on each
            ' step.
            For Each PacketColItem In Me

                If PacketColItem.WaitBefore > 0 Then System.Threading.Thread.Sleep(PacketColItem.WaitBefore)
                ' The item's pause before has already elapsed when a missing writable is reported.
                If PacketColItem.Item Is Nothing Then Return DEV_ERROR.ITEM_NOT_FOUND
                ' Fixed data set on the item takes precedence over the caller's bytes. A nested
                ' collection item with data "0A" writes its packets with parameter byte 0A
                ' whatever this call received.
                If PacketColItem.Data Is Nothing Then
                    I = PacketColItem.Item.Write(ParameterData)
                Else
                    I = PacketColItem.Item.Write(PacketColItem.Data)
                End If

                ' The pause after runs even when the write failed, before its code is returned.
                If PacketColItem.WaitAfter > 0 Then System.Threading.Thread.Sleep(PacketColItem.WaitAfter)

                If I <> 0 Then Return I
            Next
            If _LogEnd <> "" Then _PacketColManager.Device.LogFileWrite(DIRECTION.WRITE, _LogEnd)
            If _WaitAfter > 0 Then System.Threading.Thread.Sleep(_WaitAfter)
            Return 0
        End Function
#End Region

        Public Overrides Function ToString() As String
            Return _Name
        End Function

        Friend Sub New(ByRef PacketColManager As PacketColManager, ByVal xmlrd As System.Xml.XmlTextReader, _
                       Optional ByVal Category As String = "")
            Dim I As Integer 'iterator variable
            Dim DataBytes() As Byte 'Data bytes
            Dim DataStr As String 'Data string
            Dim DataStrDefault As String 'Data string (with default parameters replaced)
            Dim P As Packets.Packet 'Packet reference
            Dim D As Device.Packets.PacketDef 'Packet definition reference
            Dim PacketType As String 'Type of packet cols
            Dim CS As Integer = 255 'Chunksize
            Dim WaitBefore As Integer
            Dim WaitAfter As Integer
            Dim StrArray() As String
            Dim F As Device.Packets.File
            Dim Interval As Integer = 0


            _PacketColManager = PacketColManager
            ' Created before parsing so items added during the read have a list.
            _PacketColItems = New ArrayList
            Try
                With xmlrd
                    ' A missing attribute leaves the field's default of "" (or 0 for the pauses).
                    ' The category falls back to the argument, so an enclosing category carries
                    ' over to collections without their own.
                    If .GetAttribute("name") IsNot Nothing Then _Name = .GetAttribute("name")
                    If .GetAttribute("category") IsNot Nothing Then
                        _Category = .GetAttribute("category")
                    Else
                        _Category = Category
                    End If
                    If .GetAttribute("description") IsNot Nothing Then _Description = .GetAttribute("description")
                    If .GetAttribute("log") IsNot Nothing Then _Log = .GetAttribute("log")
                    If .GetAttribute("logend") IsNot Nothing Then _LogEnd = .GetAttribute("logend")
                    If .GetAttribute("parameters") IsNot Nothing Then
                        ' "a; b" is split on ';' and trimmed to "a" and "b"; two entries mean
                        ' placeholders {0} and {1} get zero defaults.
                        StrArray = .GetAttribute("parameters").Split(";")
                        For I = 0 To StrArray.Length - 1
                            _Parameters.Add(Trim(StrArray(I)))
                        Next
                    End If
                    If Not .GetAttribute("waitbefore") Is Nothing Then
                        ' CInt throws on non-numeric text, which lands in the Catch below.
                        _WaitBefore = CInt(.GetAttribute("waitbefore"))
                    Else
                        _WaitBefore = 0
                    End If
                    If Not .GetAttribute("waitafter") Is Nothing Then
                        _WaitAfter = CInt(.GetAttribute("waitafter"))
                    Else
                        _WaitAfter = 0
                    End If

                    ' Reads past the packetcol start element. The loop then stops at the first
                    ' node named packetcol, which is expected to be this element's end tag.
                    .Read()
                    While .LocalName.ToLower <> "packetcol"
                        ' End tags, such as that of an item written with one, are passed over.
                        Select Case If(.NodeType = XmlNodeType.EndElement, "", .LocalName.ToLower)
                            Case "item"
                                If Not .GetAttribute("waitbefore") Is Nothing Then
                                    WaitBefore = CInt(.GetAttribute("waitbefore"))
                                Else
                                    WaitBefore = 0
                                End If
                                If Not .GetAttribute("waitafter") Is Nothing Then
                                    WaitAfter = CInt(.GetAttribute("waitafter"))
                                Else
                                    WaitAfter = 0
                                End If
                                If Not .GetAttribute("type") Is Nothing Then
                                    PacketType = .GetAttribute("type").ToLower
                                Else
                                    ' An item with no type is taken as a packet definition
                                    ' reference.
                                    PacketType = "def"
                                End If
                                Select Case PacketType

                                    Case "def"
                                        'Item is a Packet Definition
                                        D = _PacketColManager.Device(DIRECTION.WRITE).GetPacketDef(.GetAttribute("name"))
                                        DataBytes = Nothing
                                        If D Is Nothing Then Throw New Exception("Packet Definition not found. Check that the packet definition you are referencing (" & .GetAttribute("name") & " exists.")
                                        If Not .GetAttribute("data") Is Nothing Then
                                            DataStr = .GetAttribute("data")
                                            ' The stored bytes use "00" for each declared
                                            ' parameter while DataXML keeps the template. With
                                            ' parameters "a;b", data "01{0}{1}" stores the bytes
                                            ' of "010000" and the template "01{0}{1}".
                                            DataStrDefault = SetDefaultParameters(DataStr)
                                            ' BYTE definitions read the data as hex text; others
                                            ' read it as plain text.
                                            If D.PacketDefManager.DefinitionType = DEFINITION_TYPE.BYTE Then
                                                DataBytes = HexStringToBytes(DataStrDefault)
                                            Else
                                                DataBytes = StringToBytes(DataStrDefault)
                                            End If
                                            P = New Packet(D, DataBytes, DataStr)
                                        Else
                                            P = New Packet(D, Nothing)
                                        End If
                                        Me.Add(P, WaitBefore, WaitAfter)

                                    Case "col"
                                        'Item is a PacketCol
                                        Dim Debug As String = _
                                                _PacketColManager.PacketCol(.GetAttribute("name")).ToString
                                        ' The item's data attribute, if present, becomes fixed
                                        ' parameter bytes handed to the nested collection on every
                                        ' write.
                                        Me.Add(_PacketColManager.PacketCol(.GetAttribute("name")), _
                                                WaitBefore, WaitAfter, .GetAttribute("data"))

                                    Case "file"
                                        ' Interval and CS start at 0 and 255 and are set only when
                                        ' their attribute is present. A value read for an earlier
                                        ' file item therefore carries over to later ones lacking
                                        ' that attribute.
                                        If Not .GetAttribute("interval") Is Nothing Then
                                            Interval = CInt(.GetAttribute("interval"))
                                        End If
                                        If Not .GetAttribute("packetdef") Is Nothing Then
                                            'item is a File - references a packet definition
                                            D = _PacketColManager.Device(DIRECTION.WRITE).GetPacketDef(.GetAttribute("packetdef"))
                                            ' With a packetdef attribute the file is sent as
                                            ' packets of that definition, and the chunksize
                                            ' attribute is not read.
                                            F = New File(.GetAttribute("name"), D, Interval)
                                        Else
                                            'Item is a file - chunksize should be specified
                                            If Not .GetAttribute("chunksize") Is Nothing Then
                                                CS = CInt(.GetAttribute("chunksize"))
                                            End If
                                            ' Without packetdef the file is sent raw to this
                                            ' collection's device in CS-byte blocks.
                                            F = New File(_PacketColManager.Device, .GetAttribute("name"), CS, Interval)
                                        End If
                                        Me.Add(F, WaitBefore, WaitAfter)

                                    Case "cmd"
                                        ' Commands are found by name through the device manager's
                                        ' CommandManager.
                                        Me.Add(_PacketColManager.Device.DeviceGroup.DeviceManager.CommandManager.Command(.GetAttribute("name")), WaitBefore, WaitAfter)

                                    ' Other item types are skipped.
                                    Case Else

                                End Select
                            ' Elements other than item, and all end tags, are skipped.
                            Case Else

                        End Select
                        .Read()
                    End While
                End With
            Catch ex As Exception
                ' The message names the collection and the reader's current line; _Name is still
                ' "" if the failure came before the name was read. Throw then passes the original
                ' exception on to the caller.
                _PacketColManager.Device.DeviceGroup.DeviceManager._ErrorInfo(DEV_ERROR.MALFORMED_XML) = "The Packet Collection '" & _
                        _Name & "' (Line: " & xmlrd.LineNumber & ") failed to load correctly. Check that the PacketDefs and PacketCols it refers to are valid..."
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Replaces {0} up to {Count-1} with "00"; with two parameters, "{0}{1}{2}" becomes
        ''' "0000{2}".
        ''' </summary>
        Private Function SetDefaultParameters(ByVal DataStr As String) As String

            Dim I As Integer
            For I = 0 To _Parameters.Count - 1
                DataStr = DataStr.Replace("{" & CStr(I) & "}", "00")
            Next
            Return DataStr

        End Function

#Region " Iterator methods "
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' A new enumerator each call, starting before the first item.
            Return New Enumerator(Me)
        End Function

        Public Sub Dispose() Implements System.IDisposable.Dispose

        End Sub

        'ICollection methods
        Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return _PacketColItems.Count
            End Get
        End Property

        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo

        End Sub

        Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return _PacketColItems.IsSynchronized
            End Get
        End Property

        Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return _PacketColItems.SyncRoot
            End Get
        End Property

#End Region
#End Region
    End Class

    ''' <summary>
    ''' One step of a PacketCol: the writable to send, the pauses before and after it in
    ''' milliseconds, and optional fixed data that replaces the caller's parameter bytes.
    ''' </summary>
    Public Class PacketColItem
        Private _Parent As PacketCol
        Private _Item As IWritable
        Private _WaitBefore As Integer = 0
        Private _WaitAfter As Integer = 0
        Private _Data() As Byte

        Public Property Item() As IWritable
            Get
                Return _Item
            End Get
            Set(ByVal Value As IWritable)
                _Item = Value
            End Set
        End Property

        Public Property WaitBefore() As Integer
            Get
                Return _WaitBefore
            End Get
            Set(ByVal Value As Integer)
                _WaitBefore = Value
            End Set
        End Property

        Public Property WaitAfter() As Integer
            Get
                Return _WaitAfter
            End Get
            Set(ByVal Value As Integer)
                _WaitAfter = Value
            End Set
        End Property

        Public Property Data() As Byte()
            Get
                Return _Data
            End Get
            Set(ByVal Value() As Byte)
                _Data = Value
            End Set
        End Property

        Public Sub New(ByRef Parent As PacketCol, ByRef Item As IWritable, Optional ByVal WaitBefore As Integer = 0, Optional ByVal WaitAfter As Integer = 0, _
                        Optional ByVal Data As String = "")
            _Item = Item
            _WaitBefore = WaitBefore
            _WaitAfter = WaitAfter
            _Parent = Parent
            ' Data text is converted by the write-direction definition type: hex for BYTE, plain
            ' text otherwise. Empty text gives Nothing, which makes PacketCol.Write pass the
            ' caller's bytes instead.
            If Data <> "" Then
                If _Parent.PacketColManager.Device(DIRECTION.WRITE).DefinitionType = DEFINITION_TYPE.BYTE Then
                    _Data = HexStringToBytes(Data)
                Else
                    _Data = StringToBytes(Data)
                End If
            Else
                _Data = Nothing
            End If
        End Sub
    End Class

End Namespace
