Imports System.ComponentModel
Imports System.Xml

Namespace Packets
	''' <summary>
	''' Splits the byte stream for one direction into packets using the loaded definitions, which
	''' are keyed by header string. Each finished packet, group or run of unrecognised bytes is
	''' passed to the device as received or written data.
	''' </summary>
	Public Class PacketDefManager
		Implements Collections.IEnumerable, IDisposable, Collections.ICollection

		''' <summary>
		''' Work buffer for one packet. An ExpectedDataLength of -1 means the end is not yet known,
		''' and a packet is complete only when DataLength equals it exactly. Clear keeps Count, so
		''' counts outlive the packet they were counted on.
		''' </summary>
		Private Class PacketData
			Private _PacketDef As PacketDef
			Public Data As Byte()
			Public DataLength As Integer = 0
			Public Count As Integer = 0
			Public ExpectedDataLength As Integer = -1

			Public Property PacketDef() As PacketDef
				Get
					Return _PacketDef
				End Get
				Set(ByVal Value As PacketDef)
					_PacketDef = Value
					' Only fixed packets know their length up front. The other formats set
					' ExpectedDataLength as bytes arrive.
					If _PacketDef IsNot Nothing AndAlso _PacketDef.Type = DEFINITION_FORMAT.FIXED Then
						ExpectedDataLength = _PacketDef.DataLength
					End If
				End Set
			End Property

			Public ReadOnly Property DefinitionIdentified() As Boolean
				Get
					If PacketDef Is Nothing Then
						Return False
					Else
						Return True
					End If
				End Get
			End Property
			Public ReadOnly Property PacketComplete() As Boolean
				Get
					If DataLength = ExpectedDataLength Then
						Return True
					Else
						Return False
					End If
				End Get
			End Property

			Public Sub New(ByVal MaxPacketSize As Integer)
				' ReDim takes the upper bound, so this holds MaxPacketSize + 1 bytes.
				' InitialisePacketData passes one less, giving exactly _MaxPacketSize bytes, e.g.
				' 1024.
				ReDim Data(MaxPacketSize)
			End Sub

			Public Sub Clear()
				_PacketDef = Nothing
				Array.Clear(Data, 0, Data.Length)
				DataLength = 0
				ExpectedDataLength = -1
			End Sub
		End Class

#Region " Private Members "
		Private _Device As IDevice
		Private _Name As String
		Private _Direction As DIRECTION
		Private _DefinitionType As DEFINITION_TYPE = DEFINITION_TYPE.BYTE
		Private _MaxPacketSize As Integer = 1024
		Private _MaxHeaderSize As Integer = 1
		Private _FileName As String = ""
		Private _PacketDefs As List

		Private _Unknown As PacketData
		Private _Current As PacketData
		Private _Group As PacketData
#End Region

#Region " Properties "
		Public Property Name() As String
			Get
				Return _Name
			End Get
			Set(ByVal Value As String)
				_Name = Value
			End Set
		End Property
		<Browsable(False)> _
			Public ReadOnly Property Device() As IDevice
			Get
				Return _Device
			End Get
		End Property
		Public ReadOnly Property Direction() As DIRECTION
			Get
				Return _Direction
			End Get
		End Property
		<Category("Packet Definitions"), _
				Description("Packet defintions as strings or bytes?")> _
			Public Property DefinitionType() As DEFINITION_TYPE
			Get
				Return _DefinitionType
			End Get
			Set(ByVal Value As DEFINITION_TYPE)
				_DefinitionType = Value
			End Set
		End Property
		Public Property MaxPacketSize() As Integer
			Get
				Return _MaxPacketSize
			End Get
			Set(ByVal Value As Integer)
				' Setting the size replaces all three buffers, which drops any partly read packet
				' and any group count.
				_MaxPacketSize = Value
				InitialisePacketData()
			End Set
		End Property
		''' <summary>
		''' Each PacketDef load raises this value, and Clear never resets it, so after a reload it
		''' keeps the longest header seen so far.
		''' </summary>
		Public Property MaxHeaderSize() As Integer
			Get
				Return _MaxHeaderSize
			End Get
			Set(ByVal Value As Integer)
				_MaxHeaderSize = Value
			End Set
		End Property
		<Browsable(False)> _
			Default Public ReadOnly Property PacketDef(ByVal Header As String) As PacketDef
			Get
				Return _PacketDefs(Header)
			End Get
		End Property
		<Browsable(False)> _
			Default Public ReadOnly Property PacketDef(ByVal Index As Integer) As PacketDef
			Get
				Return _PacketDefs(Index)
			End Get
		End Property
		<Category("Packet Definitions"), _
				Description("Packet defintions file name")> _
			Public ReadOnly Property FileName() As String
			Get
				Return _FileName
			End Get
		End Property
#End Region

#Region " Public Methods "
		Public Sub New(ByRef Device As IDevice, ByVal Direction As DIRECTION)
			_Device = Device
			_Direction = Direction

			_PacketDefs = New List

			InitialisePacketData()
		End Sub
		Public Sub Clear()
			_PacketDefs.Clear()
		End Sub
		Public Function GetPacketDef(ByVal Name As String) As PacketDef
			Dim pd As PacketDef

			For Each pd In Me
				If pd.Name.ToLower = Name.ToLower Then Return pd
			Next
			Return Nothing
		End Function
		Public Function Load(ByVal FileName As String, Optional ByVal Append As Boolean = False) As Integer
			Dim xmlRd As Xml.XmlTextReader
			Dim ErrNo As Integer = 0

			xmlRd = GetXMLReader(FileName, "")
			If xmlRd IsNot Nothing Then
				ErrNo = Load(xmlRd, FileName, Append)
				If ErrNo = 0 Then _FileName = FileName
				xmlRd.Close()
				Return ErrNo
			Else
				If xmlRd IsNot Nothing Then
					xmlRd.Close()
				End If
				Return DEV_ERROR.FILE_NOT_FOUND
			End If
		End Function
		''' <summary>
		''' Unknown bytes and any pending group are passed to the device first. A partly read
		''' current packet is dropped without an event.
		''' </summary>
		Public Sub Resync()
			FlushUnknownPacket()
			FlushGroupPackets()
			_Unknown.Clear()
			_Current.Clear()
			_Group.Clear()
		End Sub
		Public Overrides Function ToString() As String
			Return "Packet Definitions Manager"
		End Function
#End Region

#Region " Friend Methods "
		Friend Function LoadXML(ByVal XML As String, ByVal FileName As String, Optional ByVal Append As Boolean = False) As Integer
			Dim xmlrd As XmlTextReader
			Dim sr As IO.StringReader
			Dim ErrNo As Integer

			Try
				sr = New IO.StringReader(XML)
				xmlrd = New XmlTextReader(sr)
			Catch Ex As Exception
				Return DEV_ERROR.FILE_NOT_FOUND
			End Try
			ErrNo = Load(xmlrd, FileName, Append)
			xmlrd.Close()
			sr.Close()
			Return ErrNo
		End Function
		Friend Sub DecodeData(ByRef Buffer As Byte(), ByVal BufferLength As Integer)
			Dim pd As PacketDef
			Dim key As String

			' Header bytes are never copied into _Current, so the packet data passed on holds only
			' the bytes after the header.
			For i As Integer = 0 To BufferLength - 1
				If _Current.DefinitionIdentified Then
					' if a packetdef has been identified then...
					'  add byte(s) to packetdef
					AddByteToCurrentPacketData(Buffer(i))
				Else
					' and if we haven't...then...
					'  add byte to 'unknown' buffer
					_Unknown.Data(_Unknown.DataLength) = Buffer(i)
					_Unknown.DataLength += 1

					'  and see if we can identify it yet...
					key = GetCode(_Unknown.Data, _Unknown.DataLength)
					' The lookup runs after every byte, so the first header that equals the bytes
					' so far wins. A header that begins with another registered header is never
					' reached.
					pd = _PacketDefs(key)
					' With no match, bytes are kept until they number one more than the longest
					' header or fill the buffer. Then they all go to the device in one block, and
					' matching restarts with the next byte.
					If pd Is Nothing Then
						'  no, not yet
						'  so if we've reached our maximum header length
						'  and not managed to identify a header then
						'  assume we're out of sync...
						If _Unknown.DataLength > _MaxHeaderSize OrElse _Unknown.DataLength >= _Unknown.Data.Length Then
							'    so flush unknown data and continue...
							FlushUnknownPacket()
						End If
					Else
						'  yes! so start the new packet with the packetdef
						'  we just identified
						StartPacket(pd, Buffer(i))
					End If
				End If
			Next
		End Sub
#End Region

#Region " Private Methods "
		Private Sub InitialisePacketData()
			' Buffers are sized from _MaxPacketSize here. Load calls this again after reading
			' maxpacketsize so that a new size takes effect.
			_Unknown = New PacketData(_MaxPacketSize - 1)
			_Current = New PacketData(_MaxPacketSize - 1)
			_Group = New PacketData(_MaxPacketSize - 1)
		End Sub
		Public Function Add(ByRef pd As PacketDef) As PacketDef
			On Error GoTo AddFailed
			' Any error while adding returns Nothing and leaves the definition out. Load ignores
			' the result.
			_PacketDefs.Add(pd.HeaderStr, pd)
			Return pd
AddFailed:
			Return Nothing
		End Function
		Private Function Load(ByVal xmlrd As Xml.XmlTextReader, ByVal FileName As String, Optional ByVal Append As Boolean = False) As Integer
			Dim pd As PacketDef
			Dim Element As String

			On Error GoTo NotWellFormed

			' Clearing comes before parsing, so a failed load that is not appending leaves only
			' the definitions read before the error.
			If Not Append Then Clear()

			With xmlrd
				.WhitespaceHandling = WhitespaceHandling.None
				.Normalization = False
				.MoveToContent()

				_Name = .GetAttribute("name")
				If Not .GetAttribute("maxpacketsize") Is Nothing Then _
						_MaxPacketSize = CInt(.GetAttribute("maxpacketsize"))
				If Not .GetAttribute("definitiontype") Is Nothing Then _
						_DefinitionType = CByte(.GetAttribute("definitiontype"))

				.Read()
				' A self-closing root leaves the reader at the end of the file.
				Do Until .LocalName.ToLower = "packetdefmanager" Or .EOF
					Element = .LocalName.ToLower
					Select Case Element
						Case "packetdef"
							pd = New PacketDef(Me, xmlrd)
							Add(pd)

						Case ""
							'It seems the case when reading the attributes of an element
							'with no child elements, the end of this element is nothing
							'therefore we need to check for this and do nothing if
							'necessary.

						Case Else
							_Device.DeviceGroup.DeviceManager._ErrorInfo(DEV_ERROR.MALFORMED_XML) = _
								"An invalid XML element (" & .LocalName.ToLower & _
								") has been found in the XML file (" & FileName & ")."
							Return DEV_ERROR.MALFORMED_XML
					End Select

					.Read()
				Loop
			End With
			' This is reached only on success. An error return keeps the old buffers, even if
			' maxpacketsize was changed above.
			InitialisePacketData()
			Return 0

NotWellFormed:
			_Device.DeviceGroup.DeviceManager._ErrorInfo(DEV_ERROR.MALFORMED_XML) = _
				"The XML (" & FileName & ") is not well formed."
			Return DEV_ERROR.MALFORMED_XML
		End Function
		Private Sub AddByteToCurrentPacketData(ByVal b As Byte)
			Dim LengthByte As Byte

			_Current.Data(_Current.DataLength) = b
			_Current.DataLength += 1

			Select Case _Current.PacketDef.Type
				Case DEFINITION_FORMAT.FIXED
					'if we have a fixed length packet,
					'do nothing until we've identified the packet...EndPacket
					'will deal with when the packet is complete.

				Case DEFINITION_FORMAT.VARIABLE
					'if we have a variable length packet then
					'we need to find out how many bytes we 
					'really want...
					'calculate final expected packet datalength
					'this is the value of the length byte, multplied
					'by the multiplier, then add the position of the
					'length byte in the packet
					If _Current.ExpectedDataLength < 0 Then
						' LengthBytePos counts bytes after the header from 1, so it is compared
						' with the length after this byte was added. A position of 0 never
						' matches, so such a packet ends only when the buffer fills and is
						' flushed.
						If _Current.PacketDef.LengthBytePos = _Current.DataLength Then
							LengthByte = b And _Current.PacketDef.LengthByteMask
							' Example: position 2, mask 3F, multiplier 2 and a length byte of &H45
							' give &H45 And &H3F = 5, then 5 * 2 + 2 = 12 bytes after the header.
							' A masked value of 0 at position 1 ends the packet on the length byte
							' itself.
							_Current.ExpectedDataLength = LengthByte * _Current.PacketDef.LengthByteMultiplier + _Current.PacketDef.LengthBytePos
						End If
					End If

				Case DEFINITION_FORMAT.TERMINATED
					'if we have a terminated-length packet then
					'we need to wait until we've seen the terminator
					'byte before we know the length...
					If b = _Current.PacketDef.Terminator Then
						' The terminator is kept as the last byte of the packet data.
						_Current.ExpectedDataLength = _Current.DataLength
					End If
			End Select

			'Ok, check to see if we've seen the end of the packet...
			'if the buffer is full without the packet completing,
			'assume we're out of sync and flush what we have.
			If _Current.PacketComplete Then
				EndPacket()
			ElseIf _Current.DataLength >= _Current.Data.Length Then
				FlushCurrentPacket()
			End If

		End Sub
		''' <summary>
		''' A partial packet is passed on with no definition and a count of 1, the same way as
		''' unknown bytes.
		''' </summary>
		Private Sub FlushCurrentPacket()
			Dim Data As Byte() = Nothing

			If _Current.DataLength > 0 Then
				ReDim Data(_Current.DataLength - 1)
				Array.Copy(_Current.Data, Data, _Current.DataLength)
				If _Direction = DIRECTION.READ Then
					_Device.OnPacketDataReceived(Nothing, Data, 1)
				Else
					_Device.OnPacketDataWritten(Nothing, Data, 1)
				End If
			End If
			_Current.Clear()

		End Sub
		Private Sub StartPacket(ByRef def As PacketDef, ByVal b As Byte)
			'empty the unknown buffer
			_Unknown.Clear()

			' A pending group of a different definition is passed on before the new packet starts.
			' A packet of the same definition keeps adding to the group.
			FlushGroupPackets(def)

			_Current.Clear()

			' Setting PacketDef copies the fixed length, so a fixed packet with a datalength of 0
			' is already complete, and EndPacket then passes Nothing as data.
			_Current.PacketDef = def

			'If we only want a
			'single-byte header then ensure event is raised...
			If _Current.PacketComplete Then EndPacket()

		End Sub
		Private Sub EndPacket()
			Dim Data As Byte() = Nothing

			_Current.Count += 1
			_Current.PacketDef.Count += 1

			' Group defaults to 1, so each packet normally goes out alone. With a Group of 3, the
			' first two packets only raise _Group.Count to 1 and 2; the third goes out with a
			' count of 3 and carries only its own data.
			If _Current.Count >= _Current.PacketDef.Group Then
				If _Current.DataLength > 0 Then
					ReDim Data(_Current.DataLength - 1)
					Array.Copy(_Current.Data, Data, _Current.DataLength)
				End If
				If _Direction = DIRECTION.READ Then
					_Device.OnPacketDataReceived(_Current.PacketDef, Data, _Current.Count)
				Else
					_Device.OnPacketDataWritten(_Current.PacketDef, Data, _Current.Count)
				End If
				_Current.Count = 0
				_Group.Clear()
				_Group.Count = 0
			Else
				_Group.PacketDef = _Current.PacketDef
				_Group.Count += 1
			End If

			_Current.Clear()
		End Sub

		Private Sub FlushUnknownPacket()
			Dim Data As Byte() = Nothing

			If _Unknown.DataLength > 0 Then
				ReDim Data(_Unknown.DataLength - 1)
				Array.Copy(_Unknown.Data, Data, _Unknown.DataLength)
				For i As Integer = 1 To _Unknown.DataLength
					If _Direction = DIRECTION.READ Then _Device.OnUnknownPacketByteReceived() Else _Device.OnUnknownPacketByteWritten()
				Next
				If _Direction = DIRECTION.READ Then
					_Device.OnPacketDataReceived(Nothing, Data, 1)
				Else
					_Device.OnPacketDataWritten(Nothing, Data, 1)
				End If
				_Unknown.Clear()
			End If

		End Sub
		Private Sub FlushGroupPackets(Optional ByVal def As PacketDef = Nothing)
			Dim Data As Byte() = Nothing

			'we want to flush group packets if the packetdef has been identified
			'but is different to the packetdef of the group packet...
			If _Group.DefinitionIdentified AndAlso _Group.PacketDef IsNot def Then
				If _Current.DataLength > 0 Then
					ReDim Data(_Current.DataLength - 1)
					Array.Copy(_Current.Data, Data, _Current.DataLength)
				End If
				If _Direction = DIRECTION.READ Then
					_Device.OnPacketDataReceived(_Group.PacketDef, Data, _Group.Count)
				Else
					_Device.OnPacketDataWritten(_Group.PacketDef, Data, _Group.Count)
				End If
				' Clear leaves Count alone, so both counts are reset by hand.
				_Group.Clear()
				_Group.Count = 0
				_Current.Count = 0
			End If

		End Sub
		Private Function GetCode(ByVal Bytes As Byte(), ByVal Length As Integer) As String
			Select Case _DefinitionType
				Case DEFINITION_TYPE.ASCII
					Return BytesToString(Bytes, Length, 0)

				Case Else
					Return BytesToHexString(Bytes, Length, 0)
			End Select
		End Function
#End Region

#Region " IEnumerable Members "
		Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
			Return New Enumerator(Me)
		End Function
#End Region

#Region " IDisposable Members "

		Public Sub Dispose() Implements System.IDisposable.Dispose

		End Sub

#End Region

#Region " ICollection Members "

		Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
		End Sub
		ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
			Get
				Return _PacketDefs.Count
			End Get
		End Property
		ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
			Get
				Return _PacketDefs.IsSynchronized
			End Get
		End Property
		ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
			Get
				Return _PacketDefs.SyncRoot
			End Get
		End Property

#End Region

	End Class
End Namespace
