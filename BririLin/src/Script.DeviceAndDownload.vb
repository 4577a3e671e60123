Imports BririLin.[Global]
Imports Raldemex.Interface.Databus.Traffic
Imports Raldemex.Interface.Databus.Traffic.M1553
Imports Raldemex.Interface.Device

Partial Public Class Script
    Inherits System.Windows.Forms.Form

#Region " Variable Declarations "

#End Region

#Region " Preview Handlers "

#Region " Device Handlers "

    ''' <summary>
    ''' Returns Nothing when "No Device" is checked or when no item is checked at all.
    ''' </summary>
    Private Function GetSelectedDevice() As FTD2XX.Device
        For Each itm As MenuItem In mnuFileDevice.MenuItems

            If itm.Checked Then
                If itm.Text = "No Device" Then
                    Return Nothing
                Else
                    Return _DeviceGroup.Device(itm.Text)
                End If
            End If

        Next
    End Function

    Private Sub BuildDeviceMenu()
        Dim mnu As MenuItem
        Dim dev As FTD2XX.Device
        Dim ret As Integer

        ' Refresh the device group list
        _DeviceGroup.Refresh()

        ' Build the device menu
        mnuFileDevice.MenuItems.Clear()
        For Each dev In _DeviceGroup
            mnu = mnuFileDevice.MenuItems.Add(dev.ToString)
            AddHandler mnu.Click, AddressOf mnuFileDevice_Click
            AddHandler dev.PacketDataReceived, AddressOf Device_PacketDataReceived

            ' Load the packet definitions into the devices default packet definition manager (RX and TX)
            ret = dev.PacketDefManager(Raldemex.Interface.Device.DIRECTION.READ).Load(System.Windows.Forms.Application.StartupPath + "\SOAR Packet Read Defs.xml", False)
            ret = dev.PacketDefManager(Raldemex.Interface.Device.DIRECTION.WRITE).Load(System.Windows.Forms.Application.StartupPath + "\SOAR Packet Write Defs.xml", False)
        Next

        ' If no devices were found tell the user
        If mnuFileDevice.MenuItems.Count = 0 Then mnuFileDevice.MenuItems.Add("No Device")

        ' Check the first item on the list
        mnuFileDevice.MenuItems(0).Checked = True

        ' Restore the previously selected device if it is in the list
        For Each mnu In mnuFileDevice.MenuItems
            If mnu.Text = PreferredDevice Then
                mnuFileDevice.MenuItems(0).Checked = False
                mnu.Checked = True
                Exit For
            End If
        Next

        ' Do a device reset if we are connected to a device
        ResetSelectedDevice()

        ' Add a seperator menu item and the refresh menu option
        mnuFileDevice.MenuItems.Add("-")
        mnu = mnuFileDevice.MenuItems.Add("Refresh")
        AddHandler mnu.Click, AddressOf mnuFileDeviceRefresh_Click

        ' Add a seperator menu item and the reset menu option
        mnuFileDevice.MenuItems.Add("-")
        mnu = mnuFileDevice.MenuItems.Add("Reset")
        AddHandler mnu.Click, AddressOf mnuFileDeviceReset_Click
    End Sub

    Private Sub mnuFileDevice_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Unselect all devices
        For Each itm As MenuItem In CType(sender, MenuItem).Parent.MenuItems
            itm.Checked = False
        Next

        ' Select this device
        sender.Checked = True

        ' Reset the selected device (if any)
        ResetSelectedDevice()

    End Sub

    Private Sub ResetSelectedDevice()
        ' Get the selected device
        Dim dev As FTD2XX.Device = GetSelectedDevice()

        ' If we are connected to a device then reset it
        If dev Is Nothing Then Exit Sub
        ' Opens the device on demand, so selecting a device is enough to connect to it.
        If dev.Status <> DEV_STATUS.OPEN Then dev.Open()
        ' The device's "F7" packet, which stops the traffic, is only seen while it is read.
        If Not dev.ReadMonitor Then dev.ReadMonitor = True
        dev.Write(New Byte() {15, 0}, 0)
        Application.DoEvents()
    End Sub

#End Region

#Region " Script Handlers "

    Private Sub Save(ByVal FileName As String)
        Dim FileHandle As IO.FileStream
        Dim StreamHandle As IO.StreamWriter

        ' Save the file
        On Error GoTo CannotSave
        FileHandle = New IO.FileStream(FileName, IO.FileMode.Create)

        StreamHandle = New IO.StreamWriter(FileHandle)
        StreamHandle.Write(txtScript.Text)
        StreamHandle.Close()
        FileHandle.Close()

        ' Set the status bar file name
        stbPreview.Panels(0).Text = FileName

        ' Set the Script Changed flag to False
        _ScriptChanged = False
        ' Without this exit, a successful save would fall through into the error message.
        Exit Sub

CannotSave:
        MsgBox("An error occured writing the script file. The file has not been saved.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Cannot Save")
    End Sub

#End Region

#Region " Traffic Handlers "

    Private Function DownloadTraffic(Optional ByVal Confirmation As Boolean = False) As Boolean
        Dim FullDuplex As Boolean = False

        ' Do we try to detect full duplex traffic? (this is determined by this constant)
        Const DetectFD As Boolean = True

        Dim dev As FTD2XX.Device = GetSelectedDevice()
        Dim Counter As Integer
        Dim bytLoadHigh As Byte
        Dim bytLoadLow As Byte
        Dim bytPeriod As Byte
        Dim bytCycle As Byte
        Dim bytCycleCount As Byte
        ' 256 bytes hold exactly one packet: a four-byte header plus up to 252 data bytes.
        Dim Data(255) As Byte
        Dim CtlByte As Byte = 0
        Dim CurrentIndex As Integer = 0
        _LastByteWasCompressed = False
        Dim bytTraffic(1)() As SIGNAL_STATE

        ' Check the cycle period is not shorter than the defined traffic
        If _TG.CyclePeriod < _TGLength / 1000 Then
            MsgBox("Your specified cycle length of " & _TG.CyclePeriod & "ms is less than the length of your defined traffic (" & _TGLength / 1000 & "ms). Please increase the cycle length before Traffic Generation can begin.", MsgBoxStyle.Exclamation, "Insufficient Cycle Period")
            Return False
        End If

        ' Check that there is an active device
        If dev Is Nothing Then
            MsgBox("No valid device detected!", MsgBoxStyle.Critical, "No Device")
            Return False
        Else

            ' Flash the downloading text
            _Loading = LOADING_OBJECT.TRAFFIC
            picBus.Invalidate()

            ' Check the device is open, if not then open it
            If dev.Status <> DEV_STATUS.OPEN Then dev.Open()

            ' If we are not stopped then stop the traffic generator
            If mnuTrafficStart.Enabled = False Then TrafficStop(False)
            ' Lets the stop complete and the invalidated preview paint the loading text before the
            ' blocking download loop starts.
            Application.DoEvents()

            ' Check that there is valid traffic
            If _TGLength = 0 Then
                MsgBox("There is no valid traffic to download!", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Cannot Download Traffic")
                _Loading = LOADING_OBJECT.NONE
                picBus.Invalidate()
                Return False
            End If

            ' Set the cursor to wait
            Me.Cursor = Cursors.WaitCursor

            ' Do we try to detect full duplex traffic?
            If DetectFD Then
                With _TG
                    For Stream As Integer = 0 To 1
                        For Period As Integer = 0 To _TG.Streams(Stream).Periods.Count - 1

                            ' If any of the traffic greater than or less than .5ms then set full duplex flag and exit
                            If (_TG.Streams(Stream).Periods(Period).Length Mod CDbl(0.5)) > 0.002 Then
                                FullDuplex = True
                                Exit For
                            End If
                        Next

                        ' If we have full duplex then exit
                        If FullDuplex Then Exit For

                    Next

                    ' If we have full duplex and we've ignored some data tell the user so
                    If FullDuplex And _TG.Streams(1).Periods.Count > 1 Then _
                        MsgBox("Please note, due to high resolution of your defined data the traffic generator hardware can only use Bus A." + vbCrLf + _
                        "All traffic on Bus B will be ignored.", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Bus B Traffic Ignored")

                End With

            End If

            ' Reset the traffic generator
            dev.Write(New Byte() {3, 216}, 0)

            ' Force resolution if in high speed mode
            If FullDuplex Then
                ' In full-duplex mode only stream 0 is encoded, at a 0.02083 step. bytTraffic(1)
                ' stays Nothing.
                bytTraffic(0) = _TG.Streams(0).GetStateArray(0.02083)
                ' The array grows to the next multiple of four, for example from 7 to 8.
                If bytTraffic(0).Length Mod 4 <> 0 Then ReDim Preserve bytTraffic(0)(bytTraffic(0).Length + (4 - bytTraffic(0).Length Mod 4) - 1)
            Else
                bytTraffic(0) = _TG.Streams(0).GetStateArray(0.5)
                bytTraffic(1) = _TG.Streams(1).GetStateArray(0.5)
                ' An odd-length state array grows by one element, for example from 7 to 8, so each
                ' stream has an even number of states.
                If bytTraffic(0).Length Mod 2 <> 0 Then ReDim Preserve bytTraffic(0)(bytTraffic(0).Length + (bytTraffic(0).Length Mod 2) - 1)
                If bytTraffic(1).Length Mod 2 <> 0 Then ReDim Preserve bytTraffic(1)(bytTraffic(1).Length + (bytTraffic(1).Length Mod 2) - 1)
            End If

            ' Loop through the TG states until all that is left is the zero state
            Do Until CurrentIndex >= bytTraffic(0).Length

                ' If the control byte is zero then set the load counter and transmit a load command
                If CtlByte = 0 Then

                    ' Set the load counter and send the load command
                    Data(0) = 82
                    ' Addresses start at Counter + 5 because the definition written below goes to
                    ' address 0 with a count of 5, which fills addresses 0 to 4. The first load
                    ' header therefore points at address 5.
                    Data(1) = (Counter + 5) >> 8
                    Data(2) = (Counter + 5) And 255
                    Data(3) = 0
                    ' CtlByte is the index of the last filled byte in Data. After a header it is
                    ' 4, so the first traffic byte lands in Data(4).
                    CtlByte = 4

                Else
                    CtlByte = CtlByte + 1
                End If

                ' If we are in high speed mode then fill the data with full duplex data
                If FullDuplex Then
                    Data(CtlByte) = GetNextHTGByte(bytTraffic, CurrentIndex)
                Else
                    Data(CtlByte) = GetNextBTGByte(bytTraffic, CurrentIndex)
                End If

                ' Increment the counter
                Counter = Counter + 1

                ' If we've run out of packet space then exit
                If (Not FullDuplex And Counter = 63995) Or (FullDuplex And Counter = 1995) Then

                    MsgBox("You have exceeded the maximum traffic download capacity (for " & _
                    IIf(FullDuplex, "HTG Mode", "BTG Mode") & "). Please shorten your traffic definition and try again.", _
                    MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Traffic Capacity Exceeded")
                    Me.Cursor = Cursors.Default
                    _Loading = LOADING_OBJECT.NONE
                    picBus.Invalidate()
                    Exit Function

                End If

                ' Set the data length and write the data
                If CtlByte = 255 Then
                    ' Data(3) holds the payload count, meaning the bytes after the four-byte
                    ' header. A full packet has CtlByte = 255, so it carries 252 bytes.
                    Data(3) = CtlByte - 3
                    dev.Write(Data, 0)
                    CtlByte = 0
                End If

                ' Repeat until we've exhausted the data
            Loop

            ' If the CtlByte = 0 then transmit the last load command
            If CtlByte = 0 Then
                Data(0) = 82
                Data(1) = (Counter + 5) >> 8
                Data(2) = (Counter + 5) And 255
                Data(3) = 0
                CtlByte = 4
            End If

            ' Transmit any unsent data
            Data(3) = CtlByte - 3
            ' Trims the buffer so the final write sends only the header and the filled bytes, not
            ' the full 256.
            ReDim Preserve Data(CtlByte)
            dev.Write(Data, 0)

            ' Set the load count and cycle counter
            bytLoadHigh = _TG.CyclePeriod >> 8
            bytLoadLow = (_TG.CyclePeriod And &HFF)

            ' Set the period count and base
            bytPeriod = (Counter + 5) >> 8
            bytCycle = (Counter + 5) And 255

            ' If we have a cycle count of zero then set the cycle count to 255
            If _TG.CycleCount = 0 Then bytCycleCount = 255 Else bytCycleCount = _TG.CycleCount

            ' Download the definition
            dev.Write(New Byte() {82, 0, 0, 5, bytLoadHigh, bytLoadLow, bytPeriod, bytCycle, bytCycleCount}, 0)

            ' Start the generator
            If FullDuplex Then
                ' The third byte selects the start mode: 3 for full duplex and 1 for the two-bus
                ' encoding.
                dev.Write(New Byte() {240, &H0, 3}, 0)
            Else
                dev.Write(New Byte() {240, &H0, 1}, 0)
            End If

            ' Reset the cursor and return true
            Me.Cursor = Cursors.Default
            If Confirmation Then MsgBox("Traffic has been downloaded successfully!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Download  Complete")
            Application.DoEvents()
            _Loading = LOADING_OBJECT.NONE
            picBus.Invalidate()
            Return True

        End If

    End Function

    ''' <summary>
    ''' The next BTG byte: two 0.5 µs steps of both buses, bits 7-6 bus A and 5-4 bus B for the
    ''' first step, 3-2 and 1-0 for the second. With Compress checked, a run of steps that repeat
    ''' the last pair sent goes as &amp;HC0 Or (count - 1), 3 being no state, for up to 64 steps.
    ''' </summary>
    Private Function GetNextBTGByte(ByVal bytTraffic()() As SIGNAL_STATE, ByRef CurrentIndex As Integer) As Byte
        Dim Count As Integer = 0

        If mnuTrafficCompress.Checked And CurrentIndex > 0 Then
            Do While Count < 64 AndAlso CurrentIndex + Count < bytTraffic(0).Length AndAlso _
                GetState(bytTraffic, 0, CurrentIndex + Count) = _LastStateA AndAlso GetState(bytTraffic, 1, CurrentIndex + Count) = _LastStateB
                Count += 1
            Loop
        End If

        _LastByteWasCompressed = Count > 1
        If _LastByteWasCompressed Then
            CurrentIndex += Count
            Return &HC0 Or (Count - 1)
        End If

        GetNextBTGByte = (GetState(bytTraffic, 0, CurrentIndex) << 6) Or (GetState(bytTraffic, 1, CurrentIndex) << 4) Or _
            (GetState(bytTraffic, 0, CurrentIndex + 1) << 2) Or GetState(bytTraffic, 1, CurrentIndex + 1)
        _LastStateA = GetState(bytTraffic, 0, CurrentIndex + 1)
        _LastStateB = GetState(bytTraffic, 1, CurrentIndex + 1)
        CurrentIndex += 2
    End Function

    ''' <summary>
    ''' The next HTG byte: four steps of bus A, the first in bits 7-6.
    ''' </summary>
    Private Function GetNextHTGByte(ByVal bytTraffic()() As SIGNAL_STATE, ByRef CurrentIndex As Integer) As Byte
        For i As Integer = 0 To 3
            GetNextHTGByte = GetNextHTGByte Or (GetState(bytTraffic, 0, CurrentIndex + i) << (6 - 2 * i))
        Next
        CurrentIndex += 4
    End Function

    ''' <summary>
    ''' A bus's state at a step; idle past the end of its traffic.
    ''' </summary>
    Private Function GetState(ByVal bytTraffic()() As SIGNAL_STATE, ByVal Bus As Integer, ByVal Index As Integer) As Byte
        If bytTraffic(Bus) Is Nothing OrElse Index >= bytTraffic(Bus).Length Then Return SIGNAL_STATE.IDLE
        Return bytTraffic(Bus)(Index)
    End Function

#End Region

#Region " Screen Rendering "

    Private Sub RedrawAll(Optional ByVal Supress As Boolean = False)
        RedrawGrid(True)
        RedrawCentreLine(True)
        RedrawTraffic(True)
        ' Supress lets a caller redraw all layers and invalidate the picture box once later.
        If Not Supress Then picBus.Invalidate()
    End Sub

    Private Function GetCentreLinePos() As Integer
        Dim intCentrePos As Integer

        ' Get the centre position
        intCentrePos = CInt(picBus.Width / 2)

        ' If the position is not even then add one
        If intCentrePos Mod 2 Then Return intCentrePos + 1 Else Return intCentrePos
    End Function

#End Region

#End Region

End Class
