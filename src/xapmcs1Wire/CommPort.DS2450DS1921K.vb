' Polls two kinds of 1-Wire devices through the com.dalsemi.onewire adapter: a four-channel A/D
' device (DS2450) and a temperature logger (DS1921K). Each function adds an address it has not
' seen before to SensorDictionary through AddSensor. It then reads the device memory into a page
' buffer, changes that buffer with container setters and writes it back. DS2450 turns voltages
' into analog values, switch states, a fuel gauge figure or a compass heading, and reports changes
' through FormatAnalog and FormatDiscrete. DS1921K acts only when the shared ThermocronInit or
' ThermocronDump flag is set and MissionAddress names its address. Both add text to the shared
' sFeedback, send faults from BuggerUp to FormatError and ShowTime, resume at CloseAddress, and
' return True when an error was seen.
Namespace xapmcs1Wire
Partial Module CommPort

    ''' <summary>
    ''' Device channels 0 to 3 map to sensor slots 2 to 5 (ch + 2), and slot 0 holds the derived
    ''' fuel gauge or compass value. Each call sets all four channels to 8-bit resolution and a 5.12
    ''' volt range, writes that back, then converts and reads each channel whose slot is
    ''' AnalogInput, or every channel when slot 0 is Compass or FuelGauge. A DS2450_VoltageMonitor
    ''' slot is therefore read only in the Compass and FuelGauge cases. A new sensor gets
    ''' AnalogInput on all four channel slots, so by default every channel is read.
    ''' </summary>
    Function DS2450(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
10:     On Error GoTo BuggerUp
20:     Dim CErrors As Boolean = False
        ' Loop counter, first over the four channels and later reused over the 16 compass table
        ' rows.
        Dim ch As Short
        Dim newValue As Boolean
        ' Threshold that a voltage monitor reading must exceed to count as on. With
        ' Calibration(slot, 1) = 9999 and Calibration(slot, 0) = 2.0, an on channel stays on above
        ' 1.8 volts and an off channel turns on only above 2.2 volts, which gives hysteresis. Any
        ' other Calibration(slot, 1) value is the "off" threshold, and Calibration(slot, 0) is the
        ' "on" threshold.
        Dim SwitchLevel As Single
        Dim pSensor As Sensor
        Dim owd As com.dalsemi.onewire.container.OneWireContainer
        Dim oDS2450 As com.dalsemi.onewire.container.OneWireContainer20
        ' Declared with upper bound 4, so it has five elements, of which indexes 0 to 3 hold the
        ' channel voltages for this call only.
        Dim VOut(4) As Single
        Dim sError As String
        ' Memory image from readDevice. The resolution and range setters change it before
        ' writeDevice, and the same buffer is then passed to doADConvert and getADVoltage.
        Dim pageBuffer() As SByte

30:     If Not (SensorDictionary.ContainsKey(address)) Then
40:         AddSensor(Adapter.getDeviceContainer(address), address, SensorTypes.DS2450, sPort)
50:         With SensorDictionary(address)
60:             .FunctionType(2) = SensorFunctions.AnalogInput
70:             .FunctionType(3) = SensorFunctions.AnalogInput
80:             .FunctionType(4) = SensorFunctions.AnalogInput
90:             .FunctionType(5) = SensorFunctions.AnalogInput
100:        End With
110:    End If

120:    pSensor = SensorDictionary(address)
130:    With pSensor

140:        On Error Resume Next

150:        If Not (.HubChannel < 0) Then
160:            .HubChannel = gHubChannel
170:        End If
180:        .HubDevice = gHubDevice

190:        owd = Adapter.getDeviceContainer(address)
200:        oDS2450 = owd
290:        .OWC = owd

300:        .Present = oDS2450.isPresent()
            ' An absent device gets no reads and no feedback. The flow falls through to
            ' CloseAddress with CErrors still False, unless an error was raised.
            If (.Present) Then

210:            pageBuffer = oDS2450.readDevice()
220:            If Err.Number <> 0 Then
230:                .Present = False
240:                sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
250:                CErrors = True
260:                Err.Clear()
270:                GoTo CloseAddress
280:            End If

                ' setting ADC resolution to 8 bits
310:            oDS2450.setADResolution(0, 8, pageBuffer)
320:            oDS2450.setADResolution(1, 8, pageBuffer)
330:            oDS2450.setADResolution(2, 8, pageBuffer)
340:            oDS2450.setADResolution(3, 8, pageBuffer)

                ' setting AD input range to 5.12 volts
350:            oDS2450.setADRange(0, 5.12, pageBuffer)
360:            oDS2450.setADRange(1, 5.12, pageBuffer)
370:            oDS2450.setADRange(2, 5.12, pageBuffer)
380:            oDS2450.setADRange(3, 5.12, pageBuffer)

                ' writing new control/status memory
390:            oDS2450.writeDevice(pageBuffer)

400:            sFeedback = sFeedback & " Voltage="

410:            For ch = 0 To 3
420:                If (.FunctionType(0) = SensorFunctions.Compass Or .FunctionType(0) = SensorFunctions.FuelGauge Or .FunctionType(ch + 2) = SensorFunctions.AnalogInput) Then
                        'Read status on channel
                        'This time we are going to take voltage readings

430:                    oDS2450.doADConvert(ch, pageBuffer)
440:                    VOut(ch) = CType(oDS2450.getADVoltage(ch, pageBuffer), Single)
450:                    sFeedback = sFeedback & VOut(ch) & ","

460:                    If .FunctionType(ch + 2) = SensorFunctions.DS2450_VoltageMonitor Then
470:                        If .Calibration(ch + 2, 1) = 9999 Then
480:                            If .IsOn(ch + 2) Then
490:                                SwitchLevel = 0.9 * .Calibration(ch + 2, 0)
500:                            Else
510:                                SwitchLevel = 1.1 * .Calibration(ch + 2, 0)
520:                            End If
530:                        Else
540:                            If .IsOn(ch + 2) Then
550:                                SwitchLevel = .Calibration(ch + 2, 0)
560:                            Else
570:                                SwitchLevel = .Calibration(ch + 2, 1)
580:                            End If
590:                        End If
600:                        newValue = (VOut(ch) > SwitchLevel)
610:                        If .ReversePolarity(ch + 2) Then
620:                            newValue = Not newValue
630:                        End If
                            ' Is the result different then the last reading
640:                        If newValue <> .IsOn(ch + 2) Or .NewDevice(ch + 2) Then
                                ' Saving state
650:                            .NewDevice(ch + 2) = False
660:                            .IsOn(ch + 2) = newValue
670:                            If newValue Then
680:                                .Value(ch + 2) = "1"
690:                            Else
700:                                .Value(ch + 2) = "0"
710:                            End If

                                ' Has this device and channel sent a discrete packet
                                ' recently, or for any reason should it be forced to send one?
720:                            FormatDiscrete(pSensor, ch + 2, .Index * 8, ch + 2)
730:                        End If
740:                    Else
750:                        If .FunctionType(ch + 2) = SensorFunctions.AnalogInput Then
760:                            If .Value(ch + 2) <> CStr(VOut(ch)) Then
770:                                .Value(ch + 2) = VOut(ch)
                                    ' Has this device and channel sent an analog packet
                                    ' recently, or for any reason should it be forced to send one?
780:                                FormatAnalog(pSensor, ch + 2, .Index * 8 + 2 + ch, ch + 2)
790:                            End If

800:                        End If
810:                    End If
820:                End If
830:            Next
840:            If Err.Number <> 0 Then
850:                sError = Err.Description & " at " & Erl()
860:                FormatError(address, sError)
870:                ShowTime(" DS2450(1): ")
900:                CErrors = True
910:            End If
920:            On Error GoTo BuggerUp

930:            If .FunctionType(0) = SensorFunctions.FuelGauge Then
940:                Dim sNewValue As String = Math.Round(14.0 - CSng(.Value(2)) * 4 + .Calibration(0, 0), 2)
950:                If .Value(0) <> sNewValue Then
960:                    .Value(0) = sNewValue
970:                    FormatAnalog(pSensor, 0, .Index * 8, "")
980:                End If

990:            Else

1000:               Dim BestMatch As Short = 16
                    ' Reached whenever slot 0 is not a fuel gauge. After scaling by
                    ' gds2450voltage, the first of the 16 conv_table rows whose four values all
                    ' lie within 0.25 of the readings wins. With no match, BestMatch stays 16 and
                    ' Value(0) is left untouched. A matching row index becomes 16 minus the index,
                    ' is rotated by NorthDirection with wrap into 0 to 15, and each step is 22.5
                    ' degrees. For example, row 4 with NorthDirection 14 gives 12 - 14 + 16 = 14,
                    ' which is 315 degrees before Calibrate.
                    VOut(0) = VOut(0) * gds2450voltage
                    ' The scaling happens after the channel loop, so sFeedback and the AnalogInput
                    ' slot values keep the unscaled voltages. Only the compass match sees the
                    ' scaled ones.
                    VOut(1) = VOut(1) * gds2450voltage
                    VOut(2) = VOut(2) * gds2450voltage
                    VOut(3) = VOut(3) * gds2450voltage

1010:               For ch = 0 To 15
1020:                   If VOut(0) <= conv_table(ch)(0) + 0.25 And VOut(0) >= conv_table(ch)(0) - 0.25 And _
                            VOut(1) <= conv_table(ch)(1) + 0.25 And VOut(1) >= conv_table(ch)(1) - 0.25 And _
                            VOut(2) <= conv_table(ch)(2) + 0.25 And VOut(2) >= conv_table(ch)(2) - 0.25 And _
                            VOut(3) <= conv_table(ch)(3) + 0.25 And VOut(3) >= conv_table(ch)(3) - 0.25 Then
1030:                       BestMatch = ch
1040:                       Exit For
1050:                   End If
1060:               Next
1070:               If BestMatch <> 16 Then
1080:                   BestMatch = (16 - BestMatch)
1090:                   If BestMatch - NorthDirection < 0 Then
1100:                       BestMatch = BestMatch - NorthDirection + 16
1110:                   Else
1120:                       BestMatch = BestMatch - NorthDirection
1130:                   End If
1140:                   Dim iDegrees As Short
1150:                   iDegrees = BestMatch * 22.5
1160:                   iDegrees = CInt(CommPort.Calibrate(address, CStr(iDegrees), 0))
1170:                   .Port = sPort
1190:                   If .Value(0) <> CStr(iDegrees) Then
1200:                       .Value(0) = CStr(iDegrees)
1210:                       FormatAnalog(pSensor, 0, .Index * 8, "")
1220:                   End If
1230:               End If


1240:           End If
            End If
1250:   End With
' Reached from the normal end, from the readDevice failure jump, and from BuggerUp's Resume. It
' drops the references and returns CErrors.
CloseAddress:
1260:   pSensor = Nothing
1270:   owd = Nothing
        oDS2450 = Nothing
1280:   pageBuffer = Nothing

1290:   DS2450 = CErrors
1300:   Exit Function

' Erl returns the last numeric line label executed. An error in an unlabelled statement, such as
' the VOut scaling, reports the nearest earlier number. After reporting, the handler sets the
' error result and resumes at the cleanup label.
BuggerUp:
1310:   sError = Err.Description & " at " & Erl()
1320:   FormatError(address, sError)
1330:   ShowTime(" DS2450: ")
1360:   CErrors = True
1370:   Resume CloseAddress
    End Function
    ''' <summary>
    ''' Does nothing to the device unless ThermocronInit or ThermocronDump is set for it (its
    ''' MissionAddress), and each flag is cleared on use so every request runs once. Returns True
    ''' if an error occurred.
    ''' </summary>
    Function DS1921K(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean

10:     On Error GoTo BuggerUp
        ' Starts False, so the function returns False unless one of the error paths sets it.
        Dim CErrors As Boolean
        ' Late-bound Object, so getSize and getAt are resolved at run time on whatever
        ' getTemperatureLog returns.
        Dim TemperatureLog As Object
        ' Resized to exactly one slot per log entry, then joined with commas for the dump log
        ' line.
        Dim Temperatures() As String
        ' Holds the semicolon-separated pieces of the second ini field. Indexes 0 to 11 are read
        ' in the order of the Default variables below.
        Dim Temp As Object
        Dim sTemperature As String
        Dim LastEntry As Short
        Dim LogIndex As Short
        Dim owd As com.dalsemi.onewire.container.OneWireContainer
        Dim oDS1921 As com.dalsemi.onewire.container.OneWireContainer21
        ' Clamped to 1 to 255 before it reaches enableMission. A missing or zero value becomes 1.
        Dim DefaultMissionSampleRate As Short
        ' When MetricTemp is off, the Fahrenheit value is converted to Celsius and rounded to a whole
        ' number before clamping to -40 to 85, so 175 becomes 79.
        Dim DefaultMissionLowThreshold As Short
        ' Passed to setTemperatureAlarm with 2, and the low threshold with 4. Both are clamped to
        ' -40 to 85 after any Fahrenheit conversion.
        Dim DefaultMissionHighThreshold As Short
        ' Clamped to 1 to 7 before use in setClockAlarm.
        Dim DefaultAlarmDay As Short
        ' Second and minute are reduced with Mod 60 and hour with Mod 24, so a configured second
        ' of 75 becomes 15 and an hour of 25 becomes 1.
        Dim DefaultAlarmSecond As Short
        Dim DefaultAlarmMinute As Short
        Dim DefaultAlarmHour As Short
        ' Passed unchanged to setMissionStartDelay. The default profile uses 0.
        Dim DefaultMissionStart As Short
        Dim DefaultMissionRollover As Boolean
        Dim DefaultAlarmFrequency As Short
        ' When True, the device clock is set from the host's current time through
        ' VBDateToUnixTime(Now()).
        Dim DefaultSetClock As Boolean
        ' Only when True are the clock alarm values and the alarm enable written into the buffer.
        ' Otherwise the alarm day, time and frequency are computed but not used.
        Dim DefaultClockAlarm As Boolean
        Dim pageBuffer() As SByte

20:     If Not (SensorDictionary.ContainsKey(address)) Then
30:         AddSensor(Adapter.getDeviceContainer(address), address, SensorTypes.DS1921K, sPort)
40:     End If

50:     With SensorDictionary(address)
60:         If ThermocronInit And MissionAddress = address & gSensorTypeSuffix(SensorTypes.DS1921K) Then
                ' Reads the Devices entry for the address plus the DS1921K suffix, with quotes
                ' removed, split on commas. With twelve or more semicolon pieces in field 1, all
                ' twelve are parsed. With fewer, the built-in profile is used. With no field 1 at
                ' all, every Default keeps its zero or False value, and the clamps then raise the
                ' sample rate and alarm day to 1.
                Dim IniFields As Object
70:             IniFields = Split(Replace(hs.GetIniSetting("Devices", address & gSensorTypeSuffix(SensorTypes.DS1921K), "", "xapmcs1Wire.ini"), """", ""), ",")
80:             Dim DblName As Short = 1
90:             If UBound(IniFields) > 0 Then
100:                Temp = Split(IniFields(1), ";")
110:                If UBound(Temp) > 10 Then
120:                    DefaultMissionSampleRate = CShort(Temp(0))
130:                    DefaultMissionLowThreshold = CShort(Temp(1))
140:                    DefaultMissionHighThreshold = CShort(Temp(2))
150:                    DefaultAlarmDay = CShort(Temp(3))
160:                    DefaultAlarmSecond = CShort(Temp(4))
170:                    DefaultAlarmMinute = CShort(Temp(5))
180:                    DefaultAlarmHour = CShort(Temp(6))
190:                    DefaultMissionStart = CShort(Temp(7))
200:                    DefaultMissionRollover = CBool(Temp(8))
210:                    DefaultAlarmFrequency = CShort(Temp(9))
220:                    DefaultSetClock = CBool(Temp(10))
230:                    DefaultClockAlarm = CBool(Temp(11))
240:                Else
250:                    DefaultMissionSampleRate = 1
260:                    DefaultMissionLowThreshold = 0
270:                    DefaultMissionHighThreshold = 175
280:                    DefaultAlarmDay = 1
290:                    DefaultAlarmSecond = 1
300:                    DefaultAlarmMinute = 1
310:                    DefaultAlarmHour = 1
320:                    DefaultMissionStart = 0
330:                    DefaultMissionRollover = False
340:                    DefaultAlarmFrequency = 1
350:                    DefaultSetClock = True
360:                    DefaultClockAlarm = False
370:                End If

380:            End If
390:            hsWritelog("syneTec", "DS1921 " & address & " has not been assigned a mission profile")
400:            ThermocronInit = False
410:            If DefaultMissionSampleRate < 1 Then DefaultMissionSampleRate = 1
420:            If DefaultMissionSampleRate > 255 Then DefaultMissionSampleRate = 255
430:            If Not MetricTemp Then
440:                DefaultMissionLowThreshold = (DefaultMissionLowThreshold - 32) / 1.8
450:                DefaultMissionHighThreshold = (DefaultMissionHighThreshold - 32) / 1.8
460:            End If
470:            If DefaultMissionLowThreshold < -40 Then DefaultMissionLowThreshold = -40
480:            If DefaultMissionLowThreshold > 85 Then DefaultMissionLowThreshold = 85
490:            If DefaultMissionHighThreshold < -40 Then DefaultMissionHighThreshold = -40
500:            If DefaultMissionHighThreshold > 85 Then DefaultMissionHighThreshold = 85
510:            If DefaultAlarmDay < 1 Then DefaultAlarmDay = 1
520:            If DefaultAlarmDay > 7 Then DefaultAlarmDay = 7
530:            DefaultAlarmSecond = DefaultAlarmSecond Mod 60
540:            DefaultAlarmMinute = DefaultAlarmMinute Mod 60
550:            DefaultAlarmHour = DefaultAlarmHour Mod 24

560:            owd = Adapter.getDeviceContainer(address)
570:            oDS1921 = owd
680:            .OWC = owd

690:            .Present = oDS1921.isPresent()
                ' When the device is absent, nothing is programmed. ThermocronInit is already
                ' cleared, so the request is spent without a retry and without an error result.
                If .Present Then
                    ' The existing mission is stopped and memory cleared before readDevice, so the
                    ' buffer reflects the cleared device. All settings go into that buffer,
                    ' writeDevice stores them, and only then does enableMission start logging at
                    ' the clamped sample rate.
                    oDS1921.disableMission()
590:                oDS1921.clearMemory()

600:                pageBuffer = oDS1921.readDevice()
610:                If Err.Number <> 0 Then
620:                    .Present = False
630:                    sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
640:                    CErrors = True
650:                    Err.Clear()
660:                    GoTo CloseAddress
670:                End If
700:                oDS1921.setFlag(526, 8, DefaultMissionRollover, pageBuffer)

710:                oDS1921.setTemperatureAlarm(2, DefaultMissionHighThreshold, pageBuffer)
720:                oDS1921.setTemperatureAlarm(4, DefaultMissionLowThreshold, pageBuffer)

730:                If DefaultClockAlarm Then
740:                    oDS1921.setClockAlarm(DefaultAlarmHour, DefaultAlarmMinute, DefaultAlarmSecond, DefaultAlarmDay, DefaultAlarmFrequency, pageBuffer)
750:                    oDS1921.setClockAlarmEnable(True, pageBuffer)
760:                End If

770:                If DefaultSetClock Then
780:                    oDS1921.setClock(VBDateToUnixTime(Now()), pageBuffer)
790:                End If

800:                oDS1921.setMissionStartDelay(DefaultMissionStart, pageBuffer)
810:                oDS1921.setClockRunEnable(True, pageBuffer)

                    ' Writing device with new mission information
820:                oDS1921.writeDevice(pageBuffer)

                    ' Enabling mission
830:                oDS1921.enableMission(DefaultMissionSampleRate)
                End If

840:            Else

                    ' The flag is cleared before any device access, so a failed dump is not
                    ' retried until requested again. Readings are decoded in Celsius and converted
                    ' with * 1.8 + 32 when MetricTemp is off, so 25 becomes 77. Temperatures has one
                    ' slot per log entry, and the dump goes to the message log with the sample rate.
                    If ThermocronDump And MissionAddress = address & gSensorTypeSuffix(SensorTypes.DS1921K) Then

850:                    ThermocronDump = False
561:                    owd = Adapter.getDeviceContainer(address)
571:                    oDS1921 = owd
960:                    .OWC = owd

970:                    .Present = oDS1921.isPresent()
880:                    pageBuffer = oDS1921.readDevice()
890:                    If Err.Number <> 0 Then
900:                        .Present = False
910:                        sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
920:                        CErrors = True
930:                        Err.Clear()
940:                        GoTo CloseAddress
950:                    End If
990:                    Dim SampleRate As Short = oDS1921.getSampleRate(pageBuffer)

                        'Read temperature log on device
1000:                   TemperatureLog = oDS1921.getTemperatureLog(pageBuffer)
1010:                   If TemperatureLog.getSize() > 0 Then

1020:                       ReDim Temperatures(TemperatureLog.getSize() - 1)
1030:                       LastEntry = -1
1040:                       If SensorDictionary.ContainsKey(address) Then
1050:                           For LogIndex = 0 To TemperatureLog.getSize() - 1
1060:                               sTemperature = oDS1921.decodeTemperature(TemperatureLog.getAt(LogIndex))
1070:                               If MetricTemp = False Then
1080:                                   sTemperature = (CSng(sTemperature) * 1.8) + 32
1090:                               End If
1100:                               Temperatures(LogIndex) = sTemperature
1110:                           Next
1115:                           hsWritelog("syneTec", "Thermochron dump (" & address & "), sample rate " & SampleRate & ": " & Join(Temperatures, ","))
1120:                       Else
1130:                           hsWritelog("syneTec", "Thermochron dump not able to find database table to save data for device (" & address & ")")
1140:                       End If
1150:                   End If
1160:               End If
            End If
1170:   End With
' Shared exit for success, the readDevice failure jump and BuggerUp. It releases the container
' references and returns CErrors.
CloseAddress:

1180:   owd = Nothing
        oDS1921 = Nothing
1190:   pageBuffer = Nothing
1200:   DS1921K = CErrors

1210:   Exit Function

' Handles any error raised under On Error GoTo, which covers the whole function. It logs the
' description with the Erl line number through FormatError and ShowTime, then resumes at the
' cleanup label with the error result set.
BuggerUp:
1220:   Dim lError As String = Err.Description & " at " & Erl()
1230:   FormatError(address, lError)
1240:   ShowTime(" DS1921K Progress ")
1270:   CErrors = True
1280:   Resume CloseAddress


    End Function

End Module
End Namespace
