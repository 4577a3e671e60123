Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace VISA
Public Class DeviceGroup
    Inherits BaseDeviceGroup

#Region " Attributes "

    ''' <summary>
    ''' The VISA Session ID
    ''' </summary>
    Friend _Session As Integer

    'VISA device available for use.
    Private _DriverAvailable As Boolean = False

#End Region
#Region " Public Properties "

    ''' <summary>
    ''' Returns DEV_TYPE.VISA
    ''' </summary>
    <Browsable(False)> _
    Public Overrides ReadOnly Property Type() As DEV_TYPE
        Get
            Return DEV_TYPE.VISA
        End Get
    End Property

    'VISA device available for use.
    <Category("PCRM"), _
    Description("VISA32 Driver available for use.")> _
    Public ReadOnly Property DriverAvailable() As Boolean
        Get
            Return _DriverAvailable
        End Get
    End Property

#End Region
#Region " Constructor "

    ''' <summary>
    ''' Initialises a new instance of the DeviceGroup class.
    ''' </summary>
    ''' <param name="DeviceManager"></param>
    ''' <remarks></remarks>
    Public Sub New(ByRef DeviceManager As DeviceManager)

        MyBase.New(DeviceManager)
        ' Instruments come from the resource search in Refresh, so manual add and remove are
        ' refused.
        pAllowAddRemove = False

        'Check whether the VISA driver is available for use.
        _DriverAvailable = Me.CheckDriverAvailability()

    End Sub

#End Region
#Region " Public Functions "

    Public Overrides Function AddDevice(Optional ByVal Serial As String = "") As IDevice
        Return Nothing
    End Function

    Public Overrides Function RemoveDevice(ByVal Device As IDevice) As Integer
        Return DEV_ERROR.CANNOT_REMOVE_OBJECT_FROM_COLLECTION
    End Function

    ''' <summary>
    ''' Search for all VISA instrument resources and create devices
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Refresh() As Integer

        Dim NewDevice As Device
        Dim MatchCount As Integer
        Dim ListHandle As Integer
        Dim Buffer As IntPtr
        Dim Resource As String
        Dim Result As Integer

        'Disconnect all existing devices
        Do While pDevices.Count > 0
            ' Relies on OnDevice_Removed taking pDevices(0) out of the collection; otherwise the
            ' loop never ends.
            pDevices(0).Close()
            Me.OnDevice_Removed(DirectCast(pDevices(0), IDevice))
        Loop

        'Clear collection
        pDevices.Clear()

        'Check to see if an appropriate driver is loaded.
        If _DriverAvailable Then

            'Search for all instrument resources.
            Buffer = Marshal.AllocCoTaskMem(1024)
            ' "?*INSTR" matches every instrument resource. The first name lands in Buffer,
            ' MatchCount gets the total and ListHandle feeds viFindNext.
            Result = API.viFindRsrc(Me._Session, "?*INSTR", ListHandle, MatchCount, Buffer)

            'Create objects according to the match count.
            If Result = 0 Then

                'Create a class object.
                Resource = Marshal.PtrToStringAnsi(Buffer, 1024) & vbNullChar
                ' Length 1024 copies the whole buffer, so the name is followed by its terminating
                ' null and whatever bytes lie after it.
                NewDevice = New Device(Me, Resource)

                'Notify the Device Manager about the new device.
                Me.OnDevice_Added(NewDevice)

                'Handle additional devices
                Do While Result = 0

                    'Get the next device from the list.
                    Result = API.viFindNext(ListHandle, Buffer)
                    ' The loop ends on the first nonzero status, whether the list is exhausted or
                    ' the call failed.
                    If Result = 0 Then

                        'Create a class object.
                        Resource = Marshal.PtrToStringAnsi(Buffer, 1024) & vbNullChar
                        NewDevice = New Device(Me, Resource)

                        'Notify the Device Manager about the new device.
                        Me.OnDevice_Added(NewDevice)

                    End If
                Loop

                ' The find list is a VISA object of its own.
                API.viClose(ListHandle)
            End If

            ' Freed once after all matches, on both the found and not-found paths.
            Marshal.FreeCoTaskMem(Buffer)

        Else
            ' Existing devices were already closed and removed, so the group is left empty.
            Return DEV_ERROR.DRIVER_NOT_AVAILABLE
        End If

        Return DEV_ERROR.OK

    End Function

#End Region
#Region " Helper Functions "

    Private Function CheckDriverAvailability() As Boolean

        ' An error status from viOpenDefaultRM, or an exception such as a missing VISA library,
        ' marks the driver unavailable.
        Try

            'Attempt to Open the Default Resource Manager.
            If API.viOpenDefaultRM(Me._Session) < 0 Then Return False

            ' The session opened here is the one every Device.Open passes to viOpen.
            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function

#End Region
#Region " Dispose "


    Protected Overloads Overrides Sub Disposing()
        If _DriverAvailable Then API.viClose(Me._Session)
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
End Namespace
