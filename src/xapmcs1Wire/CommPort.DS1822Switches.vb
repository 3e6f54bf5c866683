' Polls one-wire devices of several kinds and turns each reading into analog and discrete events:
' a temperature reading used as a threshold switch, two single- or dual-channel switch devices,
' and an eight-channel switch device. Each poll function looks up or registers the device in
' SensorDictionary and refreshes its hub placement from gHubChannel and gHubDevice. It then reads
' the device state once with readDevice and derives per-channel values, which pass through
' Calibrate before being compared with the values stored on the Sensor. Only changed values, or
' channels still flagged NewDevice, are published through FormatDiscrete or FormatAnalog at event
' index Index*8 plus the channel. Every function appends to the shared sFeedback string, logs
' failures through FormatError and ShowTime, and returns True when an error was reported; DS2408
' hands its channel loop to DS2408OWC, which needs the Sensor's OWC already set.
Option Strict Off
Option Explicit On

Imports com.dalsemi.onewire.adapter
Imports com.dalsemi.onewire.container

Namespace xapmcs1Wire
Partial Module CommPort
    ''' <summary>
    ''' Publishes the temperature as an analog value on channel 0 and as a discrete switch on
    ''' channel 1 that is on above TemperatureSwitchLimit. An absent device, or a reading of exactly
    ''' 85, returns False without publishing anything.
    ''' </summary>
    Public Function DS1822(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
        On Error GoTo DS1822err
        ' bFeedbackError becomes the result: True means an error was reported through sFeedback or
        ' FormatError.
        Dim bFeedbackError As Boolean = False

        Dim bState As Boolean
        Dim dCalibrateLimit As Single
        Dim oSensor As Sensor
        Dim oOWC As OneWireContainer
        Dim oTMEX As OneWireContainer22
        Dim sError As String
        Dim state() As SByte
        Dim sValue As Single
        'If the unit doesn't exist, add it
        If Not SensorDictionary.ContainsKey(address) Then
            ' A newly seen device is registered with the container looked up by its address, and
            ' channel 1 is then given function type 11, which also satisfies the conversion
            ' condition further down.
            AddSensor(Adapter.getDeviceContainer(address), address, 0, sPort)
            SensorDictionary(address).FunctionType(1) = 11 'TMEX is always Input
        End If

        'Get the sensor
        oSensor = SensorDictionary(address)
        With oSensor
            ' Under Resume Next, failures are caught only where Err.Number is tested explicitly:
            ' after readDevice and after the temperature read.
            On Error Resume Next 'Assign default values to trackers, if not already defined

            ' A negative HubChannel marks a trunk device and is kept; any other value is replaced
            ' by the channel currently being scanned.
            If Not (.HubChannel < 0) Then .HubChannel = gHubChannel
            ' HubDevice is overwritten on every poll from the current message. HubChannel keeps a
            ' negative (trunk) value and otherwise takes the channel being scanned.
            .HubDevice = gHubDevice 'Value from message

            ' The container is fetched again on every poll and cached on the Sensor as OWC;
            ' assigning it to the family-specific type is a late-bound conversion that Option
            ' Strict Off allows.
            oOWC = Adapter.getDeviceContainer(address)
            oTMEX = oOWC
            .OWC = oOWC
            .Present = oTMEX.isPresent
            If .Present Then
                ' state holds the device's register image; every later getter works on this
                ' snapshot rather than reading the hardware again.
                state = oTMEX.readDevice()
                ' A read failure is treated as absence: Present is cleared and the error text goes
                ' to sFeedback rather than to FormatError.
                If Err.Number Then
                    .Present = False
                    sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
                    bFeedbackError = True
                    Err.Clear()
                    GoTo JustLeave
                End If
                'Run Temperature Conversion, if not doing Raw Counts and Volts
                If .FunctionType(0) = 0 Or .FunctionType(1) = 11 Then 'Analog Type Functions
                    ' The conversion updates state before getTemperature reads from it, so these
                    ' two calls must stay in this order.
                    oTMEX.doTemperatureConvert(state)
                    sValue = oTMEX.getTemperature(state)
                    If Err.Number Then
                        sError = Err.Description & " at " & Erl()
                        FormatError(address, sError)
                        ShowTime(" DS1822(1): ")
                        bFeedbackError = True
                        Err.Clear()
                        GoTo JustLeave
                    End If
                    ' From here any failure jumps to DS1822err and is logged with the "(2)" tag.
                    On Error GoTo DS1822err
                    sFeedback = sFeedback & " Temperature=" & sValue
                    ' The test uses the raw reading, before any Fahrenheit conversion, so only a
                    ' device value of exactly 85 is skipped.
                    If sValue <> 85 Then 'Something wrong (not calibrated?)
                        If Not MetricTemp Then
                            ' Example: 25 becomes 25*9/5+32 = 77 when MetricTemp is False.
                            sValue = sValue * 9 / 5 + 32
                        End If
                        sValue = Calibrate(address, CStr(sValue), 0)

                        'Get Limit, compare against temperature
                        dCalibrateLimit = TemperatureSwitchLimit(oSensor)
                        ' Example: with a limit of 70, a calibrated 72.5 gives True. With
                        ' ReversePolarity(1) set, the switch is instead on at or below the limit.
                        bState = (sValue > dCalibrateLimit)
                        If .ReversePolarity(1) Then bState = Not bState
                        ' NewDevice forces the first state to be published even when it matches
                        ' the default IsOn.
                        If bState <> .IsOn(1) Or .NewDevice(1) Then   'New State (on/off)
                            .NewDevice(1) = False
                            .IsOn(1) = bState
                            If bState Then
                                .Value(1) = "1" 'On
                            Else
                                .Value(1) = "0"
                            End If
                            'No HBEvent and HBList for invisible hub channel 1 (onewire device 1..F)
                            FormatDiscrete(oSensor, 1, CShort(.Index * 8 + 1), "1")
                        End If
                        .Port = sPort
                        ' The analog event fires only when the string form of the calibrated value
                        ' differs from the stored one.
                        If .Value(0) <> CStr(sValue) Then 'Analog Value
                            .Value(0) = CStr(sValue)
                            FormatAnalog(oSensor, 0, CShort(.Index * 8), "")
                        End If
                    End If
                End If
            End If
        End With

' Common exit for success, handled errors and the error handler; the function returns whatever
' bFeedbackError holds here.
JustLeave:
        oSensor = Nothing
        oOWC = Nothing
        oTMEX = Nothing
        state = Nothing
        DS1822 = bFeedbackError
        Exit Function
' Unexpected errors are logged and then resume at JustLeave, so the function returns True instead
' of throwing.
DS1822err:
        sError = Err.Description & " at " & Erl()
        FormatError(address, sError)
        ShowTime(" DS1822(2): ")
        bFeedbackError = True
        Resume JustLeave
    End Function
    ''' <summary>
    ''' Polls the single channel 0 and publishes a discrete event only when the calibrated value
    ''' changes or the channel is still new. Returns True when an error was reported.
    ''' </summary>
    Public Function DS2405(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
        On Error GoTo DS2405err
        Dim bFeedbackError As Boolean = False

        Dim bState As Boolean
        Dim oSensor As Sensor
        Dim oOWC As OneWireContainer
        Dim oTMEX As OneWireContainer05
        Dim sError As String
        Dim state() As SByte
        Dim sValue As String

        'If the unit doesn't exist, add it
        If Not SensorDictionary.ContainsKey(address) Then
            AddSensor(Adapter.getDeviceContainer(address), address, 11, sPort) 'TMEX is always Input
        End If
        'Get the sensor
        oSensor = SensorDictionary(address)
        With oSensor
            On Error Resume Next 'Assign default values to trackers, if not already defined

            If Not (.HubChannel < 0) Then .HubChannel = gHubChannel
            ' A trunk device, one with a negative HubChannel, gets an empty HubDevice instead of
            ' the hub from the message.
            If .HubChannel < 0 Then .HubDevice = "" Else .HubDevice = gHubDevice 'Value from message; a trunk device belongs to no hub


            oOWC = Adapter.getDeviceContainer(address)
            oTMEX = oOWC
            .OWC = oOWC
            .Present = oTMEX.isPresent
            If .Present Then
                state = oTMEX.readDevice()
                If Err.Number Then
                    .Present = False
                    sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
                    bFeedbackError = True
                    Err.Clear()
                    GoTo JustLeave
                End If
                'Do Channel A - Discrete Only
                If .FunctionType(0) = FunctionType.LatchOutput Then 'Write Latch Type Function
                    ' An output channel reports its written latch state; every other function type
                    ' reports the sensed pin level.
                    bState = oTMEX.getLatchState(0, state)
                Else
                    bState = oTMEX.getLevel(0, state)
                End If
                ' One check covers whichever getter ran, since both run under Resume Next.
                If Err.Number Then
                    sError = Err.Description & " at " & Erl()
                    FormatError(address, sError)
                    ShowTime(" DS2405(1): ")
                    bFeedbackError = True
                    Err.Clear()
                    GoTo JustLeave
                End If
                On Error GoTo DS2405err
                ' sFeedback records the raw state, before polarity reversal.
                sFeedback = sFeedback & " State=" & bState
                .Port = sPort
                If .ReversePolarity(0) Then bState = Not bState
                If bState Then
                    ' Calibrate receives "1" or "0" after polarity reversal and may map it to
                    ' another string. IsOn is then derived by comparing the stored value with "1".
                    sValue = Calibrate(address, "1", 0)
                Else
                    sValue = Calibrate(address, "0", 0)
                End If
                If sValue <> .Value(0) Or .NewDevice(0) Then 'New State (on/off)
                    .NewDevice(0) = False
                    .Value(0) = sValue
                    .IsOn(0) = (.Value(0) = "1")
                    FormatDiscrete(oSensor, 0, CShort(.Index * 8), "")
                End If
            End If
        End With
JustLeave:
        oSensor = Nothing
        oOWC = Nothing
        oTMEX = Nothing
        state = Nothing
        DS2405 = bFeedbackError
        Exit Function
DS2405err:
        sError = Err.Description & " at " & Erl()
        FormatError(address, sError)
        ShowTime(" DS2405(2): ")
        bFeedbackError = True
        Resume JustLeave
    End Function

    ''' <summary>
    ''' Polls one channel of a two-channel device. Besides the current level or latch state, it
    ''' checks the sensed-activity flag so that a transition that came and went between polls is
    ''' still published. Polling channel 0 before channel 1 matters, because the activity flags of
    ''' both channels are cleared during the channel 1 poll.
    ''' </summary>
    Public Function DS2406(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String, ByRef iChannel As Short) As Boolean
        On Error GoTo DS2406err
        Dim bFeedbackError As Boolean = False

        Dim bActivity As Boolean
        Dim bPriorState As Boolean
        Dim bState As Boolean
        Dim oSensor As Sensor
        Dim oOWC As OneWireContainer
        Dim oTMEX As OneWireContainer12
        Dim sError As String
        Dim state() As SByte
        Dim sValue As String
        Dim sLastValue As String
        'If the unit doesn't exist, add it
        If Not SensorDictionary.ContainsKey(address) Then
            AddSensor(Adapter.getDeviceContainer(address), address, 11, sPort)
            SensorDictionary(address).FunctionType(1) = 11 'TMEX is always Input
        End If
        'Get the sensor
        oSensor = SensorDictionary(address)
        With oSensor
            On Error Resume Next 'Assign default values to trackers, if not already defined

            If Not (.HubChannel < 0) Then .HubChannel = gHubChannel
            If .HubChannel < 0 Then .HubDevice = "" Else .HubDevice = gHubDevice 'Value from message; a trunk device belongs to no hub

            oOWC = Adapter.getDeviceContainer(address)
            oTMEX = oOWC
            .OWC = oOWC
            .Present = oTMEX.isPresent
            If .Present Then '            ReadDevice
                state = oTMEX.readDevice()
                If Err.Number Then
                    .Present = False
                    sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
                    bFeedbackError = True
                    Err.Clear()
                    GoTo JustLeave
                End If
                ' Activity, level and latch all come from the same snapshot, so the clear below
                ' does not change values already read in this call.
                bActivity = oTMEX.getSensedActivity(iChannel, state)
                If .FunctionType(iChannel) = FunctionType.LatchOutput Then 'Write Latch Type Function
                    bState = oTMEX.getLatchState(iChannel, state)
                Else
                    bState = oTMEX.getLevel(iChannel, state)
                End If
                ' clearActivity only marks the flags to be cleared; the following readDevice
                ' applies it to the device. The state that readDevice returns is discarded, so the
                ' rest of this call keeps using the earlier snapshot.
                If iChannel = 1 Then 'only do once because it clears both channels
                    oTMEX.clearActivity()       ' Clear sensed activity
                    oTMEX.readDevice()   ' Make the clear happen
                End If
                ' The diagnostic line shows the activity flag, the raw state and the stored IsOn
                ' before any update.
                ShowTime("DS2406 " & address & "(" & CStr(iChannel) & ")" & " " & _
                "Activity=" & bActivity & "," & _
                "Latch=" & bState & "," & _
                "PriorState=" & .IsOn(iChannel) _
                )
                If Err.Number Then
                    sError = Err.Description & " at " & Erl()
                    FormatError(address, sError)
                    ShowTime(" DS2406(1): ")
                    bFeedbackError = True
                    Err.Clear()
                    GoTo JustLeave
                End If
                On Error GoTo DS2406err
                .Port = sPort
                sFeedback = sFeedback & " State=" & bState
                If .ReversePolarity(iChannel) Then
                    bState = Not bState
                End If
                ' Activity on an input channel whose current state still equals the stored state
                ' means the line changed and came back between polls. The opposite value is
                ' published once, then IsOn and Value are restored. Example: with IsOn False,
                ' Value "0", current state False and activity set, "1" is published and Value goes
                ' back to "0". If Calibrate then returns "0", the change test below publishes
                ' nothing more.
                If bActivity And .FunctionType(iChannel) = FunctionType.Read Then
                    bPriorState = .IsOn(iChannel)
                    sLastValue = .Value(iChannel)
                    If bState = bPriorState Then 'Trigger switch to opposite state
                        If bState Then
                            .Value(iChannel) = "0"
                        Else
                            .Value(iChannel) = "1"
                        End If
                        .IsOn(iChannel) = (.Value(iChannel) = "1")
                        ' Event index is Index*8 + iChannel; for example, Index 2 and channel 1
                        ' give 17.
                        FormatDiscrete(oSensor, iChannel, CShort(.Index * 8 + iChannel), CStr(iChannel))
                        .IsOn(iChannel) = bPriorState
                        .Value(iChannel) = sLastValue
                    End If
                End If
                If bState Then
                    sValue = Calibrate(address, "1", iChannel)
                Else
                    sValue = Calibrate(address, "0", iChannel)
                End If
                'Value Changed
                If sValue <> .Value(iChannel) Or .NewDevice(iChannel) Then 'New State (on/off)
                    .NewDevice(iChannel) = False
                    .Value(iChannel) = sValue
                    .IsOn(iChannel) = (.Value(iChannel) = "1")
                    FormatDiscrete(oSensor, iChannel, CShort(.Index * 8 + iChannel), CStr(iChannel))
                End If
            End If
        End With
JustLeave:
        oSensor = Nothing
        oOWC = Nothing
        oTMEX = Nothing
        state = Nothing
        DS2406 = bFeedbackError
        Exit Function
DS2406err:
        sError = Err.Description & " at " & Erl()
        FormatError(address, sError)
        ShowTime(" DS2406(2): ")
        bFeedbackError = True
        Resume JustLeave
    End Function
    ''' <summary>
    ''' Uses the same polling scheme as DS2406 for a two-channel device with its own container type:
    ''' per-channel level or latch, activity pulses, and an activity clear during the channel 1
    ''' poll. Returns True when an error was reported.
    ''' </summary>
    Public Function DS2413(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String, ByRef iChannel As Short) As Boolean
        On Error GoTo DS2413err
        Dim bFeedbackError As Boolean = False
        Dim bActivity As Boolean
        Dim bPriorState As Boolean
        Dim bState As Boolean
        Dim oSensor As Sensor
        Dim oOWC As OneWireContainer
        Dim oTMEX As OneWireContainer3A
        Dim sError As String
        Dim state() As SByte
        Dim sValue As String
        Dim sLastValue As String
        'If the unit doesn't exist, add it
        If Not SensorDictionary.ContainsKey(address) Then
            AddSensor(Adapter.getDeviceContainer(address), address, 11, sPort)
            SensorDictionary(address).FunctionType(1) = 11 'TMEX is always Input
        End If
        'Get the sensor
        oSensor = SensorDictionary(address)
        With oSensor
            On Error Resume Next 'Assign default values to trackers, if not already defined

            If Not (.HubChannel < 0) Then .HubChannel = gHubChannel
            ' Here HubDevice is taken from the message even for a trunk device, unlike in DS2405,
            ' DS2406 and DS2408.
            .HubDevice = gHubDevice 'Value from message

            oOWC = Adapter.getDeviceContainer(address)
            oTMEX = oOWC
            .OWC = oOWC
            .Present = oTMEX.isPresent
            If .Present Then '            ReadDevice
                state = oTMEX.readDevice()
                If Err.Number Then
                    .Present = False
                    sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
                    bFeedbackError = True
                    Err.Clear()
                    GoTo JustLeave
                End If
                bActivity = oTMEX.getSensedActivity(iChannel, state)
                If .FunctionType(iChannel) = FunctionType.LatchOutput Then 'Write Latch Type Function
                    bState = oTMEX.getLatchState(iChannel, state)
                Else
                    bState = oTMEX.getLevel(iChannel, state)
                End If
                ' Because the clear happens during the channel 1 poll, a channel 0 poll made after
                ' it no longer sees activity from before the clear.
                If iChannel = 1 Then 'only do once because it clears both channels
                    oTMEX.clearActivity()       ' Clear sensed activity
                    oTMEX.readDevice()   ' Make the clear happen
                End If
                ShowTime("DS2413 " & address & "(" & CStr(iChannel) & ")" & " " & _
                "Activity=" & bActivity & "," & _
                "Latch=" & bState & "," & _
                "PriorState=" & .IsOn(iChannel) _
                )
                If Err.Number Then
                    sError = Err.Description & " at " & Erl()
                    FormatError(address, sError)
                    ShowTime(" DS2413(1): ")
                    bFeedbackError = True
                    Err.Clear()
                    GoTo JustLeave
                End If
                On Error GoTo DS2413err
                .Port = sPort
                sFeedback = sFeedback & " State=" & bState
                If .ReversePolarity(iChannel) Then
                    bState = Not bState
                End If
                ' The same one-shot pulse as in DS2406: the opposite of the unchanged state is
                ' published, then IsOn and Value are put back.
                If bActivity And .FunctionType(iChannel) = FunctionType.Read Then
                    bPriorState = .IsOn(iChannel) 'DS2413 goes from 0 to 1 when occured even though state may be 1
                    sLastValue = .Value(iChannel)
                    If bState = bPriorState Then 'Trigger switch to opposite state
                        If bState Then
                            .Value(iChannel) = "0"
                        Else
                            .Value(iChannel) = "1"
                        End If
                        .IsOn(iChannel) = (.Value(iChannel) = "1")
                        FormatDiscrete(oSensor, iChannel, CShort(.Index * 8 + iChannel), CStr(iChannel))
                        .IsOn(iChannel) = bPriorState
                        .Value(iChannel) = sLastValue
                    End If
                End If
                If bState Then
                    sValue = Calibrate(address, "1", iChannel)
                Else
                    sValue = Calibrate(address, "0", iChannel)
                End If
                'Value changed
                If sValue <> .Value(iChannel) Or .NewDevice(iChannel) Then 'New State (on/off)
                    .NewDevice(iChannel) = False
                    .Value(iChannel) = sValue
                    .IsOn(iChannel) = (.Value(iChannel) = "1")
                    FormatDiscrete(oSensor, iChannel, CShort(.Index * 8 + iChannel), CStr(iChannel))
                End If
            End If
        End With
JustLeave:
        oSensor = Nothing
        oOWC = Nothing
        oTMEX = Nothing
        state = Nothing
        DS2413 = bFeedbackError
        Exit Function
DS2413err:
        sError = Err.Description & " at " & Erl()
        FormatError(address, sError)
        ShowTime(" DS2413(2): ")
        bFeedbackError = True
        Resume JustLeave
    End Function
    ''' <summary>
    ''' Polls a DS2408. A new device is registered with its eight channels as inputs; the state
    ''' read here is handed to DS2408OWC. Returns True when the read failed.
    ''' </summary>
    Public Function DS2408(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
        ' This function has no Resume Next phase. A failing isPresent or readDevice goes straight
        ' to DS2408err, and the function returns True without marking the device absent.
        On Error GoTo DS2408err
        Dim bFeedbackError As Boolean = False
        Dim iChannel As Short
        Dim oSensor As Sensor
        Dim oOWC As OneWireContainer
        Dim oTMEX As OneWireContainer29
        Dim sError As String
        Dim state() As SByte
        'If the unit doesn't exist, add it
        If Not SensorDictionary.ContainsKey(address) Then
            oOWC = Adapter.getDeviceContainer(address)
            AddSensor(oOWC, address, 11, sPort)
            ' AddSensor also receives 11; this loop sets FunctionType 11 directly on channels 1 to
            ' 7.
            For iChannel = 1 To 7
                SensorDictionary(address).FunctionType(iChannel) = 11
            Next
        End If
        oSensor = SensorDictionary(address)
        With oSensor
            If Not (.HubChannel < 0) Then .HubChannel = gHubChannel
            If .HubChannel < 0 Then .HubDevice = "" Else .HubDevice = gHubDevice ' a trunk device belongs to no hub
            oOWC = Adapter.getDeviceContainer(address)
            oTMEX = oOWC
            ' DS2408OWC reads its container from OWC, so this assignment must come before the call
            ' below.
            .OWC = oOWC
            .Present = oTMEX.isPresent
            If .Present Then
                state = oTMEX.readDevice()
                ' The result comes only from DS2408OWC; an absent device leaves it False.
                bFeedbackError = DS2408OWC(oSensor, state)
            End If
        End With
JustLeave:
        oSensor = Nothing
        oOWC = Nothing
        oTMEX = Nothing
        DS2408 = bFeedbackError
        Exit Function
DS2408err:
        sError = Err.Description & " at " & Erl()
        FormatError(address, sError)
        ShowTime(" DS2408: ")
        bFeedbackError = True
        Resume JustLeave
    End Function

    ' Support Components - IO Extender 8 Lines
    Public Function DS2408OWC(ByRef oSensor As Sensor, ByRef state() As SByte) As Boolean
        ' DS2408 OWC(OneWireContainer)
        ' DS2408 OWC is different from DS2408 TMEX, as it provides the TYPE information and 
        ' instance of oOWC, but not the TMEX instance (interface functions leave a lot to be desired)
        ' oOWC is the container passed from our calling function (rather than constructed inside this function)
        On Error GoTo DS2408err
        ' Processes one state snapshot for every polled channel. The activity pulses and change
        ' tests match DS2406, with an extra step that maps each logical channel to a hardware pin.
        Dim bFeedbackError As Boolean = False


        Dim bActivity As Boolean
        Dim bPriorState As Boolean
        Dim bState As Boolean
        Dim iChannel As Short
        Dim oTMEX As com.dalsemi.onewire.container.OneWireContainer29
        Dim sError As String
        Dim sValue As String
        Dim sLastValue As String

        Dim address As String
        Dim iHardWareChannel As Short
        Dim highestchannel As Short
        With oSensor
            oTMEX = .OWC
            ' address comes from the Sensor's serialNumber rather than from a parameter, and is
            ' used for logging and as the Calibrate key.
            address = .serialNumber
            'at this level we know which channels exists(No channels depends on type of DS2408)
            sFeedback = sFeedback & " " & "State="
            ' With the LCD function assigned to the LCD pin, the loop stops at Channel2 instead of
            ' Channel7.
            If .FunctionType(IOX8Pin.LCD) = FunctionType.LCD Then
                highestchannel = IOX8Pin.Channel2
            Else
                highestchannel = IOX8Pin.Channel7
            End If
            For iChannel = IOX8Pin.Channel0 To highestchannel
                ' In the LCD case, unless gLCDTypeIsHB is set, the hardware pin is Channel7 minus
                ' the logical channel, so pins count down from Channel7 as the loop counts up.
                If highestchannel = IOX8Pin.Channel2 And Not gLCDTypeIsHB Then
                    iHardWareChannel = IOX8Pin.Channel7 - iChannel
                Else
                    iHardWareChannel = iChannel
                End If
                ' Activity, latch and level use the hardware pin, while FunctionType,
                ' ReversePolarity, IsOn and Value are indexed by the logical channel.
                bActivity = oTMEX.getSensedActivity(iHardWareChannel, state)
                If .FunctionType(iChannel) = FunctionType.LatchOutput Then 'Write Latch Type Function
                    bState = oTMEX.getLatchState(iHardWareChannel, state)
                Else
                    bState = oTMEX.getLevel(iHardWareChannel, state)
                End If
                ' The clear is tied to the pass that reads hardware pin Channel7; with the
                ' mirrored mapping this is the first pass. Later passes still use the snapshot in
                ' state, so their activity flags are unaffected. When gLCDTypeIsHB is set in the
                ' LCD case, pin Channel7 is never read and no clear is issued.
                If iHardWareChannel = IOX8Pin.Channel7 Then 'only do once because it clears all channels
                    oTMEX.clearActivity()       ' Clear sensed activity
                    oTMEX.readDevice()   ' Make the clear happen
                End If

                ShowTime("DS2408 " & address & "(" & CStr(iChannel) & ")" & _
                " HWChannel = " & CStr(iHardWareChannel) & ", " & _
                "Activity=" & bActivity & "," & _
                "Latch=" & bState & "," & _
                "PriorState=" & .IsOn(iChannel) & "|" & .Value(iChannel) & ", " & _
                ".Reverse=" & .ReversePolarity(iChannel) _
                )
                ' An error found here is logged and the loop goes on to the next channel rather
                ' than leaving.
                If Err.Number Then
                    sError = Err.Description & " at " & Erl()
                    FormatError(address, sError)
                    ShowTime(" DS2408(1): ")
                    bFeedbackError = True
                End If
                On Error GoTo DS2408err

                ' sFeedback collects the raw state of each channel in turn, for example "
                ' State=True,False,True," for three channels.
                sFeedback = sFeedback & bState & ","
                If .ReversePolarity(iChannel) Then
                    bState = Not bState
                End If
                ' A one-shot pulse for a missed transition: the opposite of the unchanged state is
                ' published, then IsOn and Value are restored.
                If bActivity And .FunctionType(iChannel) = FunctionType.Read Then
                    bPriorState = .IsOn(iChannel) 'DS2413 Activity = 0 to 1 even if state ends as 1
                    sLastValue = .Value(iChannel)
                    If bState = bPriorState Then
                        If bState Then
                            .Value(iChannel) = "0"
                        Else
                            .Value(iChannel) = "1"
                        End If
                        .IsOn(iChannel) = (.Value(iChannel) = "1")
                        FormatDiscrete(oSensor, iChannel, CShort(.Index * 8 + iChannel), CStr(iChannel))
                        .IsOn(iChannel) = bPriorState
                        .Value(iChannel) = sLastValue
                    End If
                End If
                If bState Then
                    sValue = Calibrate(address, "1", iChannel)
                Else
                    sValue = Calibrate(address, "0", iChannel)
                End If
                ShowTime("DS2408OWC " & address & "(" & CStr(iChannel) & ")" & " " & _
                "Latch=" & bState & ", " & _
                "sValue=" & sValue & "," & _
                "Value=" & .Value(iChannel) & ", " & _
                "New=" & .NewDevice(iChannel) _
                )
                'Value changed
                If sValue <> .Value(iChannel) Or .NewDevice(iChannel) Then 'New State (on/off)
                    .NewDevice(iChannel) = False
                    .Value(iChannel) = sValue
                    .IsOn(iChannel) = (.Value(iChannel) = "1")
                    FormatDiscrete(oSensor, iChannel, CShort(.Index * 8 + iChannel), CStr(iChannel))
                End If
            Next iChannel
        End With
JustLeave:
        'This routine relies on caller having instantiated Sensor,OneWireContainer and
        'OneWireContainer29 instances
        oTMEX = Nothing
        ' state is passed ByRef, so this also sets the caller's array variable to Nothing.
        state = Nothing
        ' True if any channel logged an error or the handler ran.
        DS2408OWC = bFeedbackError
        Exit Function
DS2408err:
        sError = Err.Description & " at " & Erl()
        FormatError(address, sError)
        ShowTime(" DS2408(2): ")
        bFeedbackError = True
        Resume JustLeave
    End Function
End Module
End Namespace
