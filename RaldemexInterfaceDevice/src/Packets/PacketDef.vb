' Holds one packet definition built from the attributes of a packetdef XML element, for
' PacketDefManager to use when it splits a byte stream into packets. The constructor reads each
' attribute it finds, keeping the field default when one is absent. It decodes the header
' according to the manager's DefinitionType and raises the manager's MaxHeaderSize when this
' header is longer. The manager stores the definition under HeaderStr and reads the length,
' terminator and group settings as bytes arrive. Any parse failure records a MALFORMED_XML message
' and rethrows.
Imports System.ComponentModel
Imports System.Xml

Namespace Packets
	Public Class PacketDef

#Region " Private Members "
		Private _PacketDefManager As PacketDefManager

		Private _Name As String = ""
		Private _Category As String = ""
		Private _Description As String = ""
		''' <summary>
		''' Only a FIXED definition gives PacketData an expected length up front; VARIABLE and
		''' TERMINATED packets learn theirs from the incoming bytes.
		''' </summary>
		Private _Type As DEFINITION_FORMAT = DEFINITION_FORMAT.FIXED
		Private _Header As Byte()
		''' <summary>
		''' EndPacket raises the packet event only once this many packets of the definition have
		''' finished, so the default of 1 reports every packet.
		''' </summary>
		Private _Group As Integer = 1
		Private _TypeBytePos As Integer = 0
		Private _TypeByteMask As Byte = &H0
		Private _Count As Integer = 0

		Private _DataLength As Integer = 0
		''' <summary>
		''' The header bytes are not kept in the current packet buffer, so this counts from the
		''' first byte after the header. The manager checks it after the byte has been appended, so
		''' position 1 means the first byte after the header.
		''' </summary>
		Private _LengthBytePos As Integer = 1
		Private _LengthByteMask As Byte = &HFF
		Private _LengthByteMultiplier As Integer = 1
		''' <summary>
		''' For TERMINATED packets the packet ends on the first byte equal to this value, and that
		''' byte is kept in the packet data.
		''' </summary>
		Private _Terminator As Byte = &H0

		Private _EventEnabled As Boolean = True
		Private _LogEnabled As Boolean = True
#End Region

#Region " Properties "
		<Browsable(False)> _
			Public ReadOnly Property PacketDefManager() As PacketDefManager
			Get
				Return _PacketDefManager
			End Get
		End Property
		<Category("Description"), _
				Description("Name of the packet.")> _
			Public ReadOnly Property Name() As String
			Get
				Return _Name
			End Get
		End Property
		<Category("Description"), _
				Description("Category to which the packet belongs.")> _
			Public Property Category() As String
			Get
				Return _Category
			End Get
			Set(ByVal Value As String)
				_Category = Value
			End Set
		End Property
		<Category("Description"), _
				Description("Description of the packet.")> _
			Public Property Description() As String
			Get
				Return _Description
			End Get
			Set(ByVal Value As String)
				_Description = Value
			End Set
		End Property
		<Category("Format"), _
				Description("Packet defintion type.")> _
			Public ReadOnly Property Type() As DEFINITION_FORMAT
			Get
				Return _Type
			End Get
		End Property
		<Category("Format"), _
				Description("Header byte array.")> _
			Public ReadOnly Property Header() As Byte()
			Get
				Return _Header
			End Get
		End Property
		<Category("Format"), _
				Description("String representation of the header bytes.")> _
			Public ReadOnly Property HeaderStr() As String
			Get
				' The manager uses this as the key for the definition. DecodeData builds its
				' lookup key with the same hex or text conversion, so the two must agree for a
				' header to be found.
				If _Header IsNot Nothing Then
					Select Case _PacketDefManager.DefinitionType
						Case DEFINITION_TYPE.BYTE
							Return BytesToHexString(_Header, _Header.Length, 0)

						Case DEFINITION_TYPE.ASCII
							Return BytesToString(_Header, _Header.Length, 0)

						Case Else
							Return ""
					End Select
				Else
					Return ""
				End If
			End Get
		End Property
		<Category("Format"), _
				Description("Length of packet data.")> _
			Public ReadOnly Property DataLength() As Integer
			Get
				' Non-fixed packets have no length known in advance, so -1 is returned for them.
				If _Type = DEFINITION_FORMAT.FIXED Then
					Return _DataLength
				Else
					Return -1
				End If
			End Get
		End Property
		<Category("Format"), _
				Description("Position of length byte within packet.")> _
			Public ReadOnly Property LengthBytePos() As Integer
			Get
				Return _LengthBytePos
			End Get
		End Property
		<Category("Format"), _
				Description("Mask to apply to length byte within packet.")> _
			Public ReadOnly Property LengthByteMask() As Byte
			Get
				Return _LengthByteMask
			End Get
		End Property
		<Category("Format"), _
				Description("Position of multiplier byte for packet length.")> _
			Public ReadOnly Property LengthByteMultiplier() As Integer
			Get
				Return _LengthByteMultiplier
			End Get
		End Property
		<Category("Format"), _
				Description("Position of type byte within packet.")> _
			Public Property TypeBytePos() As Integer
			Get
				Return _TypeBytePos
			End Get
			Set(ByVal Value As Integer)
				_TypeBytePos = Value
			End Set
		End Property
		<Category("Format"), _
				Description("Mask to apply to type byte within packet.")> _
			Public Property TypeByteMask() As Byte
			Get
				Return _TypeByteMask
			End Get
			Set(ByVal Value As Byte)
				_TypeByteMask = Value
			End Set
		End Property
		<Category("Format"), _
				Description("Number of packets to 'group' when processing.")> _
			Public Property Group() As Integer
			Get
				Return _Group
			End Get
			Set(ByVal Value As Integer)
				_Group = Value
			End Set
		End Property
		<Category("Format"), _
				Description("Byte used to denote the end of the packet.")> _
			Public ReadOnly Property Terminator() As Byte
			Get
				Return _Terminator
			End Get
		End Property
		''' <summary>
		''' Number of packets of this def that we have read or written
		''' </summary>
		''' <remarks>The definition count is not reset; the count
		''' in the packetdata, used for grouping the packets prior to 
		''' device processing, is reset however...see FlushGroupPackets
		''' and EndPacket in PacketDefManager.</remarks>
		<Browsable(False)> _
			Public Property Count() As Long
			Get
				Return _Count
			End Get
			Set(ByVal Value As Long)
				' CInt throws OverflowException for values outside the Integer range.
				_Count = CInt(Value)
			End Set
		End Property
		Public Property EventEnabled() As Boolean
			Get
				Return _EventEnabled
			End Get
			Set(ByVal Value As Boolean)
				_EventEnabled = Value
			End Set
		End Property
		Public Property LogEnabled() As Boolean
			Get
				Return _LogEnabled
			End Get
			Set(ByVal Value As Boolean)
				_LogEnabled = Value
			End Set
		End Property
#End Region


#Region " Constructor "
		Friend Sub New(ByRef PacketDefManager As PacketDefManager, ByVal xmlrd As Xml.XmlTextReader)
			_PacketDefManager = PacketDefManager

			Try
				With xmlrd
					' GetAttribute returns Nothing for a missing attribute, so each of these
					' checks keeps the field's default when the attribute is not there.
					If .GetAttribute("name") IsNot Nothing Then
						_Name = .GetAttribute("name")
					End If
					If .GetAttribute("category") IsNot Nothing Then
						_Category = .GetAttribute("category")
					End If
					If .GetAttribute("description") IsNot Nothing Then
						_Description = .GetAttribute("description")
					End If
					If .GetAttribute("type") IsNot Nothing Then
						' The type attribute must be a number; a name or other text makes CByte
						' throw and ends in the Catch block.
						_Type = CByte(.GetAttribute("type"))
					End If

					Select Case _PacketDefManager.DefinitionType
						Case DEFINITION_TYPE.BYTE
							_Header = HexStringToBytes(.GetAttribute("header"))

						Case DEFINITION_TYPE.ASCII
							_Header = StringToBytes(.GetAttribute("header"))

						Case Else
							_Header = Nothing
					End Select

					' This lets DecodeData keep collecting unidentified bytes until it has as many
					' as the longest loaded header, and only then flush them.
					If _PacketDefManager.MaxHeaderSize < _Header.Length Then _
						_PacketDefManager.MaxHeaderSize = _Header.Length

					If .GetAttribute("datalength") IsNot Nothing Then
						_DataLength = CInt(.GetAttribute("datalength"))
					End If
					If .GetAttribute("lengthbytepos") IsNot Nothing Then
						_LengthBytePos = CInt(.GetAttribute("lengthbytepos"))
					End If
					If .GetAttribute("lengthbytemask") IsNot Nothing Then
						' The "&H" prefix makes CByte read the attribute as hex, so "7F" gives
						' 127. A value above FF, or text that is not hex, throws.
						_LengthByteMask = CByte("&H" & .GetAttribute("lengthbytemask"))
					End If
					If .GetAttribute("lengthbytemultiplier") IsNot Nothing Then
						_LengthByteMultiplier = CInt(.GetAttribute("lengthbytemultiplier"))
					End If
					If .GetAttribute("typebytepos") IsNot Nothing Then
						_TypeBytePos = CInt(.GetAttribute("typebytepos"))
					End If
					If .GetAttribute("typebytemask") IsNot Nothing Then
						_TypeByteMask = CByte("&H" & .GetAttribute("typebytemask"))
					End If
					If .GetAttribute("group") IsNot Nothing Then
						_Group = CInt(.GetAttribute("group"))
					End If
					If .GetAttribute("terminator") IsNot Nothing Then
						_Terminator = CByte("&H" & .GetAttribute("terminator"))
					End If
					If .GetAttribute("log") IsNot Nothing Then
						' Text that CBool cannot convert throws and goes to the Catch block.
						_LogEnabled = CBool(.GetAttribute("log"))
					End If
					If .GetAttribute("event") IsNot Nothing Then
						_EventEnabled = CBool(.GetAttribute("event"))
					End If
				End With

			Catch Ex As Exception
				' The name is still empty if the failure comes before the name attribute is read.
				' The rethrow stops the caller's load, which then returns MALFORMED_XML.
				_PacketDefManager.Device.DeviceGroup.DeviceManager._ErrorInfo(DEV_ERROR.MALFORMED_XML) = _
					"The Packet Definition '" & _Name & "' (Line: " & xmlrd.LineNumber & _
					") failed to load correctly."
				Throw
			End Try

		End Sub
#End Region

	End Class
End Namespace
