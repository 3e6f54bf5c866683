' Drives one output channel of a 1-Wire device described by a Sensor. It finds the adapter for the
' sensor's port, takes exclusive use of it, selects the hub branch when that adapter has hubs, and
' then acts on the last two characters of the serial number. An 8-bit port family rebuilds a whole
' byte from the stored states of its latch outputs and checks it against the byte read back, or
' sends text when the target is an LCD pin. A wiper family sets a position, and the switch
' families set one latch and re-read it through DS2405, DS2413 or DS2406, queuing a retry in
' DS9097Queue when the re-read state disagrees. Errors go to FormatError with the label number
' from Erl, and Option Strict Off lets Value and the container casts convert at run time.
Option Strict Off
Option Explicit On

Imports xAP.xAPConstants
Imports xAP.xAPMessage
Imports xAP.xAPModule

Imports com.dalsemi.onewire
Imports com.dalsemi.onewire.adapter
Imports com.dalsemi.onewire.container
Imports com.dalsemi.onewire.utils

Namespace xapmcs1Wire
Partial Module CommPort

    ''' <summary>
    ''' Value is read as a Boolean by the latch families, as an Integer by the wiper family and as
    ''' text for an LCD pin. iRetry is the retry count of the caller; a failed confirmation queues
    ''' the same request with iRetry + 1.
    ''' </summary>
    Public Sub OneWireOutput(ByRef oSensor As Sensor, ByRef Value As Object, ByRef iChannel As Short, ByRef iRetry As Short)
        Dim thisAdapter As DSPortAdapter
        Dim DeviceID As String
        ' Physical latch level after ReversePolarity is applied to the requested Value.
        Dim bLatchOn As Boolean
        Dim bHasLCD As Boolean
        Dim bFailed As Boolean
        ' Holds whether the stored IsOn state equalled Value before the confirming re-read, which
        ' decides whether an xAP event is sent.
        Dim bSameState As Boolean
        Dim sDeviceType As String
        Dim ReturnValue As Object
        ' Levels is the upper bound of the channel loop for the 8-bit port family; -1 makes the
        ' loop run zero times.
        Dim Levels, HubCount As Short
        Dim DS2408Byte As Byte
        ' iMask collects the latch level for each output bit and jMask marks which bits are latch
        ' outputs; both start with every usable bit set and lose bits in the loop.
        Dim iChan, iMask, jMask As Short
        ' One entry per channel, each with the bit for that channel cleared, so And-ing it into a
        ' mask clears just that channel's bit.
        Dim iBitMask() As Short
        Dim OWC As OneWireContainer
        Dim oDS2405 As OneWireContainer05
        Dim oDS2406 As OneWireContainer12
        Dim wiper As OneWireContainer2C
        Dim dualA As OneWireContainer3A
        Dim eMessage As String
        Dim eDescription As String
        Dim sCounter As String
        Dim aAdapterID As String

        'error handler if something went wrong
10:     On Error GoTo ErrorHandler
20:     With oSensor
30:         DeviceID = .serialNumber
            ShowTime("OneWireOutput " & Value & " to " & DeviceID)
            ' The tray shows the device being written until DeActivateTray runs near the end.
            hs.ActivateTray("Output:" & DeviceID)

40:         If Right(DeviceID, 2) <> "01" And Right(DeviceID, 2) <> "81" Then
50:             aAdapterID = .Port
                ' A Nothing result skips all device work and goes straight to the closing log and
                ' tray calls.
                thisAdapter = SetAdapterPort(aAdapterID)
                ' Everything below runs only with exclusive use of the adapter; the hold is
                ' released after the Select, before each Exit1 jump and in ErrorHandler.
                If Not thisAdapter Is Nothing Then
70:                 If thisAdapter.beginExclusive(True) Then
80:                     HubCount = AdapterDictionary(aAdapterID).HubDictionary.Count

90:                     If .HubDevice = "" Then
100:                        gHubChannel = -1
110:                        gHubDevice = ""
120:                    Else
130:                        gHubChannel = .HubChannel
140:                        gHubDevice = .HubDevice
150:                    End If

160:                    bFailed = False
170:                    If HubCount Then
180:                        bFailed = Not SelectHubBranch(aAdapterID, gHubDevice, gHubChannel)
190:                    End If

                        ' nothing has failed yet or there is no hub
200:                    If Not bFailed Then
                            ' what type of device is it?
210:                        sDeviceType = UCase(Right(DeviceID, 2))
230:                        Call ShowTime("DS2405 " & DeviceID & " Channel " & iChannel & " output=" & Value)

                            ' if not monitor paused then show the data sent
250:                        If Not (EchoWindowFrozen()) Then
260:                            Call Echo("", CStr(Now), "[Sent " & Value & " to " & DeviceID & " on " & aAdapterID & "]", "")
270:                        End If

280:                        On Error Resume Next
290:                        Select Case sDeviceType
                                ' 8-bit port family: all latch output bits are written together,
                                ' so the states of the channels not being changed come from the
                                ' stored IsOn values.
                                Case "29"
300:                                If .FunctionType(IOX8Pin.LCD) = FunctionType.LCD Then
310:                                    iMask = &HE0
320:                                    jMask = &HE0
330:                                    Levels = 2
340:                                    iBitMask = New Short() {127, 191, 223}
350:                                Else
                                        ' jIndex at the LCD pin gives a single mask entry and
                                        ' Levels = -1, so no bit is cleared and the byte sent is
                                        ' FF.
                                        If .FunctionType(IOX8Pin.LCD) = jIndex Then
361:                                        iMask = &HFF
371:                                        jMask = &HFF
381:                                        iBitMask = New Short() {255}
391:                                        Levels = -1
                                        Else
360:                                        iMask = &HFF
370:                                        jMask = &HFF
380:                                        iBitMask = New Short() {254, 253, 251, 247, 239, 223, 191, 127}
390:                                        Levels = 7
400:                                    End If
                                    End If

410:                                For iChan = 0 To Levels
420:                                    If .FunctionType(iChan) = FunctionType.LatchOutput Then
430:                                        If Not (iChannel = iChan) Then
440:                                            If Not ((.IsOn(iChan) And Not .ReversePolarity(iChan)) Or (Not .IsOn(iChan) And .ReversePolarity(iChan))) Then
450:                                                iMask = iMask And iBitMask(iChan)
460:                                            End If
470:                                        Else
                                                ' Exclusive-or of Value and ReversePolarity: Value
                                                ' True with reverse polarity gives False, Value
                                                ' False with reverse polarity gives True.
                                                bLatchOn = CBool((Value And Not .ReversePolarity(iChan)) Or (Not Value And .ReversePolarity(iChan)))
480:                                            If Not bLatchOn Then
490:                                                iMask = iMask And iBitMask(iChan)
500:                                            End If
510:                                        End If
520:                                    Else
530:                                        jMask = jMask And iBitMask(iChan)
540:                                    End If
550:                                Next iChan

560:                                bHasLCD = (.FunctionType(IOX8Pin.LCD) = FunctionType.LCD)

570:                                If (iChannel = IOX8Pin.LCD And bHasLCD = True) Then
580:                                    Call SendDS2408String(thisAdapter, DeviceID, CStr(Value), iMask)
590:                                Else
232:                                    Call ShowTime("OneWireOutput Channel" & iChannel & ", value " & Value & ", iMask=" & ToHex(iMask) & ", jMask=" & ToHex(jMask))
                                        ' Non-output bits are forced high by Or-ing in the inverse
                                        ' of jMask. For example, with all eight channels, only
                                        ' channel 2 a latch output and Value False without reverse
                                        ' polarity, iMask = FB and jMask = 04, so FB is sent; the
                                        ' readback passes when bit 2 of the returned byte is 0.
                                        DS2408Byte = SetDS2408(thisAdapter, DeviceID, CByte(iMask Or (jMask Xor &HFF)), bHasLCD)
600:                                    If ((DS2408Byte Xor iMask) And jMask) = 0 Then
610:                                        .IsOn(iChannel) = Value

731:                                        If Value Then
741:                                            .Value(iChannel) = "1"
751:                                        Else
761:                                            .Value(iChannel) = "0"
771:                                        End If
233:                                        Call ShowTime("OneWireOutput Status = " & .IsOn(iChannel))
                                        Else
231:                                        Call ShowTime("OneWireOutput Byte sent " & ToHex(CShort(iMask Or (jMask Xor &HFF))) & ", iMask=" & ToHex(iMask) & ", jMask=" & ToHex(jMask) & " does not match byte received " & ToHex(DS2408Byte))
620:                                    End If
630:                                End If
640:                            Case "2C"
650:                                OWC = thisAdapter.getDeviceContainer(DeviceID)
660:                                wiper = OWC

740:                                .OWC = OWC

750:                                .Present = wiper.isPresent()
                                    ' A failed read marks the device absent, adds to sFeedback and
                                    ' leaves through Exit1 after clearing the error and releasing the
                                    ' adapter.
                                    If .Present Then
670:                                    ReturnValue = wiper.readDevice()

680:                                    If (Err.Number <> 0) Then
690:                                        .Present = False
700:                                        sFeedback = sFeedback & " " & DeviceID & " Not Present / " & Err.Description
710:                                        Err.Clear()
                                        ' Exit1 lies past the normal endExclusive call, so the
                                        ' adapter must be released here before jumping.
                                        thisAdapter.endExclusive()
720:                                        GoTo Exit1
730:                                    End If

760:                                    wiper.setWiperPosition(CType(Value, Integer))
770:                                    wiper.writeDevice(ReturnValue)
780:                                    sCounter = CStr(wiper.getWiperPosition())

790:                                    .Value(0) = sCounter
800:                                    Call FormatAnalog(oSensor, 0, (.Index * 8), "")
820:                                    ReturnValue = Nothing
830:                                    OWC = Nothing
                                        ' Readback errors left by On Error Resume Next are only
                                        ' detected by the Err.Number check that follows.
                                        wiper = Nothing

840:                                    If Err.Number <> 0 Then
850:                                        eDescription = Err.Description & " at " & Erl()
860:                                        FormatError(DeviceID, eDescription)
870:                                        Call ShowTime("OneWireOutput(1): ")
900:                                    End If
                                    End If
910:                                On Error GoTo ErrorHandler
920:                            Case "05"
                                    ' Option Strict Off lets the generic container narrow to the
                                    ' DS2405 container type at run time.
                                    OWC = thisAdapter.getDeviceContainer(DeviceID)
                                    oDS2405 = OWC

1020:                               .OWC = OWC

1030:                               .Present = oDS2405.isPresent()
                                    ' An absent device is skipped with no write, no retry entry
                                    ' and no event.
                                    If .Present Then
950:                                    ReturnValue = oDS2405.readDevice()

960:                                    If (Err.Number <> 0) Then
970:                                        .Present = False
980:                                        sFeedback = sFeedback & " " & DeviceID & " Not Present / " & Err.Description
990:                                        Err.Clear()
                                        ' Same release-before-jump as the other failed reads,
                                        ' since Exit1 bypasses the release after the Select.
                                        thisAdapter.endExclusive()
1000:                                       GoTo Exit1
1010:                                   End If
                                        ' This family always takes ReversePolarity from channel 0,
                                        ' whatever iChannel is.
                                        bLatchOn = CBool((Value And Not .ReversePolarity(0)) Or (Not Value And .ReversePolarity(0)))
1040:                                   oDS2405.setLatchState(iChannel, bLatchOn, False, ReturnValue)
1050:                                   oDS2405.writeDevice(ReturnValue)
1060:                                   ReturnValue = Nothing
1070:                                   OWC = Nothing

1080:                                   If Err.Number <> 0 Then
1090:                                       eDescription = Err.Description & " at " & Erl()
1100:                                       FormatError(DeviceID, eDescription)
1110:                                       Call ShowTime("OneWireOutput(1): ")
1140:                                   End If
1150:                                   On Error GoTo ErrorHandler
1160:                                   On Error GoTo ErrorHandler
1170:                                   bSameState = CBool(.IsOn(iChannel) = Value)
1190:                                   DS2405(thisAdapter, DeviceID, aAdapterID)

1230:                                   If .IsOn(iChannel) <> bLatchOn Then
1240:                                       If DS9097Queue <> "" Then
1250:                                           DS9097Queue = DS9097Queue & Chr(0)
1260:                                       End If
1270:                                       DS9097Queue = DS9097Queue & DeviceID & _
                                                "," & Value & "," & iChannel & "," & (iRetry + 1)
1280:                                   Else
                                            ' bSameState compares the stored state with Value
                                            ' before DS2405 is called. The xAP event goes out only
                                            ' when that comparison held and the confirmation check
                                            ' passed. This family sends no channel suffix in the
                                            ' source address.
                                            If bSameState = True Then
1300:                                           eMessage = ""

1340:                                           hs.SendXap("", "xAPBSC.event", "output.state", xAPModule.IncludeContent(oSensor, iChannel, False), _
                                                    "xapmcs1Wire_" & oSensor(iChannel) & "." & .serialNumber & "." & Replace(DeviceTypeName(jRelay), " ", "") & eMessage, _
                                                    xAPModule.uID(ToLongHex(.Index * 8 + iChannel)))
                                            End If
                                        End If
1350:                               End If
                                ' Works like the DS2405 case, but polarity is taken per channel
                                ' and the confirming re-read is given the channel.
                                Case "3A"
                                    ' dual addressable switch
                                    Call ShowTime("DS2413 Output")
                                    OWC = thisAdapter.getDeviceContainer(DeviceID)
                                    ' The generic container is narrowed to the DS2413 type at run
                                    ' time, as Option Strict Off allows.
                                    dualA = OWC

1022:                               .OWC = OWC

1032:                               .Present = dualA.isPresent()
                                    ' Read, latch set and write happen only when isPresent reports
                                    ' the device on the bus.
                                    If .Present Then
952:                                    ReturnValue = dualA.readDevice()

962:                                    If (Err.Number <> 0) Then
972:                                        .Present = False
982:                                        sFeedback = sFeedback & " " & DeviceID & " Not Present / " & Err.Description
992:                                        Err.Clear()
                                        ' The adapter is released before the jump because Exit1
                                        ' skips the release after the Select.
                                        thisAdapter.endExclusive()
1002:                                       GoTo Exit1
1012:                                   End If
                                        ' Polarity comes from iChannel here, so each of the two
                                        ' channels can be reversed on its own.
                                        bLatchOn = CBool((Value And Not .ReversePolarity(iChannel)) Or (Not Value And .ReversePolarity(iChannel)))
                                        ' Logged before the write so the requested physical level
                                        ' can be compared with the confirmation log below.
                                        Call ShowTime("DS2413 Output Value=" & bLatchOn & ", Channel=" & iChannel)
1042:                                   dualA.setLatchState(iChannel, bLatchOn, False, ReturnValue)
1052:                                   dualA.writeDevice(ReturnValue)
1062:                                   ReturnValue = Nothing
1072:                                   OWC = Nothing

1082:                                   If Err.Number <> 0 Then
1092:                                       eDescription = Err.Description & " at " & Erl()
1102:                                       FormatError(DeviceID, eDescription)
1112:                                       Call ShowTime("OneWireOutput(3A): ")
1142:                                   End If
1152:                                   On Error GoTo ErrorHandler
1162:                                   On Error GoTo ErrorHandler
1172:                                   bSameState = CBool(.IsOn(iChannel) = Value)
1212:                                   DS2413(thisAdapter, DeviceID, aAdapterID, iChannel)
                                        ' IsOn(iChannel) now reflects the state read back by
                                        ' DS2413, which the check below compares with bLatchOn.
                                        Call ShowTime("DS2413 Output Confirm=" & bLatchOn & ", Channel=" & iChannel & ", isOn=" & .IsOn(iChannel))
1232:                                   If .IsOn(iChannel) <> bLatchOn Then
1242:                                       If DS9097Queue <> "" Then
1252:                                           DS9097Queue = DS9097Queue & Chr(0)
1262:                                       End If
1272:                                       DS9097Queue = DS9097Queue & DeviceID & _
                                                "," & Value & "," & iChannel & "," & (iRetry + 1)
1282:                                   Else
                                            ' The source address ends in "." and the channel, so
                                            ' each channel reports as its own endpoint. The uID
                                            ' number is Index * 8 + channel, for example Index 3
                                            ' and channel 1 give 25.
                                            If bSameState = True Then
1322:                                           eMessage = "." & iChannel

1342:                                           hs.SendXap("", "xAPBSC.event", "output.state", xAPModule.IncludeContent(oSensor, iChannel, False), _
                                                    "xapmcs1Wire_" & oSensor(iChannel) & "." & .serialNumber & "." & Replace(DeviceTypeName(jRelay), " ", "") & eMessage, _
                                                    xAPModule.uID(ToLongHex(.Index * 8 + iChannel)))
1352:                                       End If
                                        End If
                                    End If
                                ' Every family code not matched above is handled through the
                                ' DS2406 container type.
                                Case Else
                                    OWC = thisAdapter.getDeviceContainer(DeviceID)
                                    ' The narrowing cast to the DS2406 type happens at run time
                                    ' under Option Strict Off.
                                    oDS2406 = OWC

1021:                               .OWC = OWC

1031:                               .Present = oDS2406.isPresent()
                                    ' Nothing is written, queued or announced when the device does
                                    ' not answer isPresent.
                                    If .Present Then
951:                                    ReturnValue = oDS2406.readDevice()

961:                                    If (Err.Number <> 0) Then
971:                                        .Present = False
981:                                        sFeedback = sFeedback & " " & DeviceID & " Not Present / " & Err.Description
991:                                        Err.Clear()
                                        ' Released here because the jump to Exit1 passes over the
                                        ' release after the Select.
                                        thisAdapter.endExclusive()
1001:                                       GoTo Exit1
1011:                                   End If
                                        ' Per-channel polarity, as in the DS2413 case: Value True
                                        ' with ReversePolarity(iChannel) True sets the latch off.
                                        bLatchOn = CBool((Value And Not .ReversePolarity(iChannel)) Or (Not Value And .ReversePolarity(iChannel)))
1041:                                   oDS2406.setLatchState(iChannel, bLatchOn, False, ReturnValue)
1051:                                   oDS2406.writeDevice(ReturnValue)
1061:                                   ReturnValue = Nothing
1071:                                   OWC = Nothing

1081:                                   If Err.Number <> 0 Then
1091:                                       eDescription = Err.Description & " at " & Erl()
1101:                                       FormatError(DeviceID, eDescription)
1111:                                       Call ShowTime("OneWireOutput(1): ")
1141:                                   End If
1151:                                   On Error GoTo ErrorHandler
1161:                                   On Error GoTo ErrorHandler
1171:                                   bSameState = CBool(.IsOn(iChannel) = Value)
1211:                                   DS2406(thisAdapter, DeviceID, aAdapterID, iChannel)
1231:                                   If .IsOn(iChannel) <> bLatchOn Then
1241:                                       If DS9097Queue <> "" Then
1251:                                           DS9097Queue = DS9097Queue & Chr(0)
1261:                                       End If
1271:                                       DS9097Queue = DS9097Queue & DeviceID & "," & Value & "," & iChannel & "," & (iRetry + 1)
1281:                                   Else
                                            ' Event only when the confirmed state matches and the
                                            ' stored state already equalled Value; otherwise a
                                            ' mismatch has been queued for retry above.
                                            If bSameState = True Then
1321:                                           eMessage = "." & iChannel

1341:                                           hs.SendXap("", "xAPBSC.event", "output.state", xAPModule.IncludeContent(oSensor, iChannel, False), _
                                                    "xapmcs1Wire_" & oSensor(iChannel) & "." & .serialNumber & "." & Replace(DeviceTypeName(jRelay), " ", "") & eMessage, _
                                                    xAPModule.uID(ToLongHex(.Index * 8 + iChannel)))
1351:                                       End If
                                        End If
                                    End If
1360:                       End Select
                        End If
                        ' Reached on normal completion and also when SelectHubBranch failed, so
                        ' the hold taken by beginExclusive is always given back on these paths.
                        thisAdapter.endExclusive()
1370:               End If
1380:           End If
1440:       End If
1450:   End With
        ' Only the paths that fall through reach this log and the tray reset; the jumps to Exit1
        ' and ErrorHandler go past them.
        Call ShowTime("Exit OneWireOutput")
        ' Clears the tray state set by ActivateTray at the start of the call.
        Call hs.DeActivateTray("xapmcs1Wire")
' Shared exit for the normal path, the failed-read jumps and ErrorHandler; clearing Err keeps a
' leftover error from reaching the caller.
Exit1:
1460:   Err.Clear()
1470:   Exit Sub

' Reached for errors raised while On Error GoTo ErrorHandler is active; Erl gives the numbered
' label nearest the failing statement.
ErrorHandler:
1480:   eDescription = Err.Description & " at " & Erl()
1500:   FormatError(DeviceID, eDescription)
1510:   ShowTime("OneWireOutput(2): ")
        ' Releases the adapter hold before resuming at Exit1, so later calls are not kept from
        ' taking exclusive use of it.
        If Not thisAdapter Is Nothing Then thisAdapter.endExclusive()
1590:   Resume Exit1
    End Sub

End Module
End Namespace
