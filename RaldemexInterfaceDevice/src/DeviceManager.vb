' Holds one device group per DEV_TYPE and loads their configuration from XML, after which devices
' can be looked up by serial or name and commands run by name. Load reads the root element's
' children in document order. Packet definitions and packet collections are kept as XML text by
' name, command and emulator settings are passed straight on, and device groups are created or
' reused and their devices configured from the stored text. Groups live in _DeviceGroups keyed by
' the text of their type, and removing a group first closes every device in it. Error details are
' kept in _ErrorInfo by DEV_ERROR number until ClearErrorInfo.
Imports System.IO
Imports System.Xml
Imports Raldemex.[Interface].Device.Commands
Imports Raldemex.[Interface].Device.EMULATION
Imports Raldemex.[Interface].Device.FTD2XX
Imports Raldemex.[Interface].Device.VISA
Imports Raldemex.[Interface].Device.SERIAL
Imports Raldemex.[Interface].Device.REMOTE

<System.Runtime.InteropServices.ComSourceInterfaces(GetType(Raldemex.[Interface].Device.IDeviceManagerEvents))> Public Class DeviceManager
	Implements Collections.IEnumerable
	Implements IDisposable
	Implements Collections.ICollection
	Implements IDeviceManagerEvents
       ''' <summary>
       ''' Set only after a file-based Load returns 0, and then holds the full path found by
       ''' GetXMLReader rather than the name passed in.
       ''' </summary>
       Private _FileName As String
	''' <summary>
	''' Keyed by CStr of the DEV_TYPE, which is how AddDeviceGroup, RemoveDeviceGroup and the type
	''' indexer find a group; the integer indexer reads it by position instead.
	''' </summary>
	Private _DeviceGroups As New List
       ''' <summary>
       ''' Defaults to the system temp folder; a logpath attribute on the configuration root
       ''' replaces it directly, without the open-device check made by the LogPath setter.
       ''' </summary>
       Private _LogPath As String = System.IO.Path.GetTempPath

       ''' <summary>
       ''' Both are created with this manager as owner and live as long as it; Load feeds them the
       ''' XML text of commandmanager and emulator elements.
       ''' </summary>
       Private _CommandManager As New CommandManager(Me)
       Private _Emulator As New Emulator(Me)

	''' <summary>
	''' Seed for GetNextPort; the first port handed out is this value itself.
	''' </summary>
	Private _LastNetPort As Integer = 5700
	''' <summary>
	''' Indexed by DEV_ERROR values, so valid error numbers are 0 to 23. Messages stay until
	''' ClearErrorInfo.
	''' </summary>
	Friend _ErrorInfo(23) As String

       ''' <summary>
       ''' DeviceGroupAdded is raised after a group is stored and DeviceGroupRemoved before it is
       ''' taken out, so handlers of either can still find the group in this collection.
       ''' </summary>
       Public Event DeviceGroupRemoved(ByVal sender As Object, ByVal e As Raldemex.[Interface].Device.DeviceManagerEventArgs) Implements Raldemex.[Interface].Device.IDeviceManagerEvents.DeviceGroupRemoved
       Public Event Open(ByVal sender As Object, ByVal e As Raldemex.[Interface].Device.DeviceManagerEventArgs)
       Public Event DeviceGroupAdded(ByVal sender As Object, ByVal e As Raldemex.[Interface].Device.DeviceManagerEventArgs) Implements Raldemex.[Interface].Device.IDeviceManagerEvents.DeviceGroupAdded

	<System.ComponentModel.CategoryAttribute("Configuration"), System.ComponentModel.DescriptionAttribute("Filename of the last loaded configuration file.")> ReadOnly Property FileName() As String
		Get
			FileName = _FileName
		End Get
	End Property

	<System.ComponentModel.DescriptionAttribute("Location of log files."), System.ComponentModel.CategoryAttribute("Configuration")> Property LogPath() As String
		Get
			LogPath = _LogPath
		End Get
		Set(ByVal Value As String)
			' Any device that is open and logging blocks the change; the setter then leaves
			' without an error and the old path stays.
			Dim DeviceGroup As IDeviceGroup, Device As IDevice

			'the log path is not changed while an open device is logging
			For Each DeviceGroup In Me
				For Each Device In DeviceGroup
					If Device.Status = DEV_STATUS.OPEN And Not Device.LogMode = DEV_LOG_MODE.NONE Then Exit Property
				Next
			Next

			_LogPath = Value
		End Set
	End Property

	<System.ComponentModel.BrowsableAttribute(False)> ReadOnly Property CommandManager() As CommandManager
		Get
			Return _CommandManager
		End Get
	End Property

	<System.ComponentModel.BrowsableAttribute(False)> ReadOnly Property Emulator() As Emulator
		Get
			Return _Emulator
		End Get
	End Property

	''' <summary>
	''' Builds a group of the requested kind owned by this manager and stores it. An unlisted type,
	''' or an exception while storing it or raising the event, gives Nothing; Load treats Nothing as
	''' meaning the type already has a group and fetches that one.
	''' </summary>
	Public Function AddDeviceGroup(ByVal Type As DEV_TYPE) As IDeviceGroup
		Dim DeviceGroup As IDeviceGroup

		Try
			Select Case Type
                   Case DEV_TYPE.EMULATION
                       DeviceGroup = New EMULATION.DeviceGroup(Me)
                   Case DEV_TYPE.REMOTE
                       DeviceGroup = New REMOTE.DeviceGroup(Me)
                   Case DEV_TYPE.FTD2XX
                       DeviceGroup = New FTD2XX.DeviceGroup(Me)
				Case DEV_TYPE.VISA
					DeviceGroup = New VISA.DeviceGroup(Me)
                   Case DEV_TYPE.SERIAL
                       DeviceGroup = New SERIAL.DeviceGroup(Me)
				Case Else
					Return Nothing
			End Select

               ' When this Add throws, the group object built above is dropped and no event is
               ' raised.
               _DeviceGroups.Add(CStr(Type), DeviceGroup)
               RaiseEvent DeviceGroupAdded(Me, New DeviceManagerEventArgs(DeviceGroup))

		Catch ex As Exception
			Return Nothing
		End Try

		Return DeviceGroup
	End Function

	<System.ComponentModel.BrowsableAttribute(False)> Default Public ReadOnly Property DeviceGroup(ByVal Type As DEV_TYPE) As IDeviceGroup
		Get
               DeviceGroup = _DeviceGroups.Item(CStr(Type))
		End Get
	End Property
	<System.ComponentModel.BrowsableAttribute(False)> Default Public ReadOnly Property DeviceGroup(ByVal Index As Integer) As IDeviceGroup
		Get
               DeviceGroup = _DeviceGroups.Item(Index)
		End Get
	End Property
	''' <summary>
	''' Searches the groups in collection order and returns the first device any of them knows by
	''' this serial, or Nothing; a serial present in two groups yields only the earlier group's
	''' device.
	''' </summary>
	<System.ComponentModel.BrowsableAttribute(False)> Default Public ReadOnly Property DeviceGroup(ByVal Serial As String) As IDevice
		Get
               Dim Device As IDevice, Group As IDeviceGroup

			For Each Group In Me
				Device = Group(Serial)
				If Not Device Is Nothing Then Return Device
			Next
			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Closes every device in the group first; a non-zero code from CloseAll is returned as it is
	''' and the group stays in place. A type with no group makes the lookup or the CloseAll call
	''' throw, which is reported as CANNOT_REMOVE_OBJECT_FROM_COLLECTION.
	''' </summary>
	Public Function RemoveDeviceGroup(ByVal Type As DEV_TYPE) As Integer
		Dim Ret As Integer

		Try
			Ret = DeviceGroup(Type).CloseAll()
			' Any non-zero Integer converts to True, so every code other than 0 stops the removal
			' here.
			If Ret Then Return Ret

               RaiseEvent DeviceGroupRemoved(Me, New DeviceManagerEventArgs(_DeviceGroups.Item(CStr(Type))))
               _DeviceGroups.Remove(CStr(Type))

           Catch ex As Exception
               Return DEV_ERROR.CANNOT_REMOVE_OBJECT_FROM_COLLECTION
           End Try

           Return DEV_ERROR.OK
       End Function

	''' <summary>
	''' Stops at the first group whose CloseAll returns non-zero and returns that code, so groups
	''' later in the collection are not closed.
	''' </summary>
	Public Function CloseAllDevices() As Integer
		Dim DeviceGroup As IDeviceGroup, Ret As Integer

		For Each DeviceGroup In Me
			Ret = DeviceGroup.CloseAll()
			If Ret Then Return Ret
		Next

		Return DEV_ERROR.OK
	End Function

	''' <summary>
	''' Nothing is assigned to the result, so Clear returns 0 whatever the removals reported.
	''' </summary>
	Public Function Clear() As Integer
		Dim Type As DEV_TYPE

		' Every group type is removed, and the result of each removal is ignored.
		For Type = DEV_TYPE.EMULATION To DEV_TYPE.SERIAL
			Me.RemoveDeviceGroup(Type)
		Next
	End Function

	Public Sub Refresh()
		Dim DeviceGroup As IDeviceGroup

		For Each DeviceGroup In Me
			DeviceGroup.Refresh()
		Next
	End Sub

	''' <summary>
	''' Same first-match search as the serial indexer, but through each group's GetDevice lookup by
	''' name.
	''' </summary>
	Public Function GetDevice(ByVal Name As String) As IDevice
		Dim DeviceGroup As IDeviceGroup, Device As IDevice

		For Each DeviceGroup In Me
               Device = DeviceGroup.GetDevice(Name)
               If Not Device Is Nothing Then Return Device
           Next
           Return Nothing
       End Function

       Public Function Execute(ByVal Command As String) As Integer
           Dim Cmd As Command = _CommandManager(Command)

           ' An unknown command name gives COMMAND_NOT_FOUND rather than an exception.
           If Not Cmd Is Nothing Then Return Cmd.Execute(Nothing)
           Return DEV_ERROR.COMMAND_NOT_FOUND
       End Function

       ''' <summary>
       ''' Results is passed on by reference, so the command can fill or replace the caller's array;
       ''' the other overload passes Nothing instead.
       ''' </summary>
       Public Function Execute(ByVal Command As String, ByRef Results As String()) As Integer
           Dim Cmd As Command = _CommandManager(Command)

           If Not Cmd Is Nothing Then Return Cmd.Execute(Results)
           Return DEV_ERROR.COMMAND_NOT_FOUND
       End Function

       ''' <summary>
       ''' GetXMLReader may rewrite FileName to the full path it found, and that path is what the
       ''' private Load uses as its base folder and what _FileName keeps on success. A file that
       ''' cannot be found or opened gives FILE_NOT_FOUND without touching any group.
       ''' </summary>
       Public Function Load(ByVal FileName As String) As Integer
           Dim xmlrd As XmlTextReader

           xmlrd = GetXMLReader(FileName)
           If Not xmlrd Is Nothing Then
               Load = Load(xmlrd, FileName)
               If Load = 0 Then _FileName = FileName
               ' The reader is closed whatever Load returned, including after a malformed-XML
               ' error.
               xmlrd.Close()
               Exit Function
           End If

           If Not xmlrd Is Nothing Then xmlrd.Close()
           Return DEV_ERROR.FILE_NOT_FOUND
       End Function


       ''' <summary>
       ''' ErrorNo must be 0 to 23; any other number throws IndexOutOfRangeException. Slots never
       ''' written hold Nothing until ClearErrorInfo sets them to empty strings.
       ''' </summary>
       Public Function GetErrorInfo(ByVal ErrorNo As Integer) As String
           Return _ErrorInfo(ErrorNo)
       End Function

       Public Sub ClearErrorInfo()
           Dim I As Integer

           For I = 0 To _ErrorInfo.Length - 1
               _ErrorInfo(I) = ""
           Next
       End Sub

       Public Overrides Function ToString() As String
           Return "Device Manager"
       End Function

#Region "Friend Functions"

       ''' <summary>
       ''' Parses configuration held in a string with the same private Load used for files, with
       ''' external resolution turned off on the reader. Only a failure to build the reader gives
       ''' FILE_NOT_FOUND; otherwise Load's code is returned after the XML and string readers are
       ''' closed.
       ''' </summary>
       Friend Function LoadXML(ByVal XML As String, Optional ByVal Append As Boolean = False) As Integer
           Dim XMLRd As XmlTextReader, Str As StringReader, Ret As Integer

           Try
               Str = New System.IO.StringReader(XML)
               XMLRd = New System.Xml.XmlTextReader(Str)
               XMLRd.XmlResolver = Nothing
           Catch ex As Exception
               Return DEV_ERROR.FILE_NOT_FOUND
           End Try
           Ret = Load(XMLRd, Append)

           XMLRd.Close()
           Str.Close()

           Return Ret
       End Function


       ''' <summary>
       ''' Returns the value before the increment, so successive calls give 5700, 5701, 5702 and so
       ''' on, one port per call.
       ''' </summary>
       Friend Function GetNextPort() As Integer
           _LastNetPort += 1
           Return _LastNetPort - 1
       End Function
#End Region

#Region "Private Functions"

       ''' <summary>
       ''' Any runtime error from here on jumps to NotWellFormed and is reported as malformed XML. That
       ''' includes a non-numeric retries value, a missing direction attribute, a duplicate
       ''' definition name, and a reference to a packet definition that has not been read yet. So
       ''' packetdefmanager and packetcolmanager elements must come before the device elements that
       ''' name them.
       ''' </summary>
       Private Function Load(ByVal xmlrd As XmlTextReader, ByVal FileName As String) As Integer
           ' Named entries are kept as XML text so that every device naming an entry loads its own
           ' copy; read-direction definitions go here and all other directions to WritePacketDefs.
           Dim PacketDefs As Hashtable = New Hashtable
           Dim PacketCols As Hashtable = New Hashtable
           Dim xmlrdNew As XmlTextReader
           Dim Device As BaseDevice
           Dim DeviceGroup As IDeviceGroup
           Dim Type As DEV_TYPE
           Dim Ret As Integer
           Dim WritePacketDefs As Hashtable = New Hashtable
           Dim Retries As Integer = 0
           Dim Path As String
           Dim TopFileName As String

           ' Base folder for relative file attributes, passed to GetXMLReader as its second search
           ' location.
           Path = New FileInfo(FileName).DirectoryName
           ' FileName is reassigned by each "file" attribute below. TopFileName keeps the top-level
           ' name for the invalid-element messages.
           TopFileName = FileName

           'if a file is not well formed, we return a special error.
           On Error GoTo NotWellFormed
           With xmlrd
               ' Whitespace nodes are skipped, so layout whitespace between elements never arrives
               ' as a node in the loops below.
               .WhitespaceHandling = WhitespaceHandling.None
               .Normalization = False
               ' Moves onto the root element so its attributes can be read; the root's own name is
               ' not checked.
               .MoveToContent()

               'read logpath
               If Not .GetAttribute("logpath") Is Nothing Then
                   Me._LogPath = .GetAttribute("logpath")
               End If

               .Read()
               'for each element until we find 'devicemanager'
               Do While Not .LocalName.ToLower = "devicemanager" And Not .EOF
                   Select Case .LocalName.ToLower
                       Case "devicegroup"
                           'valid device group element has been found.
                           'we don't process closing devicegroup tags
                           If .IsStartElement Then
                               'get retries value
                               If .GetAttribute("retries") Is Nothing Then
                                   Retries = 0
                               Else
                                   Retries = CInt(.GetAttribute("retries"))
                               End If

                               'add a new devicegroup.
                               Type = CType(.GetAttribute("type"), DEV_TYPE)
                               ' The type attribute is converted to DEV_TYPE as numeric text; a
                               ' non-numeric value throws and ends the load through NotWellFormed.
                               DeviceGroup = Me.AddDeviceGroup(Type)

                               'if we couldn't add because the group already exists, then
                               'just get the existing one
                               If DeviceGroup Is Nothing Then
                                   DeviceGroup = Me.DeviceGroup(Type)
                               Else
                                   ' Only a newly added group is refreshed here; a group that
                                   ' already existed is used as it stands.
                                   DeviceGroup.Refresh()
                               End If

                               .Read()
                               ' Ends at the closing devicegroup tag; inside it only device
                               ' elements and empty-name nodes are accepted, anything else stops
                               ' the whole load with MALFORMED_XML.
                               Do While Not .LocalName.ToLower = "devicegroup"
                                   Select Case .LocalName.ToLower
                                       Case "device"
                                           'if we ask for serial number '*', the settings are applied to every device in the group
                                           If .GetAttribute("serial") = "*" Then
                                               ' With serial "*" only devices already in the group
                                               ' are configured; none are added, and a group with
                                               ' no devices makes the element do nothing.
                                               For Each Device In DeviceGroup
                                                   Ret = Device.LoadXML(xmlrd)
                                                   If Ret Then Return Ret

                                                   If Not .GetAttribute("readpacketdef") Is Nothing Then
                                                       ' The stored text is loaded separately into each
                                                       ' device's own manager, so one named definition is
                                                       ' parsed once per device that uses it.
                                                       Ret = Device.PacketDefManager(DIRECTION.READ).LoadXML(PacketDefs(.GetAttribute("readpacketdef")).XML(), PacketDefs(.GetAttribute("readpacketdef")).FileName, False)
                                                       If Ret Then Return Ret
                                                   End If
                                                   If Not .GetAttribute("writepacketdef") Is Nothing Then
                                                       Ret = Device.PacketDefManager(DIRECTION.WRITE).LoadXML(WritePacketDefs(.GetAttribute("writepacketdef")).XML(), WritePacketDefs(.GetAttribute("writepacketdef")).FileName, False)
                                                       If Ret Then Return Ret
                                                   End If
                                                   If Not .GetAttribute("packetcol") Is Nothing Then
                                                       Ret = Device.PacketColManager.LoadXML(PacketCols(.GetAttribute("packetcol")).XML(), PacketCols(.GetAttribute("packetcol")).FileName, False)
                                                       If Ret Then Return Ret
                                                   End If
                                               Next
                                           Else
                                               ' A named serial is first looked up in the group; if
                                               ' absent, groups that allow it create the device,
                                               ' and other groups are refreshed and searched again
                                               ' up to Retries times.
                                               Device = DeviceGroup(.GetAttribute("serial"))
                                               If Device Is Nothing Then
                                                   If DeviceGroup.AllowAddRemove Then
                                                       Device = DeviceGroup.AddDevice(.GetAttribute("serial")) 'this should not fail
                                                   Else
                                                       'we try once a second, up to the number of retries, to find the device (for remote devices that have not been added to the server)
                                                       For I As Integer = 1 To Retries
                                                           ' Worked case: retries="3" on a group that cannot
                                                           ' add devices waits one second up to three times,
                                                           ' refreshing and looking again after each wait; a
                                                           ' missing or 0 retries value means no wait at all.
                                                           System.Threading.Thread.Sleep(1000)

                                                           DeviceGroup.Refresh()
                                                           Device = DeviceGroup(.GetAttribute("serial"))
                                                           If Not Device Is Nothing Then Exit For
                                                       Next I
                                                   End If
                                               End If

                                               ' A device still not found after the retries is
                                               ' skipped without an error, and loading continues
                                               ' with the next node.
                                               If Not Device Is Nothing Then
                                                   Ret = Device.LoadXML(xmlrd)
                                                   If Ret Then Return Ret

                                                   If Not .GetAttribute("readpacketdef") Is Nothing Then
                                                       Ret = Device.PacketDefManager(DIRECTION.READ).LoadXML(PacketDefs(.GetAttribute("readpacketdef")).XML(), PacketDefs(.GetAttribute("readpacketdef")).FileName, False)
                                                       If Ret Then Return Ret
                                                   End If
                                                   If Not .GetAttribute("writepacketdef") Is Nothing Then
                                                       Ret = Device.PacketDefManager(DIRECTION.WRITE).LoadXML(WritePacketDefs(.GetAttribute("writepacketdef")).XML(), WritePacketDefs(.GetAttribute("writepacketdef")).FileName, False)
                                                       If Ret Then Return Ret
                                                   End If
                                                   If Not .GetAttribute("packetcol") Is Nothing Then
                                                       Ret = Device.PacketColManager.LoadXML(PacketCols(.GetAttribute("packetcol")).XML(), PacketCols(.GetAttribute("packetcol")).FileName, False)
                                                       If Ret Then Return Ret
                                                   End If
                                               End If
                                           End If

                                       Case ""
                                           'nothing
                                       Case Else
                                           _ErrorInfo(DEV_ERROR.MALFORMED_XML) = "An invalid XML element (" & .LocalName.ToLower & ") has been found in the XML file (" & TopFileName & ")."
                                           Return DEV_ERROR.MALFORMED_XML
                                   End Select

                                   .Read()
                               Loop
                           End If
                       Case "packetdefmanager"
                           'valid packetdef manager element has been found.
                           If .IsStartElement Then
                               'if file is defined, load it from there, otherwise, process it inline in the DeviceManager element
                               If Not .GetAttribute("file") Is Nothing Then
                                   ' FileName takes the raw attribute text, which is what
                                   ' ConfigData records and what NotWellFormed reports;
                                   ' GetXMLReader receives a copy of the expression, so its
                                   ' full-path rewrite does not reach FileName.
                                   FileName = .GetAttribute("file")
                                   xmlrdNew = GetXMLReader(.GetAttribute("file"), Path)
                               Else
                                   ' Inline case: the definition is read from the main reader
                                   ' itself, and FileName keeps whatever it last held.
                                   xmlrdNew = xmlrd
                               End If
                               ' A referenced file that cannot be found or opened leaves xmlrdNew
                               ' Nothing, and the element is skipped without an error.
                               If Not xmlrdNew Is Nothing Then
                                   ' direction and name always come from the referencing element
                                   ' on the main reader and are read before ReadOuterXml, which in
                                   ' the inline case moves the reader past this element; a
                                   ' referenced file supplies only the XML.
                                   If .GetAttribute("direction").ToLower = "read" Then
                                       ' Hashtable.Add throws on a repeated name, which ends the
                                       ' load through NotWellFormed.
                                       PacketDefs.Add(.GetAttribute("name"), New ConfigData(xmlrdNew.ReadOuterXml(), FileName))
                                   Else
                                       WritePacketDefs.Add(.GetAttribute("name"), New ConfigData(xmlrdNew.ReadOuterXml(), FileName))
                                   End If
                               End If
                           End If

                       Case "packetcolmanager"
                           'valid packetcolmanager element has been found.
                           If .IsStartElement Then
                               'if file is defined, load it from there, otherwise, process it inline in the DeviceManager element
                               If Not .GetAttribute("file") Is Nothing Then
                                   FileName = .GetAttribute("file")
                                   xmlrdNew = GetXMLReader(.GetAttribute("file"), Path)
                               Else
                                   xmlrdNew = xmlrd
                               End If
                               If Not xmlrdNew Is Nothing Then
                                   ' Same file-or-inline handling as packetdefmanager, with a
                                   ' single table and no direction attribute.
                                   PacketCols.Add(.GetAttribute("name"), New ConfigData(xmlrdNew.ReadOuterXml(), FileName))
                               End If
                           End If

                       Case "commandmanager"
                           'valid commandmanager element has been found.
                           If .IsStartElement Then
                               'if file is defined, load it from there, otherwise, process it inline in the DeviceManager element
                               If Not .GetAttribute("file") Is Nothing Then
                                   FileName = .GetAttribute("file")
                                   xmlrdNew = GetXMLReader(.GetAttribute("file"), Path)
                               Else
                                   xmlrdNew = xmlrd
                               End If
                               If Not xmlrdNew Is Nothing Then
                                   ' Command definitions go straight to the CommandManager rather
                                   ' than being stored by name; a non-zero code from it ends the
                                   ' load at once.
                                   Ret = Me._CommandManager.LoadXML(xmlrdNew.ReadOuterXml(), False)
                                   If Ret Then Return Ret
                               End If
                           End If

                       Case "emulator"
                           'valid emulator element has been found.
                           If .IsStartElement Then
                               FileName = .GetAttribute("file")

                               'if file is defined, load it from there, otherwise, process it inline in the DeviceManager element
                               If Not .GetAttribute("file") Is Nothing Then
                                   xmlrdNew = GetXMLReader(.GetAttribute("file"), Path)
                               Else
                                   xmlrdNew = xmlrd
                               End If
                               If Not xmlrdNew Is Nothing Then
                                   ' Emulator settings likewise go straight to the Emulator, and a
                                   ' non-zero code is returned at once.
                                   Ret = Me._Emulator.LoadXML(xmlrdNew.ReadOuterXml(), False)
                                   If Ret Then Return Ret
                               End If
                           End If

                       Case ""
                           'nothing
                       Case Else
                           _ErrorInfo(DEV_ERROR.MALFORMED_XML) = "An invalid XML element (" & .LocalName.ToLower & ") has been found in the XML file (" & TopFileName & ")."
                           Return DEV_ERROR.MALFORMED_XML
                   End Select

                   ' An inline manager read out whole has already moved the reader past its element.
                   ' A reader opened on a referenced file is closed once it has been read.
                   If Not xmlrdNew Is Nothing And Not xmlrdNew Is xmlrd Then xmlrdNew.Close()
                   ' Clearing xmlrdNew after an inline read matters because cases such as
                   ' devicegroup never assign it; a left-over reference to xmlrd would make them
                   ' skip this Read and keep the loop on the same node.
                   If xmlrdNew Is xmlrd Then xmlrdNew = Nothing Else .Read()
               Loop
           End With

           Return DEV_ERROR.OK

' Reached from any runtime error after On Error GoTo, including errors thrown inside device or
' manager LoadXML calls; FileName here is the last file attribute read, or the top-level name if
' none was.
NotWellFormed:
           _ErrorInfo(DEV_ERROR.MALFORMED_XML) = "The XML (" & FileName & ") is not well formed."
           Return DEV_ERROR.MALFORMED_XML
       End Function
#End Region

#Region "Implementation of Enumerator for Collection"
	Public Function GetEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
		Return New Enumerator(Me)
	End Function
	Public Sub Dispose() Implements System.IDisposable.Dispose

	End Sub

	Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements Collections.ICollection.CopyTo

	End Sub

	''' <summary>
	''' Count and the synchronisation members are all taken from _DeviceGroups.
	''' </summary>
	Public ReadOnly Property Count() As Integer Implements Collections.ICollection.Count
           Get
               Return _DeviceGroups.Count
           End Get
       End Property

	Public ReadOnly Property IsSynchronized() As Boolean Implements Collections.ICollection.IsSynchronized
           Get
               Return _DeviceGroups.IsSynchronized
           End Get
       End Property

	Public ReadOnly Property SyncRoot() As Object Implements Collections.ICollection.SyncRoot
           Get
               Return _DeviceGroups.SyncRoot
           End Get
       End Property
#End Region

#Region "Implementation of ConfigData"
	''' <summary>
	''' Pairs one named entry's XML text with the file name recorded for it, so that text can be
	''' loaded into each device that names the entry later in the same Load.
	''' </summary>
	Private Class ConfigData
		Dim _XML As String, _FileName As String

		ReadOnly Property XML() As String
			Get
				XML = _XML
			End Get
		End Property

		ReadOnly Property FileName() As String
			Get
				FileName = _FileName
			End Get
		End Property

		Public Sub New(ByVal XML As String, ByVal FileName As String)
			_XML = XML
			_FileName = FileName
		End Sub
	End Class
#End Region

End Class
