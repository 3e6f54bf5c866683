' Handles 1-Wire bus work for the CommPort module. It polls alarming DS2406 devices, queues output
' commands for relays, text displays and resistors, and switches hub branches so the bus reaches
' the requested branch. It also converts dates to and from second counts written with three
' trailing zeros, measured from a base date adjusted for the time zone. A watchdog restarts the
' process when an adapter goes unused too long. Hardware work is bracketed by beginExclusive and
' endExclusive, and the error handlers in PollAlarmingDevices and SelectHubBranch release that
' claim before leaving. SelectHubBranch caches the last hub and channel on the port's AdapterInfo,
' so repeating the same request touches no hardware.
Option Strict Off
Option Explicit On

Imports System.Timers
Imports com.dalsemi.onewire
Imports com.dalsemi.onewire.adapter
Imports com.dalsemi.onewire.container
Imports com.dalsemi.onewire.utils

Imports System.IO.Ports
Imports System.Threading
Imports HSPI_xapmcs1Wire.Scheduler
Namespace xapmcs1Wire
Partial Module CommPort

    ''' <summary>
    ''' Filled by GetTimeZoneInformation in GetBeginningOfTime, which calls Initialize first so both
    ''' name buffers have 64 bytes to match SizeConst; the bias fields are minutes.
    ''' </summary>
    Private Structure TIME_ZONE_INFORMATION
        Public bias As Integer
        <VBFixedArray(63), Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=64)> Public StandardName() As Byte
        Public StandardDate As SYSTEMTIME
        Public StandardBias As Integer
        <VBFixedArray(63), Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=64)> Public DaylightName() As Byte
        Public DaylightDate As SYSTEMTIME
        Public DaylightBias As Integer

        Public Sub Initialize()
            ReDim StandardName(63)
            ReDim DaylightName(63)
        End Sub
    End Structure

    ''' <summary>
    ''' Eight 16-bit fields embedded twice in the time-zone structure; the code here reads none of
    ''' them.
    ''' </summary>
    Private Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure



    '********************************************************************************************
    'Purpose:	Poll Alarming Devices
    '
    'Returns:	Nothing
    '********************************************************************************************
    Public Sub PollAlarmingDevices(ByRef sPort As String)
10:
        ' Scans every sensor, and for each one on sPort whose channel-0 function is Read and whose
        ' serial ends in "12", asks the adapter whether it is alarming and services both DS2406
        ' channels if so. Any error skips the rest of the scan, logs, and releases the adapter.
        On Error GoTo PROC_ERR
        Dim adapter As DSPortAdapter = Nothing
        Dim Activity As String
        Dim AdapterSet As Boolean
        Dim Address As String
        Dim KeyValue As KeyValuePair(Of String, Sensor)

        hs.ActivateTray("Poll Alarming Devices")
20:
30:
        ' The adapter is fetched lazily on the first matching sensor and then reused; if
        ' SetAdapterPort returns Nothing the flag stays False, so the next matching sensor tries
        ' again.
        AdapterSet = False
40:
50:
60:
        For Each KeyValue In SensorDictionary
            Address = KeyValue.Key
70:
            Dim thisSensor As Sensor = SensorDictionary.Item(Address)
100:
            If sPort = thisSensor.Port Then
110:
                If thisSensor.FunctionType(0) = FunctionType.Read Then
120:
                    ' The alarm query uses the sensor's serial number, which may differ from the
                    ' dictionary key just read.
                    Address = thisSensor.serialNumber
130:
                    If Right(Address, 2) = "12" Then 'Only service the DS2406
140:
                        If Not AdapterSet Then
                            adapter = SetAdapterPort(sPort)
                            AdapterSet = (Not adapter Is Nothing)
160:
                        End If
170:
                        ' Activity is a String, so it holds the text "False" or "True"; with
                        ' Option Strict Off the If below converts it back to Boolean.
                        Activity = False
180:
                        If AdapterSet Then
190:
                            ' The exclusive claim is taken and released per sensor; if it is not
                            ' granted the device is skipped and logged with Activity False.
                            If adapter.beginExclusive(True) Then
200:
                                Activity = adapter.isAlarming(Address)
210:
                                If Activity Then
220:
                                    ' Channel 0 and then channel 1 are both serviced whenever the
                                    ' device reports an alarm, without checking which channel
                                    ' raised it.
                                    DS2406(adapter, Address, sPort, 0)
230:
                                    DS2406(adapter, Address, sPort, 1)
240:
                                End If
                                adapter.endExclusive()
250:
                            End If
260:
                        End If
270:
                        ' Logged for every matching DS2406 on the port, whether or not it alarmed
                        ' or an adapter was found.
                        StatusASP.ShowTime("DS2406 Activity=" & Activity & ",AdapterSet=" & AdapterSet)
300:
                    End If
310:
                End If
320:
            End If
340:
            thisSensor = Nothing
330:
        Next
390:
        hs.DeActivateTray("xapmcs1Wire")
PROC_EXIT:
400:
        Err.Clear()
410:
        Exit Sub

PROC_ERR:
420:
        hsWritelog("xapmcs1Wire", "PollAlarmingDevices: ")
        ' Releases the claim in case the error struck between beginExclusive and endExclusive;
        ' adapter is still Nothing if the failure came before one was obtained.
        If Not adapter Is Nothing Then adapter.endExclusive()
430:
        Resume PROC_EXIT
    End Sub

    ''' <summary>
    ''' Drops the last three characters before converting, so "1234567000" becomes 1234567 seconds
    ''' added to the base date; a string shorter than three characters makes Left raise.
    ''' </summary>
    Private Function UnixTimeToVBDate(ByRef UnixTime As String) As Date


        Dim JustSeconds As Integer = Left(UnixTime, Len(UnixTime) - 3)

        UnixTimeToVBDate = DateAdd(DateInterval.Second, JustSeconds, GetBeginningOfTime())

    End Function

    ''' <summary>
    ''' Inverse of UnixTimeToVBDate: whole seconds from the base date to vbDate, so a date 90
    ''' seconds after the base gives "90000"; parts of a second are lost.
    ''' </summary>
    Private Function VBDateToUnixTime(ByRef vbDate As Date) As String


        Dim JustSeconds As String = DateDiff(DateInterval.Second, GetBeginningOfTime(), vbDate)


        ' Both operands are strings, so + concatenates the zeros rather than adding.
        VBDateToUnixTime = JustSeconds + "000"

    End Function

    ''' <summary>
    ''' Builds the base date from a fixed tick count and moves it back by the Windows time-zone bias
    ''' in minutes, so both conversions work in local time. For Bias 300 and StandardBias 0 in
    ''' standard time the base moves 300 minutes earlier.
    ''' </summary>
    Private Function GetBeginningOfTime() As Date

        Dim timezone As New TIME_ZONE_INFORMATION
        Dim tzType As Integer

        timezone.Initialize()
        ' Results 0, 1 and 2 pick which extra bias is added; any other result matches no Case and
        ' the function returns the default Date.
        tzType = GetTimeZoneInformation(timezone)
        Select Case tzType
            Case 0
                'Daylight savings disabled
                GetBeginningOfTime = DateAdd(DateInterval.Minute, -timezone.Bias, New Date(621355968000000000))
            Case 1
                'Windows normal time at beginning of ticks
                GetBeginningOfTime = DateAdd(DateInterval.Minute, -(timezone.Bias + timezone.StandardBias), New Date(621355968000000000))
            Case 2
                'Daylight savings DST at beggining of ticks
                GetBeginningOfTime = DateAdd(DateInterval.Minute, -(timezone.Bias + timezone.DaylightBias), New Date(621355968000000000))
        End Select
    End Function

    Sub Log_Thermocron(ByRef TableName As String, ByRef timeStamp As Date, ByRef iRate As Short, ByRef DumpArray() As String)
10:
        On Error GoTo PROC_ERR
PROC_EXIT:
20:
        Exit Sub

PROC_ERR:
30:
        hsWritelog("xapmcs1Wire", " Log_Thermocron: ")
40:
        Resume PROC_EXIT
    End Sub

    ''' <summary>
    ''' Wraps the request as a single-try output entry and hands it to GetSensorData. An address
    ''' missing from SensorDictionary raises from the lookup, and with no handler here the exception
    ''' reaches the caller.
    ''' </summary>
    Sub Relay(ByRef address As String, ByRef iChannel As Short, ByRef bValue As Boolean)


        StatusASP.ShowTime("Relay " & address & " Channel " & iChannel & ", Value=" & bValue)

        Dim thisSensorQueue As New SensorQueue
        With thisSensorQueue
            .Sensor = SensorDictionary.Item(address)
            .Channel = iChannel
            .Value = bValue
            .Retry = 1
            .RequestType = RequestType.Output
        End With
        GetSensorData(thisSensorQueue)
        thisSensorQueue = Nothing

    End Sub
    ''' <summary>
    ''' Same shape as Relay, but stores the text unchanged as the value and writes no status line.
    ''' </summary>
    Sub TextDisplay(ByRef address As String, ByRef iChannel As Short, ByRef sValue As String)

        Dim thisSensorQueue As New SensorQueue
        With thisSensorQueue
            .Sensor = SensorDictionary.Item(address)
            .Channel = iChannel
            .Value = sValue
            .Retry = 1
            .RequestType = RequestType.Output
        End With
        GetSensorData(thisSensorQueue)
        thisSensorQueue = Nothing

    End Sub

    ''' <summary>
    ''' Builds the same output entry as TextDisplay; how the string is applied depends on the sensor
    ''' passed to GetSensorData.
    ''' </summary>
    Sub Resistor(ByRef address As String, ByRef iChannel As Short, ByRef sValue As String)
        Dim thisSensorQueue As New SensorQueue
        With thisSensorQueue
            .Sensor = SensorDictionary.Item(address)
            .Channel = iChannel
            .Value = sValue
            .Retry = 1
            .RequestType = RequestType.Output
        End With
        GetSensorData(thisSensorQueue)
        thisSensorQueue = Nothing
    End Sub



    ''' <summary>
    ''' Routes the bus on sPort to one channel of one hub by switching every other hub off and the
    ''' requested one on, reading each hub back to verify. A negative channel clears the hub name,
    ''' so every hub is switched off. Returns True on a cache hit or when every hub verified; the
    ''' new branch is cached only on success.
    ''' </summary>
    Public Function SelectHubBranch( _
                        ByRef sPort As String, _
                        ByRef HubAddress As String, _
                        ByRef Channel As Integer _
                        ) As Boolean

        Dim thisAdapter As DSPortAdapter


        Dim sNum As String
        Dim bSuccess As Boolean
        Dim bResult As Boolean
        Dim bThisDevice As Boolean
        Dim bIndexLatchOk As Boolean
        Dim bOtherLatchOk As Boolean
        Dim lCurrentChannel As Short
        Dim Index As Short
        Dim NewChannel As Short
        Dim iCurrentDevice As Short
        Dim OtherChannel As Short
        Dim oHub As OneWireContainer
        Dim oHubSwitch As OneWireContainer1F
        Dim sHub As String
        Dim bytState() As SByte
        Dim sError As String
        Dim sChannelText As String
        Dim KeyValue As KeyValuePair(Of String, String)
        Dim iActiveChannel As Integer
10:
        On Error GoTo PROC_ERR
20:
        lCurrentChannel = Channel
30:
        sHub = HubAddress
        ' A negative channel is the trunk, whatever hub a trunk device was last read under.
        If lCurrentChannel < 0 Then sHub = ""
        With AdapterDictionary.Item(sPort)
40:
            ' Cache hit: the port already has this hub and channel selected, so no hardware is
            ' touched.
            If .CurrentSelectedBranch = sHub And .CurrentSelectedHubChannel = lCurrentChannel Then
50:
                SelectHubBranch = True
                StatusASP.ShowTime("SelectHubBranch " & HubAddress & ":" & Channel & " Exit1 True")
60:
                Exit Function
70:
            End If
        End With
80:
        If lCurrentChannel >= 0 Then
90:
            If SensorDictionary.ContainsKey(sHub) Then
                'Check for "Special" Functions
100:
                ' When the hub is a known sensor, the requested channel must be configured as a
                ' hub branch, or the request is refused before any hub changes; an unknown hub
                ' address skips this check.
                If Not SensorDictionary.Item(sHub).FunctionType(lCurrentChannel) = DeviceTypes.Hub Then
110:
                    SelectHubBranch = False
                    StatusASP.ShowTime("SelectHubBranch " & HubAddress & ":" & Channel & " Exit2 False")
120:
                    Exit Function
130:
                End If
140:
            End If
150:
        End If
160:
        ' Starts True and is only ever cleared as hubs fail, so one failure fails the whole
        ' selection.
        bSuccess = True
170:
        ' Upper-cased to match the upper-cased serial numbers compared in the loop; this form is
        ' what the cache stores.
        sHub = UCase(sHub)

        'Turn off current hub
190:
        ' From here until the handler is restored inside the coupler branch, errors fall through
        ' to the next statement instead of to PROC_ERR, which includes every HBHub4 call.
        On Error Resume Next
        iCurrentDevice = -1

        ' Every hub on the port is visited, not only the target, because each unselected hub must
        ' have its branches off; iCurrentDevice is the position in HubDictionary, stored when the
        ' target is reached.
        For Each KeyValue In AdapterDictionary.Item(sPort).HubDictionary

            iCurrentDevice = iCurrentDevice + 1
210:
            Dim thisSensor As Sensor = SensorDictionary.Item(KeyValue.Key)
220:
            sNum = UCase(thisSensor.serialNumber)
            ' The adapter is fetched and claimed once per hub and released at the end of each
            ' pass.
            thisAdapter = SetAdapterPort(sPort)
            If Not thisAdapter Is Nothing Then
                If thisAdapter.beginExclusive(True) Then
                    ' Serials ending in "EF" go through HBHub4 and are checked by reading back the
                    ' active channel: the target must report exactly the requested channel, every
                    ' other such hub must report -1.
                    If Right(sNum, 2) = "EF" Then
                        thisSensor.Present = True
                        If sNum = sHub Then

430:
                            AdapterDictionary.Item(sPort).CurrentSelectedHubIndex = iCurrentDevice
440:
                            bThisDevice = True

                            HBHub4.SetChannel(thisAdapter, sNum, lCurrentChannel)
                            StatusASP.ShowTime("SelectHubBranch_HB Set " & sNum & " channel " & lCurrentChannel.ToString())

                            iActiveChannel = HBHub4.ActiveChannel(thisAdapter, sNum)
                            If iActiveChannel <> lCurrentChannel Then
                                hsWritelog("xapmcs1Wire", "Unable to set Hub " & sNum & " to channel " & lCurrentChannel.ToString() & ", active channels are " & xAPModule.ToHex(CShort(iActiveChannel)))
                                bSuccess = False
                            End If
                        Else
                            'clear the channels
                            HBHub4.ClearAllChannels(thisAdapter, sNum)
                            bThisDevice = False
                            StatusASP.ShowTime("SelectHubBranch_HB Clear2 " & sNum)
                            iActiveChannel = HBHub4.ActiveChannel(thisAdapter, sNum)
                            If iActiveChannel <> -1 Then
                                hsWritelog("xapmcs1Wire", "Unable to clear2 Hub " & sNum & ", active channels are " & xAPModule.ToHex(CShort(iActiveChannel)))
                                bSuccess = False
                            End If
                        End If
                    Else
230:
                        ' Other hubs are driven as OneWireContainer1F devices through their latch
                        ' state bytes; the container is also stored on the sensor.
                        oHub = thisAdapter.getDeviceContainer(sNum)
240:
                        oHubSwitch = CType(oHub, OneWireContainer1F)

340:
                        thisSensor.OWC = oHub
350:
                        thisSensor.Present = oHubSwitch.isPresent()

                        If thisSensor.Present Then
250:
                            On Error Resume Next
260:
                            bytState = oHubSwitch.readDevice()
270:
                            If Err.Number <> 0 Then
280:
                                thisSensor.Present = False
290:
                                sFeedback &= " " & sNum & " Not Present / " & Err.Description
300:
                                Err.Clear()
310:
                                ' A failed read releases the adapter and leaves the function with
                                ' its default False, and the remaining hubs are not visited.
                                thisAdapter.endExclusive()
                                GoTo PROC_EXIT
320:
                            End If
330:
                            On Error GoTo PROC_ERR
360:
                            ' Index is the latch verified afterwards: the requested channel for
                            ' the target hub, 0 for every other hub.
                            Index = lCurrentChannel
370:
                            sError = ""

                            ' Handle Special Test
                            If sNum = sHub Then
431:
                                AdapterDictionary.Item(sPort).CurrentSelectedHubIndex = iCurrentDevice
441:
                                bThisDevice = True
450:
                                ' Channel 0 turns latch 0 on and any other channel turns latch 1
                                ' on.
                                If lCurrentChannel = 0 Then
460:
                                    oHubSwitch.setLatchState(0, True, False, bytState)
                                    StatusASP.ShowTime("SelectHubBranch2 SetLatch 0 T,F")
470:
                                Else
480:
                                    oHubSwitch.setLatchState(1, True, False, bytState)
                                    StatusASP.ShowTime("SelectHubBranch3 SetLatch 1 T,F")
490:
                                End If
500:
                            Else
390:
                                Index = 0
400:
                                bThisDevice = False
410:
                                ' A hub that is not the target gets latch 0 turned off.
                                oHubSwitch.setLatchState(0, False, False, bytState)
                                StatusASP.ShowTime("SelectHubBranch1 SetLatch 0 F,F")
530:
                            End If
540:
                            ' Errors from this first write are discarded; the read-back and checks
                            ' below decide whether the hub took the new state.
                            On Error Resume Next
550:
                            oHubSwitch.writeDevice(bytState)
560:
                            Err.Clear()
570:
                            On Error GoTo PROC_ERR
580:
                            bytState = oHubSwitch.readDevice()
590:
                            ' The latch not being targeted: Index 0 gives 1, Index 1 gives 0, and
                            ' it must read off in every case.
                            OtherChannel = (Index + 1) Mod 2
600:
                            ' The target passes only with its Index latch on and the other off;
                            ' any other hub passes only with both latches off.
                            If bThisDevice Then
610:
                                bIndexLatchOk = oHubSwitch.getLatchState(Index, bytState)
620:
                                bOtherLatchOk = (Not oHubSwitch.getLatchState(OtherChannel, bytState))
630:
                            Else
640:
                                bIndexLatchOk = (Not oHubSwitch.getLatchState(Index, bytState))
650:
                                bOtherLatchOk = (Not oHubSwitch.getLatchState(OtherChannel, bytState))
660:
                            End If
670:
                            ' On failure the latch is set and written once more, this time
                            ' capturing a write error, then read and checked again; a second
                            ' failure is logged and fails the selection, but the loop carries on
                            ' with the remaining hubs.
                            If Not (bIndexLatchOk And bOtherLatchOk) Then
680:
                                On Error Resume Next
690:
                                sError = ""
700:
                                If bThisDevice Then
710:
                                    oHubSwitch.setLatchState(Index, True, False, bytState)
                                    StatusASP.ShowTime("SelectHubBranch5 SetLatch " & Index & " T,F")
720:
                                Else
730:
                                    oHubSwitch.setLatchState(Index, False, False, bytState)
                                    StatusASP.ShowTime("SelectHubBranch6 SetLatch " & Index & " F,F")
740:
                                End If
750:
                                oHubSwitch.writeDevice(bytState)
760:
                                If Err.Number <> 0 Then
770:
                                    sError = Err.Description
780:
                                End If
790:
                                Err.Clear()
800:
                                If sError <> "" Then
810:
                                    hsWritelog("xapmcs1Wire", "SelectHubBranch(2) " & sNum & " vs. " & sHub & " Channel " & lCurrentChannel & ", Unable to configure hub due to " & sError)
820:
                                    bSuccess = False
830:
                                End If
840:
                                On Error GoTo PROC_ERR
                                ' Error handling is back on for this read, so a failure here goes
                                ' to PROC_ERR and ends the whole selection.
                                bytState = oHubSwitch.readDevice()
850:
                                If bThisDevice Then
860:
                                    ' This second check reads the state read back from the hub
                                    ' after the retry write.
                                    bIndexLatchOk = oHubSwitch.getLatchState(Index, bytState)
870:
                                    bOtherLatchOk = (Not oHubSwitch.getLatchState(OtherChannel, bytState))
880:
                                Else
890:
                                    bIndexLatchOk = (Not oHubSwitch.getLatchState(Index, bytState))
900:
                                    bOtherLatchOk = (Not oHubSwitch.getLatchState(OtherChannel, bytState))
910:
                                End If
920:
                                If Not (bIndexLatchOk And bOtherLatchOk) Then
930:
                                    If bThisDevice Then
940:
                                        hsWritelog("xapmcs1Wire", "SelectHubBranch unable to set " & sHub & " / channel " & Index & " Channels are " & bIndexLatchOk & "/" & bOtherLatchOk & ",bThisDevice=" & bThisDevice)
950:
                                    Else
960:
                                        hsWritelog("xapmcs1Wire", "SelectHubBranch unable to turn off " & thisAdapter.getAddressAsString & " Channels are " & bIndexLatchOk & "/" & bOtherLatchOk & ",bThisDevice=" & bThisDevice)
970:
                                    End If
980:
                                    bSuccess = False
990:
                                End If
1000:
                            End If
                        Else
                            ' An absent hub that is not the target is simply skipped, while an
                            ' absent target fails the selection and ends the loop after releasing
                            ' the adapter.
                            If sNum = sHub Then
                                bSuccess = False
                                thisAdapter.endExclusive()
                                Exit For
                            End If
                        End If
1010:
                        bytState = Nothing
1020:
                        oHub = Nothing
                        oHubSwitch = Nothing
                    End If
                    thisAdapter.endExclusive()
                End If
            End If
1030:
            thisSensor = Nothing
1040:
        Next
1050:
        ' Only a fully verified selection updates the cache, so after any failure the next call
        ' reconfigures every hub.
        If bSuccess Then
1060:
1070:
            With AdapterDictionary.Item(sPort)
                .CurrentSelectedBranch = sHub
                .CurrentSelectedHubChannel = lCurrentChannel
            End With
1080:
        End If
        StatusASP.ShowTime("SelectHubBranch " & HubAddress & ":" & Channel & " Exit3 " & bSuccess)
1090:
        SelectHubBranch = bSuccess
PROC_EXIT:
1120:
        Exit Function

PROC_ERR:
        ' The debug message names the global gHubDevice and its channel name, not the HubAddress
        ' argument.
        If DebugLog Then
1130:
            If SensorDictionary.ContainsKey(gHubDevice) Then
1140:
                sChannelText = SensorDictionary.Item(gHubDevice).Name(lCurrentChannel)
1150:
            Else
1160:
                sChannelText = ""
1170:
            End If
1180:
            hsWritelog("xapmcs1Wire", "SelectHubBranch " & gHubDevice & " " & lCurrentChannel & "(" & sChannelText & ") - ")
        End If
1240:
        ' Any error that reaches here returns False and leaves the cached branch unchanged.
        SelectHubBranch = False
        If Not thisAdapter Is Nothing Then thisAdapter.endExclusive()
1250:
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Runs on each MonitorTimer elapse. If an adapter has gone unused longer than gMaxPollingWait
    ''' milliseconds, it logs the queue contents and launches RESTART.exe with this process's name.
    ''' It then releases every port's claim, shuts hs down, clears the shared collections, waits 30
    ''' seconds and ends the process.
    ''' </summary>
    Private Sub MonitorTimer_Tick(ByVal sender As Object, ByVal eventArgs As ElapsedEventArgs) Handles MonitorTimer.Elapsed
10:
        Try
            ' With Option Strict Off the Double quotient is rounded into the Integer, so 90500 ms
            ' gives 90.5, which rounds to even as 90 seconds.
            Dim iMaxPollingWaitSecs As Integer = gMaxPollingWait / 1000
            Dim KeyValue As System.Collections.Generic.KeyValuePair(Of String, AdapterInfo)
            For Each KeyValue In AdapterDictionary

                ' Strictly greater: with a 90-second limit, an adapter last used 90 seconds ago
                ' passes and one used 91 seconds ago triggers the restart.
                If DateDiff(DateInterval.Second, KeyValue.Value.DateLastUsed, Now()) > iMaxPollingWaitSecs Then
                    Dim sProcessName As String = Process.GetCurrentProcess().ProcessName 'this one crashed or hung
                    StatusASP.ShowTime("MonitorTimer_Tick QueueSize=" & sensorQueueCollection.Count & ", OutputQueueSize=" & OutputQueue.Count & ", SensorBusy=" & gGetSensorBusy)
                    Dim sQueueText As String = "SensorQueue has "
                    Dim kvTemp1 As KeyValuePair(Of String, SensorQueue)
                    ' Enumeration errors are swallowed here and below, so listing the queues never
                    ' stops the restart that follows.
                    Try
                        For Each kvTemp1 In sensorQueueCollection
                            sQueueText &= kvTemp1.Key & ", "
                        Next
                    Catch ex As Exception
                    End Try
                    sQueueText &= "OutputQueue has "
                    Dim sqTemp1 As SensorQueue
                    Try
                        For Each sqTemp1 In OutputQueue
                            sQueueText &= sqTemp1.Sensor.Name(sqTemp1.Channel) & ", "
                        Next
                    Catch ex As Exception

                    End Try

                    StatusASP.ShowTime(sQueueText)

                    hs.Writelog("xapmcs1Wire", "Attempting to Shutdown and Restart " & sProcessName & " due to adapter not polled within " & gMaxPollingWait.ToString & " ms")
                    Dim i As Integer
                    ' RESTART.exe is looked for in the application directory; if Shell raises, the
                    ' outer Catch logs it and nothing is shut down.
                    i = Shell(IO.Path.Combine(My.Application.Info.DirectoryPath, "RESTART.exe") & " " & sProcessName, AppWinStyle.MinimizedFocus)
930:
                    Dim ThisPort As String
                    ' Each port's claim is released in its own Try so one failing port does not
                    ' stop the others.
                    For Index As Integer = 0 To UBound(DSPortArray, 1) Step 1
                        Try
                            ThisPort = DSPortArray(Index)
60:
                            adapter = SetAdapterPort(ThisPort)
                            If adapter IsNot Nothing Then
                                Try
80:
                                    adapter.endExclusive()
                                Catch ex As Exception
                                End Try
                            End If
                        Catch ex As Exception
                        End Try
950:
                    Next

                    hs.Shutdown()
120:
                    hs = Nothing
                    AdapterDictionary = Nothing
                    SensorDictionary = Nothing
                    BarometerDictionary = Nothing
                    PollDictionary = Nothing
                    sensorQueueCollection = Nothing
                    OutputQueue = Nothing
                    ' End never returns, so only the first stale adapter found on a tick acts.
                    System.Threading.Thread.Sleep(30000)
                    End
                End If
            Next
        Catch ex As Exception
            hsWritelog("xapmcs1Wire", "MonitorTimer")
        End Try

    End Sub
End Module
End Namespace
