' Scans 1-Wire adapters for devices and reads each device it finds according to the device's
' family. GetDS9097Data wraps GetDS9097DataOnce, which gets an adapter from SetAdapterPort and
' searches the trunk and then every channel of every configured hub. Each address it finds goes to
' DoSensorFamily, which calls the family reader and records the hub position through
' SetFoundDevice. GetSwitchData and ComputeWindGust run narrower searches for switch and
' wind-speed sensors on one port. The module-level gHubDevice and gHubChannel carry the branch
' being searched into SetFoundDevice, and bStillPolling keeps two full scans from overlapping,
' with SwitchTimer re-running a scan that was turned away.
Imports com.dalsemi.onewire

Namespace xapmcs1Wire
Partial Module CommPort

    ''' <summary>
    ''' Reads one found device by its family name. The loop makes up to two passes, and the second
    ''' pass runs only when the reader set valid to True on the first. Families whose case does not
    ''' assign valid (DS1923, DS1982, DS1990A, DSOther and the barometer branch of DS2406) leave
    ''' valid False, so they run once. gHubDevice is put back on exit, so a trunk device does not
    ''' change the hub the caller is searching.
    ''' </summary>
    Private Sub DoSensorFamily(ByRef adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef address As String, ByRef sPort As String, ByRef DeviceFamily As String)
        Dim valid As Boolean
        Dim iPass As Short
        ' Saved here and restored at the end, because the trunk case below clears the global so
        ' that SetFoundDevice stores no hub.
        Dim sOpenHub As String = gHubDevice

        hs.ActivateTray(DeviceFamily & ":" & address)
        ' A device on the trunk (negative hub channel) is read through whichever branch is open,
        ' but belongs to no hub.
        If SensorDictionary.ContainsKey(address) AndAlso SensorDictionary(address).HubChannel < 0 Then gHubDevice = ""

        For iPass = 0 To 1

            Select Case DeviceFamily

'   ************ iButtons

                Case "DS1921" 'Maxim Thermocron iButton
                    ' DS1921 sets valid, while DS1921K runs on each pass whatever that result is.
                    valid = DS1921(adapter, address, sPort)
                    DS1921K(adapter, address, sPort)

                Case "DS1922", "DS1923" ' Maxim HumidTemp iButton
                    DS1923(adapter, address, sPort)

                Case "DS1982"  'Dallas 1K Ibutton Memory
                    DS1982(adapter, address, sPort)

                Case "DS1990A"  'ID ibutton
                    DS1990A(adapter, address, sPort)

                Case "DS2423"
                    valid = DS2423(adapter, address, sPort)

'   ************ Programmable Resolution 1-Wire® Digital Thermometer

                Case "DS18B20"
                    valid = DS18B20(adapter, address, sPort)

                Case "DS1822"
                    valid = DS1822(adapter, address, sPort)

                Case "DS1820", "DS1920"
                    valid = DS1920(adapter, address, sPort)

'   ************ 1-Wire Digital Input ID Chip (5 V)

                Case "DS2405" 'ID Chip Output
                    valid = DS2405(adapter, address, sPort)

'   ************ Memory Iutton Containers (Switches and other memory chips)

                Case "DS2406"
                    ' Addresses listed in BarometerDictionary are the two DS2406 parts of an AAG
                    ' barometer rather than switches. A Nothing entry means its container is not
                    ' bound yet. The first such address fills owc1, the second fills owc2 and
                    ' starts BaroInit, and the entry is replaced by the bound container so later
                    ' scans take the Else branch.
                    If BarometerDictionary.ContainsKey(address) Then
                        If BarometerDictionary(address) Is Nothing Then
                            ' A slot counts as taken only when it already holds a
                            ' OneWireContainer12; any other type, including Nothing, is free.
                            If TypeName(AAGBaro.owc1) <> "OneWireContainer12" Then
                                AAGBaro.owc1 = adapter.getDeviceContainer(address)
                                SetFoundDevice(address, AAGBaro.owc1)
                                BarometerDictionary.Remove(address)
                                BarometerDictionary.Add(address, AAGBaro.owc1)
                                ShowTime("DS2406 Barometer(0) " & address)
                            ElseIf TypeName(AAGBaro.owc2) <> "OneWireContainer12" Then
                                AAGBaro.owc2 = adapter.getDeviceContainer(address)
                                SetFoundDevice(address, AAGBaro.owc2)
                                BarometerDictionary.Remove(address)
                                BarometerDictionary.Add(address, AAGBaro.owc2)
                                ShowTime("DS2406 Barometer(1) " & address)
                                AAGBaro.BaroInit()

                            Else
                                hsWritelog("syneTec", "More than two DS2406 devices has been defined as an AAG Barometer")
                            End If
                        Else
                            ShowTime("DS2406 Barometer(2) " & address & " Type1=" & TypeName(AAGBaro.owc1) & ", Type2=" & TypeName(AAGBaro.owc2))
                            SetFoundDevice(address, BarometerDictionary(address))
                            ' A reading is taken only once both slots are bound; with one bound,
                            ' the device is just marked found.
                            If TypeName(AAGBaro.owc1) = "OneWireContainer12" And TypeName(AAGBaro.owc2) = "OneWireContainer12" Then
                                If AAGBaro.readBarometerAAG() Then ComputeBarometerAAG(sPort)
                            End If
                        End If
                    Else
                        ' Both channels are read, and channel 1 is read even if channel 0 fails.
                        ' The device counts as valid when either read succeeds.
                        valid = DS2406(adapter, address, sPort, 0)
                        valid = DS2406(adapter, address, sPort, 1) Or valid
                    End If

                Case "DS2413" 'Dual switch
                    valid = DS2413(adapter, address, sPort, 0)
                    valid = DS2413(adapter, address, sPort, 1) Or valid

                Case "DS2408" 'Octal Switch
                    valid = DS2408(adapter, address, sPort)

                Case "DS2409" ' 1-Wire Net Coupler
                    valid = DS2409(adapter, address, sPort)

                Case "DS2890" 'potentiometer
                    valid = CommPort.DS2890(adapter, address, sPort)

                Case "DS2438" 'Combination of change counters and voltage input
                    valid = DS2438(adapter, address, sPort)

                Case "DS2760"
                    valid = DS2760(adapter, address, sPort)

                Case "DS2450"
                    valid = DS2450(adapter, address, sPort)

                    '   ************ HB-UHC-EF Hub
                Case "HB_EF"
                    ' The scan gives this family name to any address whose last two characters are
                    ' EF.
                    valid = HB_Hub4(adapter, address, sPort)

                    '   ************ Any other 1-Wire device that may be sensitive to Power on Reset
                Case Else
                    DSOther(adapter, address, sPort)
            End Select

            If Not valid Then Exit For
        Next iPass
        gHubDevice = sOpenHub
    End Sub

    ''' <summary>
    ''' Marks a configured sensor as present in the current scan and stores its container and its
    ''' hub position, taken from gHubDevice and gHubChannel. A trunk sensor (negative HubChannel)
    ''' keeps its channel, and DoSensorFamily has already cleared gHubDevice for it, so it is stored
    ''' with no hub. Addresses not in SensorDictionary are ignored.
    ''' </summary>
    Private Sub SetFoundDevice(ByRef address As String, ByRef oOWC As com.dalsemi.onewire.container.OneWireContainer)
        Dim pSensor As Sensor
        On Error GoTo CatchAll

        If SensorDictionary.ContainsKey(address) Then
            pSensor = SensorDictionary.Item(address)
            ' From here, failures on the sensor's properties are skipped so the remaining fields
            ' are still set; only the dictionary lookup above can reach CatchAll.
            On Error Resume Next
            If Not (pSensor.HubChannel < 0) Then pSensor.HubChannel = gHubChannel
            pSensor.HubDevice = gHubDevice
            pSensor.OWC = oOWC
            pSensor.Present = True
            pSensor = Nothing
        End If
CleanUp:
        Exit Sub
CatchAll:
        ShowTime("SetFoundDevice " & address)
        Resume CleanUp

    End Sub 'end of SetFoundDevice

    ''' <summary>
    ''' SaveSensors runs after every call, including one where the scan was turned away because
    ''' another scan was running.
    ''' </summary>
    Public Sub GetDS9097Data(ByRef sPortIn As String)
        gBusySearching = True
        GetDS9097DataOnce(sPortIn)
        gBusySearching = False
        SaveSensors()
    End Sub

    ''' <summary>
    ''' Fires after GetDS9097DataOnce turned a scan away. The timer is disabled first so it acts
    ''' once. If a scan is still running, the timer is enabled again to check after the same
    ''' interval; otherwise a full scan runs on every port in DSPortArray in turn. Nothing happens
    ''' when DSPort is empty.
    ''' </summary>
    Private Sub SwitchTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.Timers.ElapsedEventArgs) Handles SwitchTimer.Elapsed
        Dim sPort As String
        Dim i As Int16
        On Error GoTo CatchAll
        SwitchTimer.Enabled = False
        If DSPort <> "" Then
            If bStillPolling Then
                SwitchTimer.Enabled = True
            Else
                For i = 0 To UBound(DSPortArray)
                    sPort = DSPortArray(i)
                    ShowTime("DS9097 Normal Cycle invoked by SwitchTimer due to prior lockout")
                    GetDS9097Data(sPort)
                Next i
            End If
        End If
CleanUp:
        Exit Sub
CatchAll:
        hsWritelog("syneTec", "SwitchTimer")
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Full scan of one adapter port. Every sensor's Present flag is cleared, then the trunk and
    ''' each hub channel are searched, and each device found is dispatched through DoSensorFamily,
    ''' whose SetFoundDevice call sets Present again. Afterwards, sensors of families 01 and 81 have
    ''' their first discrete updated from Present. If beginExclusive fails, doDS9097NormalCycle is
    ''' set and nothing is searched.
    ''' </summary>
    Public Sub GetDS9097DataOnce(ByRef sPortIn As String)
        Dim SkipBranch As Boolean
        On Error GoTo CatchAll

        Dim adapter As com.dalsemi.onewire.adapter.DSPortAdapter
        Dim dvname As String
        Dim sHubArray() As String
        Dim family As String
        Dim HubChannel As Short
        Dim HubCount As Short
        Dim pSensor As Sensor
        Dim owc As com.dalsemi.onewire.container.OneWireContainer
        Dim present As Boolean
        Dim iFunction As Short
        ' Angle brackets are stripped only for log and echo text; sPortIn itself is what
        ' SetAdapterPort and AdapterDictionary receive.
        Dim sPort As String = Replace(Replace(sPortIn, "<", ""), ">", "")
        Dim iHubChannels As Integer
        Dim LoopMax As Integer
        Dim FirstChannel As Integer
        Dim iHubIndex As Integer

        ShowTime("GetDS9097DataOnce Port=" & sPort & ",bStillPolling=" & CStr(bStillPolling))
        ' A scan already in progress is not interrupted: SwitchTimer runs the scan again once it ends.
        If bStillPolling = True Then
            ' Stop and Start restart the 100 ms wait, so several turned-away calls lead to a
            ' single retry.
            If SwitchTimer Is Nothing Then SwitchTimer = New System.Timers.Timer
            With SwitchTimer
                .Stop()
                .Interval = 100
                .Start()
            End With
        Else
            ' SetAdapterPort also clears bStillPolling, so the flag is set again here only once an
            ' adapter was returned.
            adapter = SetAdapterPort(sPortIn)
            ShowTime("GetDS9097DataOnce Adapter=" & TypeName(adapter))
            If Not adapter Is Nothing Then

                bStillPolling = True

                ShowTime("GetDS9097DataOnce BeginExclusive")
                ' beginExclusive(True) blocks until the adapter is held exclusively; endExclusive
                ' follows after the search, and also in CatchAll.
                If adapter.beginExclusive(True) Then
                    Dim kvp As KeyValuePair(Of String, Sensor)

                    iFunction = 0
                    ' All flags are cleared first so that only devices seen in this scan end up
                    ' present; the branch dispatch test and the 01/81 update below both rely on
                    ' this.
                    For Each kvp In SensorDictionary
                        SensorDictionary.Item(kvp.Key).Present = False
                    Next
                    ' With no hubs the outer loop makes one pass and the inner loop runs channel
                    ' -1 only; with hubs the outer loop covers each entry of ArrHub.
                    With AdapterDictionary.Item(sPortIn)
                        HubCount = .HubDictionary.Count
                        If HubCount = 0 Then
                            LoopMax = 0
                            iHubChannels = 0
                        Else
                            LoopMax = HubCount - 1
                            iHubChannels = 2
                        End If
                        sHubArray = .ArrHub
                    End With
                    ShowTime("GetDS9097DataOnce Hubs=" & CStr(HubCount))
                    ' FirstChannel -1 makes the first inner pass the trunk pass, and it is set to
                    ' 0 after that pass, so the trunk is searched once per scan before the first
                    ' hub's branches. Example with hubs A (address ending EF) and B: channels -1,
                    ' 0, 1, 2, 3 on A, then 0 and 1 on B.
                    FirstChannel = -1
                    For iHubIndex = 0 To LoopMax
                        ' Hubs whose address ends in "EF" get four channels, every other hub gets
                        ' two. With no hubs (iHubChannels 0) only the trunk pass runs.
                        If iHubChannels > 0 AndAlso Right(sHubArray(iHubIndex), 2) = "EF" Then
                            iHubChannels = 4
                        ElseIf iHubChannels > 0 Then
                            iHubChannels = 2
                        End If
                        For HubChannel = FirstChannel To iHubChannels - 1
                            gHubChannel = HubChannel
                            ' On the trunk pass gHubDevice is empty, and when hubs exist
                            ' SelectHubBranch is still called with the empty hub and channel -1.
                            If FirstChannel = -1 Then
                                gHubDevice = ""
                                SkipBranch = False
                                FirstChannel = 0
                            Else
                                gHubDevice = sHubArray(iHubIndex)
                            End If
                            If HubCount <> 0 Then
                                ' A branch that cannot be selected is passed over without a
                                ' search.
                                SkipBranch = Not SelectHubBranch(sPortIn, gHubDevice, gHubChannel)
                            End If
                            ShowTime("GetDS9097DataOnce SkipBranch=" & CStr(SkipBranch))
                            If Not SkipBranch Then
                                adapter.setSearchAllDevices()
                                adapter.targetAllFamilies()
                                ' On hub branches, families &H1F and &HEF are excluded from the
                                ' search, so those devices are found only on the trunk pass.
                                If Not HubChannel < 0 Then
                                    adapter.excludeFamily(&H1F)
                                    adapter.excludeFamily(&HEF) 'exclude the hub 4 devices
                                End If
                                adapter.reset()
                                adapter.setSpeed(0)
                                present = adapter.findFirstDevice()
                                While present
                                    ' From here on, errors in the rest of the procedure are
                                    ' stepped over instead of reaching CatchAll; the Err.Number
                                    ' test below picks up failures of the calls before it.
                                    On Error Resume Next
                                    dvname = adapter.getAddressAsString
                                    ' These devices get no container; each is switched to
                                    ' single-channel mode if it is not already in it.
                                    If Right(dvname, 2) = "EF" Then
                                        family = "HB_EF"
                                        owc = Nothing
                                        If Not HBHub4.InSingleChannelMode(adapter, dvname) Then
                                            HBHub4.SetSingleChannelMode(adapter, dvname)
                                            hsWritelog("syneTec", "Setting Single Channel Mode for Hub " & dvname)
                                        End If
                                    Else
                                        owc = adapter.getDeviceContainer(dvname)
                                        family = GetDeviceFamily(owc.getName)
                                    End If
                                    ShowTime("DS9x9x Port " & sPort & " Device = " & family & " " & dvname)
                                    ' With hubs, the feedback names the hub and channel, which are
                                    ' an empty hub and -1 for trunk devices.
                                    If HubCount > 0 Then
                                        sFeedback = "Port=" & sPort & ":" & gHubDevice & ":" & CStr(gHubChannel) & " Address=" & dvname & " Family=" & family
                                    Else
                                        sFeedback = "Port=" & sPort & " Address=" & dvname & " Family=" & family
                                    End If
                                    ' A device whose address or container lookup failed is still
                                    ' echoed, but it is not dispatched.
                                    ' Trunk devices are seen from every branch too: a device already
                                    ' found in this scan keeps the hub and channel it was found on.
                                    If Err.Number Then
                                        ShowTime("GetDS9097Data  for port " & sPort)
                                        Err.Clear()
                                    ElseIf Not (HubChannel >= 0 AndAlso SensorDictionary.ContainsKey(dvname) AndAlso SensorDictionary(dvname).Present) Then
                                        DoSensorFamily(adapter, dvname, sPort, family)
                                    End If

                                    ' Feedback is echoed, and logged when ShowRawData is set, for
                                    ' every device found, whether it was dispatched or not.
                                    If EchoWindowFrozen() = False Then
                                        Echo("", Now, sFeedback, "")
                                        If ShowRawData Then hsWritelog("syneTec", "DS9x9x Port " & sPort & ": " & sFeedback)
                                    End If

                                    ' A failed search call leaves present False and ends the loop.
                                    present = False
                                    present = adapter.findNextDevice()
                                End While
                            End If
                        Next

                    Next iHubIndex

                    owc = Nothing
                    ' Exclusive use ends before the 01/81 update, which touches only
                    ' SensorDictionary.
                    adapter.endExclusive()
                    For Each kvp In SensorDictionary
                        pSensor = kvp.Value
                        With pSensor
                            'RJ45 contacts as discretes, use device type 13 
                            If Right(.serialNumber, 2) = "01" Or Right(.serialNumber, 2) = "81" Then
                                ' Devices of family 01 or 81 report their presence as their state,
                                ' when that state changes.
                                If .IsOn(0) And Not .Present Then
                                    ' Example: a sensor on at the last scan but not found now gets
                                    ' IsOn False and value "0"; when it is found at the next scan
                                    ' it gets IsOn True and value "1".
                                    .IsOn(0) = False
                                    .value(0) = "0"
                                    FormatDiscrete(pSensor, 0, (.Index * 8), "")
                                ElseIf Not (.IsOn(0)) And (.Present) Then
                                    .IsOn(0) = True
                                    .value(0) = "1"
                                    FormatDiscrete(pSensor, 0, (.Index * 8), "")
                                End If
                            End If
                        End With
                    Next

                Else
                    ' When the adapter cannot be taken exclusively, only this flag is set and no
                    ' search is made.
                    doDS9097NormalCycle = True
                End If
            End If
        End If

        pSensor = Nothing
        ' The tray is cleared on every path except CatchAll, which goes straight to CleanUp.
        hs.DeActivateTray("syneTec")
CleanUp:
        ' CleanUp clears bStillPolling on every exit, including the turned-away path above, so the
        ' next SwitchTimer tick finds no scan running.
        bStillPolling = False
        Err.Clear()
        Exit Sub
CatchAll:
        ShowTime("GetDS9097Data  for port " & sPort)

        owc = Nothing
        adapter.endExclusive()
        Resume CleanUp

    End Sub 'end of GetDS9097DataOnce

    ''' <summary>
    ''' Returns the adapter for a port name, or Nothing. An empty name falls back to DSPort; a name
    ''' containing "&lt;", or still empty, gets the library's default adapter. Any other name must
    ''' be a key of AdapterDictionary. An unknown port or an exception gives Nothing. bStillPolling
    ''' is cleared on every call.
    ''' </summary>
    Public Function SetAdapterPort(ByRef sPort As String) As com.dalsemi.onewire.adapter.DSPortAdapter
        Dim adapter As com.dalsemi.onewire.adapter.DSPortAdapter
        Dim port As String
        Try

            bStillPolling = False

            If sPort = "" Then
                port = DSPort
            Else
                port = sPort
            End If


            If InStr(port, "<") > 0 Or port = "" Then
                'First valid string is the <USB> connection
                adapter = OneWireAccessProvider.getDefaultAdapter
            Else
                If AdapterDictionary.ContainsKey(port) Then
                    If AdapterDictionary(port).Adapter Is Nothing Then
                        ' On first use the entry's Name is passed in braces, with the port as the
                        ' second argument, and the adapter is stored in the entry so later calls
                        ' reuse it.
                        AdapterDictionary(port).Adapter = OneWireAccessProvider.getAdapter("{" & AdapterDictionary(port).Name & "}", port)
                    End If
                    adapter = AdapterDictionary(port).Adapter
                Else
                    adapter = Nothing
                End If
            End If

        Catch ex As Exception
            hsWritelog("syneTec", "SetAdapterPort=" & sPort & ", Err#=" & CStr(Err.Number) & ",Err Desc=" & Err.Description)
            adapter = Nothing
        End Try
        ' AAGBaro and DS2890Write work through the adapter last set up.
        Common.adapter = adapter
        Return adapter

    End Function

    ''' <summary>
    ''' Re-reads switch sensors on one port without a full scan. Sensors are grouped by family code.
    ''' For the first switch sensor of each family, the adapter is taken exclusively and the
    ''' sensor's hub branch is selected if it has one. A search limited to that family then
    ''' dispatches, through DoSensorFamily, the device whose address matches that sensor's serial.
    ''' Later switch sensors of a family already seen start no search.
    ''' </summary>
    Public Sub GetSwitchData(ByRef sPort As String)
        Dim SkipBranch As Boolean
        Dim adapter As com.dalsemi.onewire.adapter.DSPortAdapter
        Dim found As Boolean
        Dim valid As Boolean
        Dim FamilyDictionary As New System.Collections.Generic.Dictionary(Of String, String)
        Dim family As String
        Dim kvp As KeyValuePair(Of String, Sensor)
        On Error GoTo CatchAll
        found = False
        For Each kvp In SensorDictionary
            With kvp.Value
                If .FunctionType(0) = jSwitch And (.Port = sPort) Then
                    ' Mid from position 15 takes characters 15 and 16, the same family code the
                    ' full scan reads with Right(…, 2); FromHex turns it into the number
                    ' targetFamily needs.
                    family = Mid(.serialNumber, 15, 2)
                    If Not FamilyDictionary.ContainsKey(family) Then
                        FamilyDictionary.Add(family, family)

                        adapter = SetAdapterPort(.Port)
                        If Not adapter Is Nothing Then
                            If adapter.beginExclusive(True) Then
                                found = True
                                SkipBranch = False
                                If .HubDevice <> "" Then
                                    gHubDevice = .HubDevice
                                    gHubChannel = .HubChannel
                                    SkipBranch = Not SelectHubBranch(sPort, gHubDevice, gHubChannel)
                                End If
                                If Not SkipBranch Then
                                    ' targetAllFamilies clears the include and exclude filters
                                    ' left by earlier searches before targetFamily narrows this
                                    ' one.
                                    adapter.targetAllFamilies()
                                    adapter.targetFamily(FromHex(family))
                                    adapter.reset()
                                    adapter.setSearchAllDevices()

                                    If adapter.findFirstDevice() Then
                                        valid = True
                                        While valid
                                            ' Only the address equal to the sensor's serial,
                                            ' compared without regard to case, is dispatched;
                                            ' other devices of the family are passed over.
                                            If LCase(adapter.getAddressAsString()) = LCase(.serialNumber) Then
                                                DoSensorFamily(adapter, adapter.getAddressAsString(), .Port, GetDeviceFamily(adapter.getDeviceContainer(.serialNumber).getName))
                                            End If
                                            valid = adapter.findNextDevice()
                                        End While

                                    End If
                                End If

                                ' Exclusive use is released after each family's search, so each
                                ' search takes and frees the adapter on its own.
                                adapter.endExclusive()

                            End If
                        End If
                    End If
                End If
            End With
        Next
        FamilyDictionary = Nothing
CleanUp:
        Exit Sub
CatchAll:
        ShowTime("GetSwitchData")
        adapter.endExclusive()
        Resume CleanUp

    End Sub

    ''' <summary>
    ''' Reads the wind-speed sensors on one port again outside the full scan. Unlike GetSwitchData
    ''' there is no grouping, so each matching sensor takes the adapter and selects its hub branch
    ''' if it has one. A search of family &amp;H1D then finds the device whose address matches the
    ''' sensor's serial, and that device is read through DS2423.
    ''' </summary>
    Public Sub ComputeWindGust(ByRef sPort As String)
        Dim SkipBranch As Boolean
        Dim adapter As com.dalsemi.onewire.adapter.DSPortAdapter
        Dim found As Boolean
        Dim valid As Boolean
        Dim kvp As KeyValuePair(Of String, Sensor)
        On Error GoTo CatchAll
        found = False
        For Each kvp In SensorDictionary
            With kvp.Value
                'Second index=0 required for a device that may be configured in multiple places.
                If .FunctionType(0) = jWindSpeed And (.Port = sPort) Then
                    adapter = SetAdapterPort(.Port)
                    If Not adapter Is Nothing Then
                        If adapter.beginExclusive(True) Then
                            found = True
                            SkipBranch = False
                            If .HubDevice <> "" Then
                                gHubDevice = .HubDevice
                                gHubChannel = .HubChannel
                                SkipBranch = Not SelectHubBranch(sPort, gHubDevice, gHubChannel)
                            End If
                            If Not SkipBranch Then
                                adapter.targetAllFamilies()
                                adapter.targetFamily(&H1D)
                                adapter.reset()
                                adapter.setSearchAllDevices()
                                If adapter.findFirstDevice() Then
                                    valid = True
                                    While valid
                                        If LCase(adapter.getAddressAsString()) = LCase(.serialNumber) Then
                                            ' DS2423 is called directly, and its result is not
                                            ' used.
                                            DS2423(adapter, adapter.getAddressAsString(), .Port)
                                        End If
                                        valid = adapter.findNextDevice()
                                    End While

                                End If
                            End If

                            adapter.endExclusive()
                        End If
                    End If
                End If
            End With
        Next
CleanUp:
        Exit Sub
CatchAll:
        ShowTime("ComputeGust")
        ' The adapter is released only if one had been obtained before the error.
        If Not adapter Is Nothing Then adapter.endExclusive()
        Resume CleanUp

    End Sub

End Module
End Namespace
