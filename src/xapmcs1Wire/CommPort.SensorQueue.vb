' Drains pending 1-Wire requests, each keyed by device address, and carries each out as a sensor
' read, an output command, a port search or a port poll. ProcessSensorQueue copies the queued
' addresses into an array. For each adapter it then walks that array, handling devices whose hub
' branch matches the current hub and channel and stepping to the next branch when none match. A
' shared busy flag stops overlapping calls from running the read pass. Queued outputs go out at
' once when no reads are waiting. Small helpers map library device names to family codes, count
' hub branches and test queue membership.
Imports System.Threading
Imports System.Reflection
Imports System.IO.Ports
Imports com.dalsemi.onewire.adapter

Namespace xapmcs1Wire
Partial Module CommPort


    ''' <summary>
    ''' Handled requests are removed from sensorQueueCollection, and unhandled ones stay queued for
    ''' a later call. Any runtime error jumps to PROC_ERR, which logs the hub search state, releases
    ''' the busy flag if this call set it, ends the port lock and exits.
    ''' </summary>
    Public Sub ProcessSensorQueue()
        On Error GoTo PROC_ERR
        Dim objPort As DSPortAdapter
        Dim sDeviceList() As String
        Dim sHubArray() As String
        Dim bQueueEmpty As Boolean
        Dim bDoOnce As Boolean
        Dim bSkipSensor As Boolean
        Dim sPortAddress As String
        Dim iHubIndex As Short
        Dim iHubLoopCount As Short
        Dim iInnerLoop As Integer
        Dim iHubChannels As Integer
        Dim bNoHubDevice As Boolean
        Dim iHubAttempts As Short
        Dim bDoNow As Boolean
        Dim iCount As Short
        Dim iRequestType As Short
        Dim oSensorQueue As SensorQueue
        Dim sFamilyCode As String
        Dim sSerialNumber As String
        Dim sAddress As String
        Dim iPort As Short
        Dim bBranchOpened As Boolean
        Dim bBusySet As Boolean
        Dim oKeys As Dictionary(Of String, SensorQueue).KeyCollection
        StatusASP.ShowTime("ProcessSensorQueue Synclock QueueSize=" & sensorQueueCollection.Count & ", OutputQueueSize=" & OutputQueue.Count & ", SensorBusy=" & gGetSensorBusy)

        ' Only the count is read under the lock. The lock is released before acting, so the
        ' collection can change before the next step.
        SyncLock (sensorQueueCollection)
            bQueueEmpty = (sensorQueueCollection.Count = 0)
        End SyncLock
        ' This output-only path never sets gGetSensorBusy, so it can run while another call is
        ' reading sensors.
        If bQueueEmpty Then
            SyncLock (OutputQueue)
                bQueueEmpty = (OutputQueue.Count = 0)
            End SyncLock
            If bQueueEmpty Then GoTo PROC_EXIT
            ' The count is tested outside the lock and tested again inside it, because another
            ' thread may empty the queue between the two checks.
            Do While OutputQueue.Count > 0
                SyncLock (OutputQueue)
                    If OutputQueue.Count = 0 Then Exit Do
                    oSensorQueue = OutputQueue.Dequeue
                End SyncLock
                With oSensorQueue
                    Call OneWireOutput(.Sensor, .Value, .Channel, 1)
                End With
            Loop
            GoTo PROC_EXIT
        End If

        ' A second caller returns at once instead of waiting. bBusySet records that this call owns
        ' the flag, so the error handler clears the flag only in that case.
        If gGetSensorBusy Then GoTo PROC_EXIT
        gGetSensorBusy = True
        bBusySet = True

        ' The keys are copied into an array so the loops below can run while other threads add or
        ' remove entries. If the collection emptied after the first check, ReDim with -1 gives an
        ' empty array and the inner loop never runs.
        SyncLock (sensorQueueCollection)
            oKeys = sensorQueueCollection.Keys
            ReDim sDeviceList(oKeys.Count - 1)
            oKeys.CopyTo(sDeviceList, 0)
        End SyncLock

        StatusASP.ShowTime("EndSynclock")

        ' sDeviceList is shared across adapters. Devices handled under one adapter are gone for
        ' the next, and leftovers carry over.
        For Each oAdapterKeyValue As KeyValuePair(Of String, AdapterInfo) In AdapterDictionary
            With oAdapterKeyValue.Value
                ' The adapter's saved hub selection is loaded into the globals gHubDevice and
                ' gHubChannel, which decide which devices match and which branch SelectHubBranch
                ' opens.
                iHubLoopCount = CShort(.HubDictionary.Count)
                iHubIndex = .CurrentSelectedHubIndex
                gHubDevice = .CurrentSelectedBranch
                gHubChannel = .CurrentSelectedHubChannel
                sHubArray = .ArrHub
                iCount = .TotalHubBranches
            End With
            bNoHubDevice = False
            bDoOnce = True
            iHubAttempts = 0
            ' If the search starts mid-hub, the first wrap back to channel 0 stays on the same
            ' hub. For example, starting on channel 1 of a 2-channel hub, the next advance gives
            ' channel 0 without moving iHubIndex, so that channel is still visited.
            bBranchOpened = (gHubChannel = 0)
            ' iHubAttempts counts hub advances since the last handled device and is reset whenever
            ' one is handled. With hubs present, a pass ends after more than TotalHubBranches
            ' advances without a match. With no hubs this limit is ignored and the loop ends once
            ' a full pass handles nothing.
            Do While bDoOnce And sDeviceList IsNot Nothing And (iHubAttempts <= iCount Or iHubLoopCount = 0)
                bDoOnce = False
                ' The walk runs from the top index down. Handling any device sets bDoOnce and
                ' leads to the Exit For below, so each pass handles at most one device and the
                ' next pass restarts at the new top.
                For iInnerLoop = UBound(sDeviceList) To 0 Step -1
                    StatusASP.ShowTime("InnerProcessing Sensor=" & CStr(iInnerLoop) & ":" & sDeviceList(iInnerLoop) & " FlatTopology=" & CStr(gFlatTopology) & ", OutputQueueSize=" & OutputQueue.Count & " InputQueueSize=" & sensorQueueCollection.Count)

                    ' Output commands don't use hubs, so do the output first
                    If gFlatTopology Then
                        Do While OutputQueue.Count > 0
                            SyncLock (OutputQueue)
                                If OutputQueue.Count = 0 Then Exit Do
                                oSensorQueue = OutputQueue.Dequeue
                            End SyncLock
                            With oSensorQueue
                                Call OneWireOutput(.Sensor, .Value, .Channel, 1)
                            End With
                        Loop
                    End If

                    sAddress = sDeviceList(iInnerLoop)

                    If sAddress Is Nothing Then Continue For

                    ' Another thread may have removed this address since the copy was made. Such
                    ' an address is skipped but stays in the array.
                    SyncLock (sensorQueueCollection)
                        If sensorQueueCollection.ContainsKey(sAddress) Then
                            oSensorQueue = sensorQueueCollection.Item(sAddress)
                        Else
                            oSensorQueue = Nothing
                        End If
                    End SyncLock

                    If oSensorQueue Is Nothing Then Continue For

                    iRequestType = oSensorQueue.RequestType
                    If iHubLoopCount = 0 Then
                        ' If we have no hubs we don't need bother at all about selecting or deselecting hubs
                        bDoNow = True
                    Else
                        ' Search and port-poll requests do not depend on a hub branch, so they
                        ' always run now.
                        If (iRequestType = REQUEST_INPUT) Or (iRequestType = REQUEST_OUTPUT) Then
                            ' Find out which hub this device sits on
                            With oSensorQueue.Sensor
                                ' bNoHubDevice forces bDoNow, so it is always cleared in the same
                                ' iteration once the request is handled.
                                If .HubDevice = "" Then bNoHubDevice = True

                                ' Check whether we have a hardcoded hub device reference
                                If (gHubDevice = .HubDevice And gHubChannel = .HubChannel) Or .HubChannel < 0 Or bNoHubDevice Then
                                    bDoNow = True
                                Else
                                    bDoNow = False
                                End If
                                StatusASP.ShowTime("ProcessSensorQueue(1) " & .serialNumber & ", DoNow=" & CStr(bDoNow) & ", Hub=" & .HubDevice & " " & .HubChannel & ",SelectedHub=" & gHubDevice & " " & gHubChannel & ", HubMod=" & iHubLoopCount)
                            End With
                        Else
                            bDoNow = True
                        End If
                    End If

                    StatusASP.ShowTime("ProcessSensorQueue DoSensor=" & CStr(bDoNow) & ", DirectionType=" & iRequestType & ", Synclock SensorQueuCollection")
                    If bDoNow Then

                        ' This is a swap-with-last removal. For example, [A,B,C] with B handled at
                        ' index 1 becomes [A,C]. When the handled device is already at the top, it
                        ' is copied onto itself.
                        sDeviceList(iInnerLoop) = sDeviceList(UBound(sDeviceList))

                        SyncLock (sensorQueueCollection)
                            ' Remove this sensor from the collection, we've dealt with it
                            sensorQueueCollection.Remove(sAddress)
                        End SyncLock

                        ' Removing the last remaining address sets the array to Nothing. That ends
                        ' the Do loop and skips the leftover handling below.
                        If UBound(sDeviceList) > 0 Then
                            ReDim Preserve sDeviceList(UBound(sDeviceList) - 1)
                        Else
                            sDeviceList = Nothing
                        End If

                        StatusASP.ShowTime("End Synclock Sensor " & iInnerLoop)
                        bDoOnce = True
                        ' Resetting the count means the hub search limit counts only misses since
                        ' the last handled device.
                        iHubAttempts = 0

                        iRequestType = oSensorQueue.RequestType

                        If iRequestType = REQUEST_INPUT Then

                            ' Do a sensor here
                            sPortAddress = oSensorQueue.Sensor.Port
                            objPort = SetAdapterPort(sPortAddress)
                            If Not objPort Is Nothing Then

                                ' Synchronize the thread to obtain wait or timeout
                                If objPort.beginExclusive(True) Then

                                    With oSensorQueue.Sensor

                                        ' Devices without a hub reference, and adapters with no
                                        ' hubs, are read on whatever branch is currently open.
                                        If bNoHubDevice Then
                                            bSkipSensor = False
                                        ElseIf iHubLoopCount = 0 Then
                                            bSkipSensor = False
                                        Else
                                            ' Make sure that we are ready to read this guy
                                            bSkipSensor = (Not SelectHubBranch(oAdapterKeyValue.Key, gHubDevice, gHubChannel))
                                        End If

                                        StatusASP.ShowTime("ProcessSensorQueue(2) Skip=" & CStr(bSkipSensor) & ", Device=" & .serialNumber & ", Hub=" & .HubDevice & " " & .HubChannel & ",SelectedHub=" & gHubDevice & " " & gHubChannel & ", HubMod=" & iHubLoopCount)

                                        If bSkipSensor = False Then
                                            ' When OWC is Nothing nothing is read, but the adapter
                                            ' lock is still released below.
                                            If Not .OWC Is Nothing Then
                                                sSerialNumber = .serialNumber
                                                sFamilyCode = .OWC.getName()
                                                sFamilyCode = GetDeviceFamily(sFamilyCode)

                                                StatusASP.ShowTime("DS9x9x Port " & sPortAddress & " Device = " & sFamilyCode & " " & sSerialNumber)

                                                ' The feedback string includes the hub and channel
                                                ' only when the adapter has hubs.
                                                If iHubLoopCount > 0 Then
                                                    sFeedback = "Port=" & sPortAddress & ":" & gHubDevice & ":" & CStr(gHubChannel) & " Address=" & sSerialNumber & " Family=" & sFamilyCode
                                                Else
                                                    sFeedback = "Port=" & sPortAddress & " Address=" & sSerialNumber & " Family=" & sFamilyCode
                                                End If

                                                StatusASP.ShowTime("GetDS9097Data  for port " & sPortAddress)
                                                DoSensorFamily(objPort, sSerialNumber, .Port, sFamilyCode)
                                                oAdapterKeyValue.Value.DateLastUsed = Now

                                                If Not EchoWindowFrozen() Then
                                                    Echo("", CStr(Now), sFeedback, "")
                                                    If ShowRawData Then hsWritelog("xapmcs1Wire", "DS9x9x Port " & sPortAddress & ": " & sFeedback)
                                                End If

                                            End If
                                        End If
                                    End With
                                    ' This ends the beginExclusive above. The error handler also
                                    ' calls endExclusive on the last port obtained.
                                    objPort.endExclusive()
                                End If
                            End If
                        ElseIf iRequestType = REQUEST_SEARCH Then
                            ' we need to search the comm ports for DSports
                            StatusASP.ShowTime("ProcessSensorQueue Search Ports=" & UBound(DSPortArray))
                            ' A search request scans every port in DSPortArray, whatever adapter
                            ' is being processed.
                            For iPort = 0 To UBound(DSPortArray)
                                GetDS9097Data(DSPortArray(iPort))
                            Next
                        ElseIf iRequestType = REQUEST_OUTPUT Then
                            ' An Output Command
                            With oSensorQueue
                                Call OneWireOutput(.Sensor, .Value, .Channel, 1)
                            End With
                            oAdapterKeyValue.Value.DateLastUsed = Now
                        ElseIf iRequestType = REQUEST_PORTS Then
                            PollPorts()
                        End If

                        bNoHubDevice = False

                    End If 'If DoNow Then

                    ' The hub advances only after a full pass reaches index 0, while devices
                    ' remain and the adapter has hubs. This can also follow a device handled at
                    ' index 0.
                    If sDeviceList Is Nothing Then GoTo EndInnerLoop
                    If iInnerLoop > 0 Then GoTo EndInnerLoop
                    If iHubLoopCount <= 0 Then GoTo EndInnerLoop

                    ' Now find the device on which we will find this device

                    ' Increase the hub attempt count
                    iHubAttempts = iHubAttempts + 1
                    bDoOnce = True

                    ' A hub address ending in "EF" gives 4 channels, otherwise 2. For example, on
                    ' a 4-channel hub at channel 3, (3+1) Mod 4 = 0, so with bBranchOpened set
                    ' iHubIndex moves to the next hub, wrapping Mod iHubLoopCount.
                    If Right$(sHubArray(iHubIndex), 2) = "EF" Then
                        iHubChannels = 4
                    Else
                        iHubChannels = 2
                    End If

                    ' Here we actually change the index

                    gHubChannel = (gHubChannel + 1) Mod iHubChannels
                    ' Increment the hubLoop counter only when we've cycled through all the channels
                    If (gHubChannel = 0) And bBranchOpened Then iHubIndex = (iHubIndex + 1) Mod iHubLoopCount

                    bBranchOpened = True

                    ' gHubDevice is only replaced when the index is non-negative.
                    If iHubIndex >= 0 Then
                        gHubDevice = sHubArray(iHubIndex)
                    End If

                    StatusASP.ShowTime("ProcessSensorQueue(3) FindHubAttempts=" & iHubAttempts & ", SelectedHub=" & gHubDevice & " " & gHubChannel)

EndInnerLoop:
                    ' At this stage, hopefully we either read the sensor, or we found the hub required
                    If bDoOnce Then
                        Exit For
                    End If

                Next

            Loop

            ' Leftover addresses are not removed, so they stay queued for the next call. Those
            ' tied to a hub branch are logged. Output requests with a negative HubChannel are sent
            ' directly while remaining in the collection.
            If sDeviceList IsNot Nothing Then

                For iInnerLoop = 0 To UBound(sDeviceList)
                    If sDeviceList(iInnerLoop) Is Nothing Then Continue For
                    SyncLock (sensorQueueCollection)

                        If sensorQueueCollection.ContainsKey(sDeviceList(iInnerLoop)) Then
                            oSensorQueue = sensorQueueCollection.Item(sDeviceList(iInnerLoop))
                            If oSensorQueue.Sensor.HubChannel >= 0 Then
                                If oSensorQueue.Sensor.HubDevice = "" Then
                                    hsWritelog("xapmcs1Wire", "Device " & oSensorQueue.Sensor.serialNumber & " has no hub reference")
                                Else
                                    hsWritelog("xapmcs1Wire", "Device " & oSensorQueue.Sensor.serialNumber & " has invalid hub reference of " & oSensorQueue.Sensor.HubDevice & _
                                        ", channel " & CStr(oSensorQueue.Sensor.HubChannel))
                                End If
                            ElseIf oSensorQueue.RequestType = REQUEST_OUTPUT Then
                                With oSensorQueue
                                    Call OneWireOutput(.Sensor, .Value, .Channel, 1)
                                End With
                            End If
                        End If

                    End SyncLock
                Next
            End If

        Next

        ' This line is reached only after every adapter is processed. The early exits before the
        ' flag is set do not pass here.
        gGetSensorBusy = False
        hs.DeActivateTray("xapmcs1Wire")

PROC_EXIT:
        Exit Sub

PROC_ERR:
        ' The log captures the hub search position (hub index, channel, sensor index and attempt
        ' count) at the moment of failure.
        hsWritelog("xapmcs1Wire", "ProcessSensorQueue iHubIndex=" & iHubIndex & ", gHubChannel=" & gHubChannel & ", iSensor=" & iInnerLoop & ", iAttemptsToFindHub=" & iHubAttempts)

        If bBusySet Then gGetSensorBusy = False
        ' objPort holds the last adapter obtained in this call, which may already have had its
        ' exclusive access ended.
        If Not objPort Is Nothing Then objPort.endExclusive()
        Resume PROC_EXIT

    End Sub


    ''' <summary>
    ''' Totals branch counts over the hub keys using the same suffix rule as the hub advance: a key
    ''' ending in "EF" adds 4 and any other key adds 2. For example, two keys, one ending "EF", give
    ''' 6.
    ''' </summary>
    Private Function HubBranches(ByVal oHubKeys As Dictionary(Of String, String).KeyCollection) As Integer
        Dim iCount As Integer = 0
        For Each sKey As String In oHubKeys
            If (Right$(sKey, 2) = "EF") Then
                iCount += 4
            Else
                iCount += 2
            End If
        Next
        HubBranches = iCount
    End Function

    ''' <summary>
    ''' Always returns False, so callers always echo feedback. The error trap only logs.
    ''' </summary>
    Public Function EchoWindowFrozen() As Boolean
        On Error GoTo ErrorTrap

        EchoWindowFrozen = False

PROC_EXIT:
        Exit Function

ErrorTrap:

        Call hsWritelog("xapmcs1Wire", "EchoWindowFrozen")
        Resume PROC_EXIT

    End Function


    ''' <summary>
    ''' Returns the input unchanged unless a rule below matches. For example, "Device type: 29" maps
    ''' to DS2408, and a name containing "DS1922" maps to DS1923 because only "DS1921" is tested
    ''' first. The ByRef argument is not modified.
    ''' </summary>
    Private Function GetDeviceFamily(ByRef DeviceFamily As String) As String
        ' Changes the custom code from the library into something that we can read
        GetDeviceFamily = DeviceFamily
        If DeviceFamily = "Device type: 29" Then GetDeviceFamily = "DS2408"

        If Len(DeviceFamily) > 6 Then
            If InStr(DeviceFamily, "DS1921") > 0 Then
                GetDeviceFamily = "DS1921"
            ElseIf InStr(DeviceFamily, "DS192") > 0 Then
                GetDeviceFamily = "DS1923"
            End If

        End If
    End Function

    ''' <summary>
    ''' Tests the collection directly, without the SyncLock that the other accesses in this module
    ''' take.
    ''' </summary>
    Private Function InQueue(ByRef sAddress As String) As Boolean
        ' Check to see whether this device is still in the sensorQueueCollection
        InQueue = sensorQueueCollection.ContainsKey(sAddress)
    End Function


End Module
End Namespace
