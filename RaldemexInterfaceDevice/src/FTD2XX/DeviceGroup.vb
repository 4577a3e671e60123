' Keeps the list of devices reachable through the FTD2XX driver. Refresh closes and drops every
' listed device, asks the driver for the count, and builds a Device from each index's serial and
' description. Callers cannot add or remove devices; the list changes only through Refresh or,
' while AutoDetectDevice is on, through WMI plug-and-play events. Driver availability is tested
' once in the constructor, and both Refresh and the creation handler depend on it. A creation
' event opens the device briefly to read its serial and description. A deletion event removes
' devices whose serial matches the end of the device ID.
Imports System.Management
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace FTD2XX

    Public Class DeviceGroup : Inherits BaseDeviceGroup

#Region "Public Properties"
        <Browsable(False)> _
        Public Overrides ReadOnly Property Type() As DEV_TYPE
            Get
                Return DEV_TYPE.FTD2XX
            End Get
        End Property

        <Description("FTD2XX Driver available for use."), Category("FTD2XX")> _
        Public ReadOnly Property DriverAvailable() As Boolean
            Get
                Return _DriverAvailable
            End Get
        End Property

        <Category("FTD2XX"), Description("Use auto detection for USB connected devices.")> _
        Public Property AutoDetectDevice() As Boolean
            Get
                Return _AutoDetectDevice
            End Get
            Set(ByVal value As Boolean)
                ' Acts only on a change, so setting the same value twice does not start a second
                ' pair of watchers.
                If _AutoDetectDevice <> value Then
                    _AutoDetectDevice = value
                    If _AutoDetectDevice Then
                        StartAutoDetect()
                    Else
                        StopAutoDetect()
                    End If
                End If
            End Set
        End Property
#End Region

#Region "Private Variables"
        Private _DriverAvailable As Boolean = False
        Private _AutoDetectDevice As Boolean = False
        Private _MEWCreation As ManagementEventWatcher
        Private _MEWDeletion As ManagementEventWatcher
#End Region

#Region "Public Methods"
        Public Sub New(ByRef DeviceManager As DeviceManager)

            MyBase.New(DeviceManager)
            pAllowAddRemove = False

            _DriverAvailable = CheckDriverAvailability()

        End Sub

        ''' <summary>
        ''' Always returns Nothing, because devices come only from enumeration and plug-and-play
        ''' events.
        ''' </summary>
        Public Overrides Function AddDevice(Optional ByVal Serial As String = "") As IDevice

            Return Nothing

        End Function

        Public Overrides Function RemoveDevice(ByVal Device As IDevice) As Int32

            Return DEV_ERROR.CANNOT_REMOVE_OBJECT_FROM_COLLECTION

        End Function

        Public Overrides Function Refresh() As Int32
            Dim iNumDevices As Int32
            Dim sDescription As String
            Dim dev As Device
            Dim iResult As Int32
            Dim sSerial As New String(" "c, 256)
            Dim i As Int32

            sDescription = New String(" "c, 256)

            ' Each pass closes the first device and raises OnDevice_Removed. The loop ends only
            ' once that handler takes the device out of pDevices.
            Do While pDevices.Count > 0
                pDevices(0).Close()
                OnDevice_Removed(pDevices(0))
            Loop
            pDevices.Clear()

            If _DriverAvailable Then
                ' This is the same call CheckDriverAvailability makes. A non-zero driver code is
                ' returned unchanged, with the list left empty.
                iResult = API.FT_GetNumDevices(iNumDevices, 1, &H80000000)
                If iResult <> 0 Then
                    Return iResult
                End If
            Else
                Return DEV_ERROR.DRIVER_NOT_AVAILABLE
            End If

            For i = 0 To iNumDevices - 1
                ' "Unknown" is 7 characters and 249 spaces bring the buffer to 256. If the driver
                ' writes nothing, the device keeps the serial "Unknown"; a serial it writes ends at
                ' its null, after which the rest of the buffer is left over.
                sSerial = "Unknown" & Space(249)
                sDescription = Space(256)
                ' Both lookups use index i with different flag values. Their results are not
                ' checked, so a failed lookup leaves the placeholder serial or a description that
                ' trims to empty.
                iResult = API.FT_ListDevices(i, sSerial, &H40000001)
                iResult = API.FT_ListDevices(i, sDescription, &H40000002)
                ' Split keeps only the text before the first null. The description instead has its
                ' nulls removed and is trimmed.
                sSerial = sSerial.Split(vbNullChar)(0).Trim
                sDescription = sDescription.Replace(vbNullChar, "").Trim
                dev = New Device(Me, sSerial, sDescription)
                OnDevice_Added(dev)
            Next

            Return 0

        End Function
#End Region

#Region "Private Methods"
        Private Function CheckDriverAvailability() As Boolean
            Dim i As Int32

            Try
                ' The result code is ignored. Only an exception, such as one from a driver library
                ' that cannot be loaded, marks the driver unavailable.
                API.FT_GetNumDevices(i, 1, &H80000000)
                Return True
            Catch ex As Exception
                Return False
            End Try

        End Function

        Private Sub StartAutoDetect()
            Dim os As OperatingSystem = Environment.OSVersion

            ' Watchers are created only on Windows NT platforms. WITHIN 1 makes WMI poll for
            ' plug-and-play entity changes about once a second. EventArrived is raised on a thread
            ' other than the caller's, so the handlers run concurrently with the rest of the
            ' class.
            If os.Platform = PlatformID.Win32NT And os.Version.Major >= 1 Then
                _MEWCreation = New ManagementEventWatcher
                _MEWDeletion = New ManagementEventWatcher
                _MEWCreation.Query = New EventQuery("SELECT * FROM __InstanceCreationEvent WITHIN 1 WHERE TargetInstance ISA 'Win32_PnPEntity'")
                _MEWDeletion.Query = New EventQuery("SELECT * FROM __InstanceDeletionEvent WITHIN 1 WHERE TargetInstance ISA 'Win32_PnPEntity'")
                AddHandler _MEWCreation.EventArrived, AddressOf PnPDeviceAdded
                AddHandler _MEWDeletion.EventArrived, AddressOf PnPDeviceRemoved
                _MEWCreation.Start()
                _MEWDeletion.Start()
            End If

        End Sub

        Private Sub StopAutoDetect()

            ' Stops and disposes both watchers; a later StartAutoDetect creates new ones.
            _MEWCreation.Stop()
            _MEWDeletion.Stop()
            _MEWCreation.Dispose()
            _MEWDeletion.Dispose()

        End Sub

        Private Sub PnPDeviceAdded(ByVal sender As Object, ByVal e As EventArrivedEventArgs)
            Dim sDescription As String
            Dim sDeviceID As String
            Dim dev As Device
            Dim iHandle As Int32
            Dim lID As Long
            Dim mbo As ManagementBaseObject = CType(e.NewEvent("TargetInstance"), ManagementBaseObject)
            sDeviceID = mbo("DeviceID")
            Dim ptrDescription As IntPtr
            Dim ptrSerial As IntPtr
            Dim iResult As Int32
            Dim sSerial As String
            Dim ftType As Device.FT_TYPE

            ' Only device IDs that begin with this prefix are handled. The text after the last
            ' backslash is used as the serial: USB\VID_0403&PID_xxxx\ABC123 gives ABC123.
            If Mid(sDeviceID, 1, 12) = "USB\VID_0403" Then
                ' These unmanaged buffers of 16 and 64 bytes receive the serial and description.
                ' They are freed below whether or not the probe succeeded.
                ptrSerial = Marshal.AllocCoTaskMem(16)
                ptrDescription = Marshal.AllocCoTaskMem(64)
                If _DriverAvailable Then
                    ' The device is opened only long enough to read its info and is closed before
                    ' the Device is built, so the new Device starts closed.
                    iResult = API.FT_OpenEx(Mid(sDeviceID, InStrRev(sDeviceID, "\") + 1), 1, iHandle)
                    If iResult = 0 Then
                        iResult = API.FT_GetDeviceInfo(iHandle, CLng(ftType), lID, ptrSerial, ptrDescription, Nothing)
                        API.FT_Close(iHandle)
                        If iResult = 0 Then
                            sSerial = Marshal.PtrToStringAnsi(ptrSerial)
                            sDescription = Marshal.PtrToStringAnsi(ptrDescription)
                            dev = New Device(Me, sSerial, sDescription)
                            OnDevice_Added(dev)
                        End If
                    End If
                End If
                Marshal.FreeCoTaskMem(ptrSerial)
                Marshal.FreeCoTaskMem(ptrDescription)
            End If

        End Sub

        Private Sub PnPDeviceRemoved(ByVal sender As Object, ByVal e As EventArrivedEventArgs)
            Dim sDeviceID As String
            Dim mbo As ManagementBaseObject = CType(e.NewEvent("TargetInstance"), ManagementBaseObject)
            sDeviceID = mbo("DeviceID")
            Dim dev As Device

            If Mid(sDeviceID, 1, 12) = "USB\VID_0403" Then
                For Each dev In pDevices
                    ' Every device with a matching serial raises OnDevice_Removed.
                    If dev.Serial = Mid(sDeviceID, InStrRev(sDeviceID, "\") + 1) Then OnDevice_Removed(dev)
                Next
            End If

        End Sub
#End Region

#Region "Finalisation Procedures"
        Protected Overrides Sub Disposing()

            ' The watchers exist only while auto detection is on, so they are stopped only in that
            ' case.
            If _AutoDetectDevice Then StopAutoDetect()
            GC.SuppressFinalize(Me)

        End Sub
#End Region

    End Class

End Namespace
