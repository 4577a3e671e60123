Imports System.ComponentModel
Imports System.Xml

Namespace Packets
	''' <summary>
	''' Holds the PacketCol objects loaded for one device, keyed by name. Loading returns a status
	''' number: 0 for success, FILE_NOT_FOUND when no reader could be made, and MALFORMED_XML for bad
	''' XML. The text for MALFORMED_XML goes into the device manager's error table.
	''' </summary>
	Public Class PacketColManager
		Implements Collections.IEnumerable, IDisposable, Collections.ICollection

#Region " Private Members "
		Private _Device As IDevice
		Private _Name As String = ""
		Private _FileName As String = ""
		Private _PacketCols As List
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
		<Browsable(False)> _
			Default Public ReadOnly Property PacketCol(ByVal Name As String) As PacketCol
			Get
				Return _PacketCols(Name)
			End Get
		End Property
		<Browsable(False)> _
			Default Public ReadOnly Property PacketCol(ByVal Index As Integer) As PacketCol
			Get
				Return _PacketCols(Index)
			End Get
		End Property
		<Category("Locations"), _
				Description("Packet collections file name")> _
			Public ReadOnly Property FileName() As String
			Get
				Return _FileName
			End Get
		End Property
#End Region

#Region " Public Methods "
		Public Sub New(ByRef Device As IDevice)
			_Device = Device
			_PacketCols = New List
		End Sub
		''' <summary>
		''' The stored FileName changes only after a load returns 0. A failed load that is not
		''' appending has already cleared the list, so the list can be left partly filled.
		''' </summary>
		Public Function Load(ByVal FileName As String, Optional ByVal Append As Boolean = False) As Integer
			Dim XmlRd As Xml.XmlTextReader
			Dim ErrNo As Integer = 0
			XmlRd = GetXMLReader(FileName, "")
			If XmlRd IsNot Nothing Then
				ErrNo = Load(XmlRd, FileName, Append)
				If ErrNo = 0 Then _FileName = FileName
				XmlRd.Close()
				Return ErrNo
			Else
				If XmlRd IsNot Nothing Then
					XmlRd.Close()
				End If
				Return DEV_ERROR.FILE_NOT_FOUND
			End If
		End Function
		Public Sub Clear()
			_PacketCols.Clear()
		End Sub
		Public Overrides Function ToString() As String
			Return "Packet Collections Manager"
		End Function
#End Region

#Region " Private Methods "
		''' <summary>
		''' Any exception from the list drops pc and returns Nothing. The load ignores the result
		''' and carries on without that collection.
		''' </summary>
		Private Function Add(ByRef pc As PacketCol) As PacketCol
			Try
				_PacketCols.Add(pc.Name, pc)
				Return pc
			Catch Ex As Exception
				Return Nothing
			End Try
		End Function
		Private Function Load(ByVal xmlrd As Xml.XmlTextReader, ByVal FileName As String, Optional ByVal Append As Boolean = False) As Integer
			Dim pc As PacketCol
			Dim Element As String
			Dim Category As String

			Category = ""

			On Error GoTo NotWellFormed

			If Not Append Then Clear()

			With xmlrd
				' Whitespace nodes are skipped, so each Read lands on an element or end tag that
				' the Select below can recognise.
				.WhitespaceHandling = WhitespaceHandling.None
				.Normalization = False
				' MoveToContent puts the reader on the root element, so the name attribute is read
				' from the root.
				.MoveToContent()

				_Name = .GetAttribute("name")

				.Read()
				' The loop ends at the closing root tag, which has the same local name as the
				' root, or at the end of the file after a self-closing root.
				Do Until .LocalName.ToLower = "packetcolmanager" Or .EOF
					Element = .LocalName.ToLower
					Select Case Element
						Case "packetcol"
							' Only non-empty start tags build a collection. End tags and
							' self-closing packetcol elements are passed over.
							If Not .IsEmptyElement And .IsStartElement Then
								pc = New PacketCol(Me, xmlrd, Category)
								If pc IsNot Nothing Then Add(pc)
							End If

						Case "packetcolcategory"
							' The category applies to every packetcol that follows until the next
							' packetcolcategory element. It is never reset to empty.
							Category = .GetAttribute("name")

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

			Return 0

NotWellFormed:
			' The MALFORMED_XML slot is filled only when it is empty, so a message already stored by
			' a step inside the load is kept.
			If _Device.DeviceGroup.DeviceManager._ErrorInfo(DEV_ERROR.MALFORMED_XML) = "" Then
				_Device.DeviceGroup.DeviceManager._ErrorInfo(DEV_ERROR.MALFORMED_XML) = _
					"The XML (" & FileName & ") is not well formed."
			End If
			Return DEV_ERROR.MALFORMED_XML
		End Function
		''' <summary>
		''' FileName here only goes into error messages; unlike the file overload, this never stores
		''' it. Returns FILE_NOT_FOUND when the reader cannot be created.
		''' </summary>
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

#Region " IList Members "

		Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
		End Sub
		ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
			Get
				Return _PacketCols.Count
			End Get
		End Property
		ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
			Get
				Return _PacketCols.IsSynchronized
			End Get
		End Property
		ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
			Get
				Return _PacketCols.SyncRoot
			End Get
		End Property

#End Region

	End Class
End Namespace
