' Reads two kinds of 1-Wire devices through the com.dalsemi library, rebuilds the list of usable
' adapters and ports, and routes sensor requests into shared queues. DS1923 and DS1921 each
' register an unseen address in SensorDictionary, copy the global hub settings onto its Sensor,
' read the device, and pass only changed values to FormatAnalog. Their Boolean result turns True
' when a read or a conversion reports an error. PollPorts probes adapter ports other than the
' configured default, writes the lists it finds to the INI file, and reloads settings with
' InitINIVariables. GetSensorData files each request under a key in sensorQueueCollection or
' OutputQueue for ProcessSensorQueue to drain, and does nothing while PollPorts has gBusySearching
' set.
Option Strict Off
Option Explicit On

Imports System.Timers
Imports xAp
Imports System.IO.Ports

Namespace xapmcs1Wire
Partial Module CommPort

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Reads humidity and temperature from one DS1923 into value slots 0 and 1 of its Sensor.
    ''' Errors inside the With block are checked in-line by Err().Number rather than jumping away.
    ''' Status becomes True on a failed read or a conversion error. An error that reaches
    ''' err_Renamed is only logged, so the result keeps whatever Status held.
    ''' </summary>
    Function DS1923(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
        ' ********************************************************************************
10:     On Error GoTo err_Renamed
        ' ********************************************************************************

        Dim errText As String
20:     Dim Status As Boolean = False

30:     Dim s As Sensor
        ' Generic container from the adapter, cast below to the DS1923-specific container type.
        Dim OWC As com.dalsemi.onewire.container.OneWireContainer
        Dim ds41 As com.dalsemi.onewire.container.OneWireContainer41
        ' Raw device state returned by readDevice; every later convert and get call works on this
        ' array.
        Dim state As Sbyte()
        Dim Humidity As Integer
        Dim Temperature As Single
        ' Copy of the address used as the Calibrate key for both slots.
        Dim address2 As String

        ' make sure the sensor is in the dictionary
        If SensorDictionary.ContainsKey(address) = False Then
            ' add this sensor to the dictionary
            ' A newly seen DS1923 is registered as type 6. Setting FunctionType(0) to 6 below is
            ' what lets the humidity branch run for it.
40:         AddSensor(Adapter.getDeviceContainer(address), address, 6, sPort)

            ' Used only to set the function types on the freshly added entry; the shared Sensor is
            ' then fetched again below as s.
            Dim tsensor As Sensor
50:         tsensor = SensorDictionary.Item(address)
60:         tsensor.FunctionType(0) = 6
70:         tsensor.FunctionType(1) = 0
80:         tsensor = Nothing
        End If

100:    s = SensorDictionary.Item(address)
110:    With s
120:        On Error Resume Next
130:        If Not .HubChannel < 0 Then
140:            .HubChannel = gHubChannel
            End If
160:        .HubDevice = gHubDevice
170:        .Port = sPort
190:        address2 = address
200:        OWC = Adapter.getDeviceContainer(address)
210:        ds41 = OWC   'cast

300:        .OWC = OWC
310:        .Present = ds41.isPresent
            ' Present comes from isPresent just before. When the device is absent nothing is read,
            ' and the function returns with Status still False.
            If .Present Then
220:            state = ds41.readDevice
230:            If Err().Number Then
240:                .Present = False
250:                sFeedback = sFeedback & " " & address & " Not Present / " & Err().Description
260:                Status = True
270:                Err().Clear()
280:                GoTo leave
                End If

                ' get Humidity
320:            If .FunctionType(0) = 6 Then
330:                ds41.doHumidityConvert(state)
340:                Humidity = CShort(ds41.getHumidity(state))
350:                ds41.doTemperatureConvert(state)
360:                Temperature = ds41.getTemperature(state)
370:                If MetricTemp = False Then
380:                    Temperature = (Temperature * 1.8) + 32
                    End If
400:                Humidity = CInt(Calibrate(address2, CStr(Humidity), 0))
410:                If Humidity < 10 Or Humidity > 100 Then Humidity = 100
440:                Temperature = Calibrate(address2, CStr(Temperature), 1)
450:                If .Value(0) <> CStr(Humidity) Then
460:                    If .DataFiltered = False Then
470:                        If CDbl(.Value(0)) - Humidity > CDbl(.Value(0)) * 0.1 Then
480:                            .DataFiltered = True
                        Else
500:                            .Value(0) = CStr(Humidity)
510:                            FormatAnalog(s, 0, .Index * 8, "")
520:                            .DataFiltered = False
                        End If
                    Else
550:                        .Value(0) = CStr(Humidity)
560:                        FormatAnalog(s, 0, .Index * 8, "")
570:                        .DataFiltered = False
                    End If
                End If
600:                If .Value(1) <> CStr(Temperature) Then
610:                    .Value(1) = CStr(Temperature)
620:                    FormatAnalog(s, 1, (.Index * 8) + 1, "")
                End If
            End If

650:            If Err().Number Then
660:                errText = Err().Description & " at " & CStr(Erl())
670:                FormatError(address, errText)
680:                ShowTime(" DS1923(1): ")
710:                Status = True
            End If
730:            On Error GoTo err_Renamed
740:            sFeedback = sFeedback & " Temperature=" & CStr(Temperature) & " Humidity=" & CStr(Humidity) & " Voltage="

750:            If Err().Number Then
760:                FormatError(address, Err().Description & " at " & CStr(Erl()))
770:                ShowTime(" DS1923(2): ")
800:                Status = True
            End If
        End If
    End With

' Shared exit for both normal completion and the not-present jump. References are released here
' and Status becomes the return value.
leave:
830:    s = Nothing : OWC = Nothing : ds41 = Nothing : state = Nothing
860:    DS1923 = Status
870:    Exit Function
' Logs with the VB line label from Erl, then resumes at leave. Status is not changed here.
err_Renamed:
880:    errText = Err().Description & " at " & CStr(Erl())
890:    FormatError(address, errText)
900:    ShowTime(" DS1923(3): ")
930:    Resume leave
    End Function

    ''' <summary>
    ''' Reads one temperature from a DS1921 into value slot 0. It stops the device's mission before
    ''' reading the state, then converts and calibrates the value. A reading of exactly 85 is
    ''' reported in sFeedback but never stored. Only a changed value is passed on, as
    ''' FormatAnalog(s, 0, Index*8); for example, Index 3 gives 24.
    ''' </summary>
    Function DS1921(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
        ' ********************************************************************************
10:     On Error GoTo err_Renamed
        ' ********************************************************************************

        Dim errText As String
20:     Dim Status As Boolean = False

30:     Dim s As Sensor
        Dim OWC As com.dalsemi.onewire.container.OneWireContainer
        ' Specific container for this device family; the assignment below casts the generic
        ' container to it under Option Strict Off.
        Dim ds21 As com.dalsemi.onewire.container.OneWireContainer21
        ' Raw state from readDevice, used by doTemperatureConvert and getTemperature.
        Dim state As Sbyte()
        Dim Temperature As Single

        ' make sure the sensor is in the dictionary
        If SensorDictionary.ContainsKey(address) = False Then
            ' add this sensor to the dictionary
            ' A new DS1921 is registered as type 0. Its only value slot is 0, so FunctionType is
            ' never set here.
40:         AddSensor(Adapter.getDeviceContainer(address), address, 0, sPort)
        End If
60:     s = SensorDictionary.Item(address)
70:     With s
80:         On Error Resume Next
90:         If Not .HubChannel < 0 Then
100:            .HubChannel = gHubChannel
            End If
120:        .HubDevice = gHubDevice
130:        OWC = Adapter.getDeviceContainer(address)
140:        ds21 = OWC   'cast

240:        .OWC = OWC
250:        .Present = ds21.isPresent
            ' Unlike DS1923, Port is only updated further down, once a usable reading is stored.
            If .Present Then
150:            ds21.disableMission()
160:            state = ds21.readDevice
170:            If Err().Number Then
180:                .Present = False
190:                sFeedback = sFeedback & " " & address & " Not Present / " & Err().Description
200:                Status = True
210:                Err().Clear()
220:                GoTo leave
                End If

260:            ds21.doTemperatureConvert(state)
270:            Temperature = ds21.getTemperature(state)
280:            If Err().Number Then
290:                errText = Err().Description & " at " & CStr(Erl())
300:                FormatError(address, errText)
310:                ShowTime(" DS1921(1): ")
340:                Status = True
            End If

360:            On Error GoTo err_Renamed
370:            sFeedback = sFeedback & " Temperature=" & CStr(Temperature)

380:            If Temperature <> 85 Then
390:                If MetricTemp = False Then
400:                    Temperature = (Temperature * 1.8) + 32
                End If
420:                Temperature = Calibrate(address, CStr(Temperature), 0)
430:                .Port = sPort
450:                If .Value(0) <> CStr(Temperature) Then
460:                    .Value(0) = CStr(Temperature)
470:                    FormatAnalog(s, 0, .Index * 8, "")
                End If
            End If
        End If
    End With

' Releases references and returns Status. A reading skipped because it was 85 still returns False.
leave:
510:    s = Nothing : OWC = Nothing : ds21 = Nothing : state = Nothing
540:    DS1921 = Status
550:    Exit Function

' Any error raised after On Error GoTo was restored lands here. It is logged and also makes the
' result True.
err_Renamed:
560:    errText = Err().Description & " at " & CStr(Erl())
570:    FormatError(address, errText)
580:    ShowTime(" DS1921(2): ")
610:    Status = True
620:    Resume leave
    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Rebuilds the DSPort and AdapterType INI lists. Each starts from the defaults in the onewire
    ''' properties, and the name and port of every other enumerated port that opens without error
    ''' are appended. For example, with default port COM1 and adapter {DS9097U}, plus a working COM3
    ''' on the same adapter, the saved values become "&lt;COM1&gt;,COM3" and "DS9097U,DS9097U".
    ''' Errors never stop the scan, because On Error Resume Next covers the whole routine.
    ''' </summary>
    Public Sub PollPorts()

        ' ********************************************************************************
10:     On Error Resume Next
        ' ********************************************************************************

        Dim DefPort As String
        ' Java enumeration of adapter objects; nextElement is called only while hasMoreElements is
        ' True.
        Dim adapters As java.util.Enumeration
        Dim sAdapter As String
        Dim thisPort, thisAdapter As com.dalsemi.onewire.adapter.DSPortAdapter
        Dim ports As java.util.Enumeration
        Dim strPort As String
        ' Declared but not used by the code shown.
        Dim sb As New FastString

        ' Tray state and gBusySearching mark the scan. GetSensorData returns at once while
        ' gBusySearching is True.
        hs.ActivateTray("Searching")
        gBusySearching = True

        'Find the default port from the onewire.properties file which is editable outside the system
        DefPort = UCase(com.dalsemi.onewire.OneWireAccessProvider.getProperty("onewire.port.default"))
30:     If Err().Number Then
40:         DSPort = ""
            ' A failed property read is treated like an unset default, so no port is excluded from
            ' the scan.
            DefPort = ""
50:         Err().Clear()
        Else
            ' The literal <NA> counts as having no default port.
            If DefPort = "<NA>" Then
                DefPort = ""
            End If
        End If

        ' The default port is wrapped in angle brackets before it heads the saved list; an empty
        ' default leaves the list empty.
        Dim defport2 As String
        If DefPort <> "" Then
            defport2 = "<" & DefPort & ">"
        Else
            defport2 = ""
        End If

        'find the default adapter from the onewire.properties   (may still be editable outside the system)
20:     sAdapter = UCase(com.dalsemi.onewire.OneWireAccessProvider.getProperty("onewire.adapter.default"))
31:     If Err().Number Then
41:         DSPort = ""
            sAdapter = ""
51:         Err().Clear()
        Else
            ' The default adapter literal {<NA>} counts as none; any other value keeps its text
            ' until the braces are stripped below.
            If sAdapter = "{<NA>}" Then
                sAdapter = ""
            End If
        End If

        Dim defadapter As String
        If sAdapter <> "" Then
            ' Strips every brace, so {DS9097U} becomes DS9097U.
            defadapter = Replace(Replace(sAdapter, "}", ""), "{", "")
        Else
            defadapter = ""
        End If

        ' With Resume Next active, a failure here leaves adapters as Nothing, and the Is Nothing
        ' test skips the loop.
        adapters = com.dalsemi.onewire.OneWireAccessProvider.enumerateAllAdapters

        Do While Not adapters Is Nothing AndAlso adapters.hasMoreElements
            thisAdapter = adapters.nextElement
            ports = thisAdapter.getPortNames
            Do While Not ports Is Nothing AndAlso ports.hasMoreElements
                ' Port names are compared as returned, while DefPort was upper-cased, so case
                ' decides whether a port is skipped.
                strPort = CStr(ports.nextElement)

                If strPort <> DefPort Then 'ignore the port used to link this program.

                    ' Clears any earlier error so the check after getAdapter reflects only this
                    ' open attempt.
                    Err().Clear()

                    ' Opening the port is the test of whether it is usable; only ports that open
                    ' are added to the lists.
                    thisPort = com.dalsemi.onewire.OneWireAccessProvider.getAdapter(thisAdapter.getAdapterName, strPort)

                    If Err().Number = 0 Then
                        ' Gives the port back right away so later polling can open it.
                        thisPort.freePort()

                        'remove surrounding <> and add commas to separate lists
                        If defadapter <> "" Then defadapter = defadapter & ","
                        ' A comma separates entries only when the list already has one, so the
                        ' list never starts with a comma.
                        If defport2 <> "" Then defport2 = defport2 & ","

                        'add lists:
                        defadapter = defadapter & Replace(Replace(thisAdapter.getAdapterName, "}", ""), "{", "")
                        ' Adapter and port entries are appended in step, so position n in one list
                        ' pairs with position n in the other.
                        defport2 = defport2 & strPort

                    Else
                        ' A port that fails to open is dropped silently and the scan continues.
                        Err().Clear()
                    End If
                End If
            Loop
        Loop

500:    hs.SaveINISetting("ONEWIRE", "DSPort", """" & defport2 & """", "xapmcs1Wire.ini")
501:    hs.SaveINISetting("ONEWIRE", "AdapterType", """" & defadapter & """", "xapmcs1Wire.ini")

        ' Reloads the saved DSPort and AdapterType values into program state after the save.
        InitINIVariables()

        thisAdapter = Nothing : thisPort = Nothing : adapters = Nothing : ports = Nothing

        ' Cleared only after settings are reloaded, so queued requests stay blocked until then.
        gBusySearching = False
        hs.DeActivateTray("Search Complete")

    End Sub

    ''' <summary>
    ''' Sorts one request by its RequestType into shared queues under SyncLock. Input requests use
    ''' key "I"+serial and keep the first one queued. Output requests use "O"+serial and are
    ''' replaced by the newest, or are all appended to OutputQueue in flat topology. A search uses
    ''' "Poll", and a ports request uses "Adapter", or runs PollPorts directly when no adapter is
    ''' known. Input requests only enqueue; the other types then call ProcessSensorQueue. Unknown
    ''' types return without action.
    ''' </summary>
    Public Sub GetSensorData(ByRef oQueue As SensorQueue)

10:     On Error GoTo err_Renamed
        ' ********************************************************************************

        Dim mCommand As Short
        Dim mAddress, mQueue As String

        ' The timer is created once, on the first call where gMaxPollingWait is positive. Its
        ' interval is in milliseconds and it repeats because AutoReset is True.
        If MonitorTimer Is Nothing And gMaxPollingWait > 0 Then

114:        MonitorTimer = New System.Timers.Timer
124:        With MonitorTimer
134:            .Stop()
144:            .Interval = CDbl(gMaxPollingWait)
                .AutoReset = True
                .Start()
            End With

        End If

        ' Requests that arrive during a port scan are dropped, not queued.
        If gBusySearching Then Exit Sub

20:     mCommand = oQueue.RequestType

30:     If mCommand = REQUEST_INPUT Then

            ' With no adapters there is nothing to read, so the request is discarded.
            If AdapterDictionary.Count = 0 Then Exit Sub

40:         Dim mSensor As Sensor = oQueue.Sensor

50:         If mSensor.IgnoreDevice = False Then

                'check the queue to see if this address is already in it
60:             mQueue = "I" & mSensor.serialNumber

                ' A second input request for the same serial is ignored while one is pending, so
                ' each sensor has at most one queued read.
                SyncLock sensorQueueCollection
70:                 If sensorQueueCollection.ContainsKey(mQueue) = False Then
80:                     sensorQueueCollection.Add(mQueue, oQueue)
                    End If
                End SyncLock

100:            StatusASP.ShowTime("GetSensorData " & mSensor.serialNumber & ", Hub=" & mSensor.HubDevice & " " & mSensor.HubChannel)

            End If

140:        mSensor = Nothing

        ElseIf mCommand = REQUEST_SEARCH Then

            ' A search is queued under the single key "Poll", so at most one search is pending at
            ' a time.
            If AdapterDictionary.Count = 0 Then Exit Sub

160:        mQueue = "Poll"

            SyncLock sensorQueueCollection
170:            If sensorQueueCollection.ContainsKey(mQueue) = False Then
180:                sensorQueueCollection.Add(mQueue, oQueue)
                End If
            End SyncLock

            'pull from the queue
190:        ProcessSensorQueue()

        ElseIf mCommand = REQUEST_OUTPUT Then

            If AdapterDictionary.Count = 0 Then Exit Sub

220:        Dim s As Sensor = oQueue.Sensor

230:        If s.IgnoreDevice = False Then

240:            mQueue = "O" & s.serialNumber

                ' In flat topology every output request is kept in arrival order, so several
                ' commands to one sensor all run.
                If gFlatTopology Then
                    'just drop the request into the flat output queue because we don't care about the perishing serial numbers
                    SyncLock OutputQueue
                        OutputQueue.Enqueue(oQueue)
                    End SyncLock

                    StatusASP.ShowTime("GetSensorData1 RequestOutput" & s.serialNumber & "FlatTopology=" & gFlatTopology & ", OutputQueueSize=" & OutputQueue.Count & ", Hub=" & s.HubDevice & " " & s.HubChannel & ", InQueue=" & sensorQueueCollection.ContainsKey(mQueue))

                Else
                    ' Otherwise only the latest output request for a serial survives; an earlier
                    ' pending one is overwritten.
                    SyncLock sensorQueueCollection
                        If sensorQueueCollection.ContainsKey(mQueue) = True Then
241:                        sensorQueueCollection(mQueue) = oQueue
                        Else
247:                        sensorQueueCollection.Add(mQueue, oQueue)
                        End If
                    End SyncLock

                    StatusASP.ShowTime("GetSensorData2 RequestOutput" & s.serialNumber & "FlatTopology=" & gFlatTopology & ", InputtQueueSize=" & sensorQueueCollection.Count & ", Hub=" & s.HubDevice & " " & s.HubChannel & ", InQueue=" & sensorQueueCollection.ContainsKey(mQueue))

                End If

            End If

            'pull from the queue
260:        ProcessSensorQueue()

280:        s = Nothing

        ElseIf mCommand = REQUEST_PORTS Then

            ' With no adapters known, the port scan runs immediately on this thread instead of
            ' going through the queue.
            If AdapterDictionary.Count = 0 Then
                PollPorts()
            Else
300:            mQueue = "Adapter"

                ' InQueue is assumed to test this key, and it keeps the "Adapter" request to a
                ' single entry.
                SyncLock sensorQueueCollection
310:                If InQueue(mQueue) = False Then
320:                    sensorQueueCollection.Add(mQueue, oQueue)
                    End If
                End SyncLock
                'pull from the queue
330:            ProcessSensorQueue()
            End If

        Else
360:        Exit Sub
        End If
' Normal exit. Every branch that does not return early falls through to here.
err_Exit:
380:    Exit Sub
' Logs the failure and resets gGetSensorBusy, so a fault here does not leave that flag set.
err_Renamed:
390:    hsWriteLog("xapmcs1Wire", "GetSensorData")
400:    gGetSensorBusy = False
410:    Resume err_Exit
    End Sub

End Module
End Namespace
