Imports com.dalsemi.onewire.container

Namespace xapmcs1Wire
Partial Module CommPort
    ''' <summary>
    ''' The fast switch cycle, every DS9097SwitchInterval milliseconds when that is above 0.
    ''' </summary>
    Public WithEvents SwitchCycleTimer As System.Timers.Timer

    ''' <summary>
    ''' Polls the switches of every port between the normal polls: presence, DS2405 and DS2408
    ''' through PollDS9097Switches, then the DS2406 through their alarm when AlarmingSwitches is
    ''' set or directly when not, then the wind gust. It waits while a scan or poll holds the bus,
    ''' and holds it itself (gGetSensorBusy): queued reads, outputs and scans wait for it.
    ''' </summary>
    Private Sub SwitchCycleTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.Timers.ElapsedEventArgs) Handles SwitchCycleTimer.Elapsed
        Dim i As Short
        On Error GoTo CatchAll
        SwitchCycleTimer.Enabled = False
        If Not (bStillPolling Or gBusySearching Or gGetSensorBusy) And DSPort <> "" Then
            gGetSensorBusy = True
            For i = 0 To UBound(DSPortArray)
                PollDS9097Switches(DSPortArray(i))
                If AlarmingSwitches Then PollAlarmingDevices(DSPortArray(i)) Else GetSwitchData(DSPortArray(i))
                ComputeWindGust(DSPortArray(i))
            Next i
            gGetSensorBusy = False
            ' What was queued meanwhile is handled now rather than on the next poll.
            ProcessSensorQueue()
        End If
CleanUp:
        SwitchCycleTimer.Enabled = True
        Exit Sub
CatchAll:
        hsWritelog("xapmcs1Wire", "SwitchCycleTimer")
        gGetSensorBusy = False
        Resume CleanUp
    End Sub

    Public Sub PollDS9097Switches(ByRef sPort As String)
        ' poll DS2406  and DS2408 switches on 1-wire net
        Dim AdapterObject As com.dalsemi.onewire.adapter.DSPortAdapter
        Dim sLastKnownAddress As String
        Dim arrHub() As String
        Dim bBranchFailed As Boolean
        Dim iChannel As Short
        Dim oSensor As Sensor
        Dim deviceExists As Boolean
        Dim DeviceFound As Boolean
        Dim oKVP As KeyValuePair(Of String, Sensor)
        Dim MaxDevice, iChannelCount, deviceidx, iFirstChannel As Integer
        Dim HubCount As Short
        Dim oSE As System.Collections.Generic.Dictionary(Of String, Sensor).Enumerator
        '
        On Error GoTo PollDS9097Switches_Err
        '
        hs.ActivateTray("Detect Device Presence")
        ' mark DS2406 and DS2408 un-present
        oSE = SensorDictionary.GetEnumerator
        Do While oSE.MoveNext
            oKVP = oSE.Current
            Dim oSensorKVP As Sensor = oKVP.Value
            With oSensorKVP
                ' Only sensors whose address characters 15–16 are "01" or "81" are reset. Any of
                ' these not found again in this poll stays not present, and the reconcile step
                ' below then turns it off.
                If Mid(.serialNumber, 15, 2) = "01" Or Mid(.serialNumber, 15, 2) = "81" Then
                    ' mark switch as going off
                    .Present = False
                End If
            End With
        Loop
        ' The enumerator is released before the adapter is used and is fetched again for the
        ' reconcile step.
        oSE.Dispose()
        ' If no adapter is returned, nothing is searched. The switches marked not present above
        ' then stay that way until the next successful poll.
        AdapterObject = SetAdapterPort(sPort)
        If Not AdapterObject Is Nothing Then
            ' beginExclusive(True) waits for sole use of the adapter. All searches run inside it,
            ' and exclusive use is released on both the normal path and the error path.
            If AdapterObject.beginExclusive(True) Then
                With AdapterDictionary(sPort)
                    HubCount = .HubDictionary.Count

                    ' With no hubs there is a single outer pass with deviceidx 0. With hubs there
                    ' is one outer pass per hub.
                    If HubCount = 0 Then
                        MaxDevice = 0
                        iChannelCount = 0
                    Else
                        MaxDevice = HubCount - 1
                        iChannelCount = 2
                    End If

                    ' The outer loop indexes ArrHub from 0 to HubCount - 1, so it must hold at
                    ' least that many entries.
                    arrHub = .ArrHub
                End With

                iFirstChannel = -1
                For deviceidx = 0 To MaxDevice
                    ' AndAlso keeps arrHub from being indexed when there are no hubs. With no hubs
                    ' iChannelCount stays 0, so the inner loop runs the trunk pass (-1) alone.
                    If iChannelCount > 0 AndAlso Right(arrHub(deviceidx), 2) = "EF" Then
                        iChannelCount = 4
                    ElseIf iChannelCount > 0 Then
                        iChannelCount = 2
                    End If
                    ' VB evaluates the loop bounds once on entry, so setting iFirstChannel inside the
                    ' loop does not change this range. For a hub address ending in "EF", channels
                    ' -1 to 3 give five passes; for other hubs, -1 to 1 give three.
                    For iChannel = iFirstChannel To iChannelCount - 1
                        gHubChannel = iChannel
                        If iFirstChannel = -1 Then
                            ' first iteration not on hub
                            gHubDevice = ""
                            bBranchFailed = False
                            iFirstChannel = 0
                        Else
                            ' process hub branch
                            gHubDevice = arrHub(deviceidx)
                        End If

                        ' A nonzero Short counts as True here. With no hubs, SelectHubBranch is
                        ' never called and bBranchFailed is never set True, so every pass searches.
                        If HubCount Then
                            ' must put devices on hub channel in alarming state to show up on search
                            '     SearchROM command
                            bBranchFailed = Not SelectHubBranch(sPort, gHubDevice, gHubChannel)
                        End If

                        ' bBranchFailed is True only when SelectHubBranch returned False, so a True
                        ' value means this pass skips every search and the reconcile step.
                        If bBranchFailed = False Then
                            ' skip this hub branch entirely if cannot find hub
                            '-----------------------
                            ' Poll DS2406s first because they require special handling in 1-Wire API
                            '==============================================
                            ' 1) for some reason need to list only family 7 device (DS2406)
                            '        i.e. cannot use targetAllFamilies to search for family 7
                            ' 2) for all other devices in the network you can search for non-alarming or alarming devices
                            If AlarmingSwitches = False Then
                                ' non alarming search
                                '-----------------------
                                'search for all device on any LAN branch
                                AdapterObject.targetAllFamilies()
                                ' Family 1 devices
                                AdapterObject.targetFamily(1)
                                ' create empty list
                                AdapterObject.reset()
                                'set to search for all device on any LAN branch
                                AdapterObject.setSearchAllDevices()
                                ' get first DS2406 address
                                If AdapterObject.findFirstDevice() Then
                                    deviceExists = True
                                    Do While deviceExists
                                        ' add each DS2406 to the list
                                        sLastKnownAddress = AdapterObject.getAddressAsString()
                                        ' Unknown addresses are added first because Item raises an
                                        ' error for a missing key. On Error then sends that error
                                        ' to the handler and the rest of the poll is abandoned.
                                        If SensorDictionary.ContainsKey(sLastKnownAddress) = False Then
                                            AddSensor(AdapterObject.getDeviceContainer(sLastKnownAddress), sLastKnownAddress, FunctionType.Read, sPort)
                                        End If
                                        With SensorDictionary.Item(sLastKnownAddress)
                                            .Present = True
                                        End With
                                        ' try to find the next one
                                        deviceExists = AdapterObject.findNextDevice()
                                    Loop
                                End If
                                ' ensure that hub current state is updated to catch activation and
                                '     deactivation between updates of the search list
                                ' special handling for hub branches because you cant part of the network
                                '     one day and not part of the network next
                                ' Some switches require you update their current state even though they are in the
                                '     search list since they may still be part of the list but off (if not active going off could be missed in the previous test due to alarming)
                                '        you still have to force the update for them
                                ' DS2406 have a timing problem with the state so force an update at start of the next scan
                                '   when update search list to ensure that get all active at one time (prev test)
                                '   and then update their state here to catch any going inactive (off) since the timing problem
                                '       shows up as a transition from ON to OFF in the next scan before the device has time to reset its state
                                oSE = SensorDictionary.GetEnumerator
                                Do While oSE.MoveNext
                                    oKVP = oSE.Current
                                    oSensor = oKVP.Value
                                    With oSensor
                                        ' This filters on the hub device and channel of the
                                        ' current pass, so only switches recorded on the branch
                                        ' just searched are reconciled.
                                        If .HubChannel = gHubChannel And .HubDevice = gHubDevice Then
                                            ' A switch is reported through FormatDiscrete when its
                                            ' state changes. Only channel 0 is reconciled from
                                            ' presence.
                                            If Right(.serialNumber, 2) = "01" Or Right(.serialNumber, 2) = "81" Then
                                                ' fully process all switches on hub branch even if not present
                                                If (.IsOn(0) = True And .Present = False) Then
                                                    '
                                                    ' on hub branch check for any state changes - must cache state because switch state disappears if not active
                                                    ' if switch is no longer present and it is reported as On then it is now off
                                                    .IsOn(0) = False
                                                    .Value(0) = "0"
                                                    xAPModule.FormatDiscrete(oSensor, 0, .Index * 8, "")
                                                ElseIf (.IsOn(0) = False And .Present = True) Then
                                                    ' if switch is now present and it is reported as Off then it is now On
                                                    .IsOn(0) = True
                                                    .Value(0) = "1"
                                                    xAPModule.FormatDiscrete(oSensor, 0, .Index * 8, "")
                                                End If
                                            End If
                                        End If
                                    End With
                                Loop
                                oSE.Dispose()
                                ' DS2405
                                AdapterObject.targetAllFamilies()
                                ' Family 5 devices
                                AdapterObject.targetFamily(5)
                                'create empty list
                                AdapterObject.reset()
                                'set to search for all device on any LAN branch
                                AdapterObject.setSearchAllDevices()
                                ' get first DS2406 address
                                If AdapterObject.findFirstDevice() Then
                                    deviceExists = True
                                    Do While deviceExists
                                        ' add each DS2405 to the list
                                        sLastKnownAddress = AdapterObject.getAddressAsString()
                                        ' force update to ensure all processed as on/off
                                        DS2405(AdapterObject, sLastKnownAddress, sPort)
                                        ' try to find the next one
                                        deviceExists = AdapterObject.findNextDevice()
                                    Loop
                                End If
                            End If  ' non-alarming
                            ' DS2408 (DS9097U-009) device
                            ' ======================
                            ' list only alarming or non-alarming devices
                            AdapterObject.targetAllFamilies()
                            ' Family 18 device (DS2408)
                            AdapterObject.targetFamily(18)
                            ' create empty list
                            AdapterObject.reset()
                            ' get first DS2408 address
                            If AlarmingSwitches Then
                                ' In alarming mode only devices that are alarming are returned,
                                ' and the family 1 and family 5 searches above are skipped
                                ' entirely.
                                AdapterObject.setSearchOnlyAlarmingDevices()
                            Else
                                AdapterObject.setSearchAllDevices()
                            End If
                            DeviceFound = AdapterObject.findFirstDevice()
                            StatusASP.ShowTime("PollDS9097Switches All Alarming=" & AlarmingSwitches & ",Search Found Device=" & DeviceFound)
                            If DeviceFound Then
                                deviceExists = True
                                Do While deviceExists
                                    ' add each DS2408 to the list
                                    sLastKnownAddress = AdapterObject.getAddressAsString()
                                    ' force update to ensure all processed as on/off (transition)
                                    ' The two DS2406 of an AAG barometer are read through AAGBaro on
                                    ' the normal poll, not as switches.
                                    If Not BarometerDictionary.ContainsKey(sLastKnownAddress) Then
                                        DS2406(AdapterObject, sLastKnownAddress, sPort, 0)
                                        DS2406(AdapterObject, sLastKnownAddress, sPort, 1)
                                    End If
                                    ' try to find the next one
                                    deviceExists = AdapterObject.findNextDevice()
                                Loop
                            End If
                            ' DS2408 (DS9097U-E35) device
                            ' ======================
                            '
                            ' list only alarming or non-alarming devices
                            AdapterObject.targetAllFamilies()
                            ' Family 41 device DS2408 ON THE DS2409 MICROLAN COUPLER 
                            AdapterObject.targetFamily(41)
                            ' create empty list
                            AdapterObject.reset()
                            ' get first DS2408 address
                            If AlarmingSwitches Then
                                AdapterObject.setSearchOnlyAlarmingDevices()
                            Else
                                AdapterObject.setSearchAllDevices()
                            End If
                            If AdapterObject.findFirstDevice() Then
                                deviceExists = True
                                Do While deviceExists
                                    ' add each DS2408 to the list
                                    sLastKnownAddress = AdapterObject.getAddressAsString()
                                    ' force update to ensure all processed as on/off (transition)
                                    DS2408(AdapterObject, sLastKnownAddress, sPort)
                                    ' try to find the next one
                                    deviceExists = AdapterObject.findNextDevice()
                                Loop
                            End If
                        End If   ' hub continue
                    Next

                Next
                ' This releases the exclusive use taken above only after every hub and channel has
                ' been searched.
                AdapterObject.endExclusive()
            End If    ' adapter detect
        End If      ' creating object
        ' The error path resumes past this line, so after a failure the tray keeps showing "Detect
        ' Device Presence".
        hs.ActivateTray("Inactive")
' Both the normal and error paths end here, and clearing Err leaves no error state behind for the
' caller.
ExitPollDS9097Switches:
        ' Exit if no error detected
        Err.Clear()
        Exit Sub
PollDS9097Switches_Err:
        StatusASP.ShowTime("PollDS9097Switches: " & Err.Description)
        AdapterObject.endExclusive()
        Resume ExitPollDS9097Switches

    End Sub

End Module
End Namespace
