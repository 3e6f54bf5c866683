' Polls two kinds of 1-Wire devices through the adapter and turns their raw readings into
' per-channel values on a shared Sensor record kept in SensorDictionary under the device address.
' Each function registers the address with default slot settings on first sight, then reads the
' device state buffer once and hands that buffer to the container's convert and get calls. Changed
' values are stored as strings in the sensor's Value slots and passed to FormatAnalog or
' FormatDiscrete with an index of Index*8 plus the slot. Readings are also appended to the shared
' sFeedback text. Each function returns True when an error was caught.
Option Strict Off
Option Explicit On

Imports com.dalsemi.onewire.adapter
Imports com.dalsemi.onewire.container

Namespace xapmcs1Wire
    Partial Module CommPort

        ''' <summary>
        ''' Reads a device through OneWireContainer26 and updates slots 0 to 6 of its Sensor
        ''' according to each slot's FunctionType code. Hardware faults inside the Resume Next
        ''' region are collected and logged at two checkpoints rather than aborting the function.
        ''' </summary>
        Public Function DS2438(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
10:         On Error GoTo DeclareError
20:         Dim bError As Boolean = False
30:         Dim newVoltage, voltage, temperature, reading As Single
            ' The humidity value is filtered against spikes. If the stored value minus the new
            ' value is more than 10% of the stored value, the new value is held back once and
            ' DataFiltered is set. For example, with 50 stored and 40 read, 50-40=10 is more than
            ' 5, so 50 is kept. The next differing reading is then accepted whatever its size, and
            ' the flag is cleared. Humidity that calibrates below MinimumHumidity or above 100 is
            ' forced to 100.
            Dim humidity, newValue As Integer
            ' CalibrationFactor is Calibration(5,0) and multiplies the rounded sense-resistor
            ' current. A factor of 0 leaves the raw current unchanged.
            Dim value, current, CalibrationFactor, newDirection As Single
            ' Discrete slots (code 11) switch with hysteresis. When Calibration(slot,1) is 9999,
            ' the switch points are 0.9 and 1.1 times Calibration(slot,0). With 2.0 stored, an on
            ' slot turns off below 1.8 and an off slot turns on above 2.2. Otherwise
            ' Calibration(slot,0) is the threshold while on and Calibration(slot,1) while off.
            ' NewDevice forces the first result to be reported.
            Dim newState As Boolean
            ' errText carries Erl(), which reports the numeric line labels, so renumbering those
            ' labels changes the logged error locations.
            Dim errText, sAddress As String
            ' The Sensor object persists between calls, so IsOn, NewDevice, DataFiltered and the
            ' Value strings carry state from one poll to the next.
            Dim Sensor As Sensor
            Dim owd As OneWireContainer
            ' setFlag(1, True) is called on this container before the state buffer is read.
            Dim container26 As OneWireContainer26
            ' State buffer returned by readDevice. Each doXConvert call updates it and the
            ' matching getter reads from it, so the order must be readDevice, then convert, then
            ' get.
            Dim t() As SByte

            ' First sight of an address sets the slot defaults: humidity in slot 0, temperature in
            ' slot 1, analog A/D voltage in slots 2 to 4, current in slot 5, and a discrete
            ' threshold in slot 6. Existing sensors keep whatever codes they already have.
            If SensorDictionary.ContainsKey(address) = False Then
40:             AddSensor(Adapter.getDeviceContainer(address), address, 6, sPort)
50:             With SensorDictionary.Item(address)
60:                 .FunctionType(0) = 6
70:                 .FunctionType(1) = 0
80:                 .FunctionType(2) = 20
90:                 .FunctionType(3) = 20
100:                .FunctionType(4) = 20
110:                .FunctionType(5) = 35
120:                .FunctionType(6) = 11
130:            End With
140:        End If

150:        Sensor = SensorDictionary.Item(address)

160:        With Sensor
170:            On Error Resume Next
180:            If Not (.HubChannel < 0) Then
190:                .HubChannel = gHubChannel
200:            End If
210:            .HubDevice = gHubDevice
220:            .Port = sPort
240:            sAddress = address
250:            owd = Adapter.getDeviceContainer(address)
260:            container26 = CType(owd, OneWireContainer26)
270:            container26.setFlag(1, True)
360:            .OWC = owd
230:            .Present = container26.isPresent()
                ' If readDevice raises an error, the sensor is marked absent, the error is cleared
                ' and the function jumps straight to cleanup, returning True. Temperature is also
                ' computed when slot 6 is code 11, because the slot 6 threshold compares against
                ' reading. Reading ends up holding the temperature, or the scaled current when
                ' slot 5 is code 35, since that block runs later.
                If .Present Then
280:                t = container26.readDevice()
290:                If Err.Number Then
300:                    .Present = False
310:                    sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
320:                    bError = True
330:                    Err.Clear()
340:                    GoTo LeaveFast
350:                End If
380:                If .FunctionType(1) = 0 Or .FunctionType(6) = 11 Then
390:                    container26.doTemperatureConvert(t)
400:                    temperature = container26.getTemperature(t)
410:                    If MetricTemp = False Then
420:                        temperature = CSng(temperature * 1.8 + 32)
430:                    End If
440:                    temperature = Calibrate(sAddress, CStr(temperature), 1)
450:                    reading = temperature
460:                    If (.Value(1) <> CStr(temperature)) And .FunctionType(1) = 0 Then
470:                        .Value(1) = CStr(temperature)
480:                        FormatAnalog(Sensor, 1, (.Index * 8) + 1, "1")
490:                    End If
500:                End If
510:                If .FunctionType(0) = 6 Then
520:                    container26.doHumidityConvert(t)
530:                    humidity = CShort(container26.getHumidity(t))
540:                    humidity = Calibrate(sAddress, CStr(humidity), 0)
550:                    If (humidity < MinimumHumidity) Or (humidity > 100) Then
560:                        humidity = 100
570:                    End If
580:                    If (.Value(0) <> CStr(humidity)) Then
590:                        If Not (.DataFiltered) Then
600:                            If (Val(.Value(0)) - humidity) > (CSng(Val(.Value(0))) * 0.1) Then
610:                                .DataFiltered = True
620:                            Else
630:                                .Value(0) = CStr(humidity)
640:                                FormatAnalog(Sensor, 0, .Index * 8, "")
650:                                .DataFiltered = False
660:                            End If
670:                        Else
680:                            .Value(0) = CStr(humidity)
690:                            FormatAnalog(Sensor, 0, .Index * 8, "")
700:                            .DataFiltered = False
710:                        End If
720:                    End If
730:                End If
740:                If Err.Number Then
750:                    errText = Err.Description & " at " & Erl()
760:                    FormatError(address, errText)
770:                    StatusASP.ShowTime(" DS2438(1): ")
800:                    bError = True
810:                End If
820:                On Error GoTo DeclareError
830:                sFeedback = sFeedback & " Temperature=" & temperature & " Humidity=" & humidity & " Voltage="
840:                On Error Resume Next
850:                For i As Int16 = 0 To 2
860:                    If (.FunctionType(i + 2) = 11) Or (.FunctionType(i + 2) = 20) Then
870:                        container26.doADConvert(i, t)
880:                        voltage = container26.getADVoltage(i, t)
890:                        sFeedback = sFeedback & " " & CStr(Math.Round(CDbl(voltage), 2))
900:                        If (.FunctionType(i + 2) = 11) Then
910:                            If (.Calibration(i + 2, 1) = 9999) Then
920:                                If (.IsOn(i + 2)) Then
930:                                    newVoltage = 0.9 * .Calibration(i + 2, 0)
940:                                Else
950:                                    newVoltage = 1.1 * .Calibration(i + 2, 0)
960:                                End If
970:                            Else
980:                                If (.IsOn(i + 2)) Then
990:                                    newVoltage = .Calibration(i + 2, 0)
1000:                               Else
1010:                                   newVoltage = .Calibration(i + 2, 1)
1020:                               End If
1030:                           End If
1040:                           newState = (voltage > newVoltage)
1050:                           If .ReversePolarity(i + 2) Then
1060:                               newState = Not newState
1070:                           End If
1080:                           If (newState <> .IsOn(i + 2)) Or (.NewDevice(i + 2)) Then
1090:                               .NewDevice(i + 2) = False
1100:                               .IsOn(i + 2) = newState
1110:                               If newState Then
1120:                                   .Value(i + 2) = "1"
1130:                               Else
1140:                                   .Value(i + 2) = "0"
1150:                               End If
1160:                               FormatDiscrete(Sensor, i + 2, (.Index * 8), CStr(i + 2))
1170:                           End If
1180:                       Else
1190:                           If (.Value(i + 2) <> CStr(voltage)) Then
1200:                               .Value(i + 2) = CStr(voltage)
1210:                               FormatAnalog(Sensor, i + 2, (.Index * 8) + i + 2, CStr(i + 2))
1220:                           End If
1230:                       End If
1240:                   End If
1250:               Next

1260:               If .FunctionType(0) = 8 Then
1270:                   value = CSng(.Value(3)) * nBaroCalibrationSlope + nBaroCalibrationOffset
                        ' Value(3) is the A/D voltage string stored by the channel loop for slot
                        ' 3. It is scaled by the barometer slope and offset before being passed
                        ' on.
                        ComputeBarometer(Sensor, value, 0, 8)
1290:
1300:
1310:
1320:
1261:               Else
                        ' Wind direction is derived from the channel voltages stored in Value(2)
                        ' and Value(3), so it depends on those slots being analog (code 20) for
                        ' the current poll.
                        If .FunctionType(0) = 1 Then
                            ' This guards the division by Value(2) against a zero or near-zero
                            ' voltage. When the guard fails, slot 0 is left unchanged.
                            If CDbl(.Value(2)) > 0.001 Then
                                ' For example, Value(2)=5, Value(3)=2 and NorthDirection2=0 give
                                ' 400*(2-0.25)/5 = 140, and 140 Mod 360 = 140. Mod keeps the north
                                ' offset from pushing the result past 360.
                                newDirection = ((400 * (CSng(.Value(3)) - 0.05 * CSng(.Value(2))) / CSng(.Value(2))) + CSng(NorthDirection2)) Mod 360
1161:                           newValue = CInt(Calibrate(address, CStr(newDirection), 0))
1171:                           .Port = sPort
1191:                           If (.Value(0) <> CStr(newValue)) Then
1201:                               .Value(0) = CStr(newValue)
1211:                               FormatAnalog(Sensor, 0, .Index * 8, "")
1221:                           End If
                            End If
1500:                   End If
                    End If

1340:               If .FunctionType(5) = 35 Then
1350:                   container26.setSenseResistor(0.000039)
1360:                   current = Math.Round(container26.getCurrent(t))
1370:                   CalibrationFactor = .Calibration(5, 0)
1380:                   StatusASP.ShowTime(" DS2438-Sunlight Raw Current =" & CStr(current) & ", CalFactor=" & CStr(CalibrationFactor) & ", PriorSunlight=" & .Value(5))
1410:                   If CalibrationFactor <> 0 Then
1420:                       current = current * CalibrationFactor
1430:                   End If
1440:                   reading = current
1450:                   sFeedback = sFeedback & " " & current
1460:                   If (.Value(5) <> CStr(current)) Then
1470:                       .Value(5) = CStr(current)
1480:                       FormatAnalog(Sensor, 5, (.Index * 8) + 5, "5")
1490:                   End If
                    End If

1510:               If (.FunctionType(6) = 11) Then
1520:                   If (.Calibration(6, 1) = 9999) Then
1530:                       If (.IsOn(6)) Then
1540:                           newVoltage = 0.9 * .Calibration(6, 0)
1550:                       Else
1560:                           newVoltage = 1.1 * .Calibration(6, 0)
1570:                       End If
1580:                   Else
1590:                       If (.IsOn(6)) Then
1600:                           newVoltage = .Calibration(6, 0)
1610:                       Else
1620:                           newVoltage = .Calibration(6, 1)
1630:                       End If
1640:                   End If
1650:                   newState = reading > newVoltage
1660:                   If .ReversePolarity(6) Then
1670:                       newState = Not newState
1680:                   End If
1690:                   If (newState <> .IsOn(6)) Or (.NewDevice(6)) Then
1700:                       .NewDevice(6) = False
1710:                       .IsOn(6) = newState
1720:                       If newState Then
1730:                           .Value(6) = "1"
1740:                       Else
1750:                           .Value(6) = "0"
1760:                       End If
1770:                       FormatDiscrete(Sensor, 6, (.Index * 8) + 6, "6")
1780:                   End If
1790:               End If

1800:               On Error GoTo DeclareError
1810:               If Err.Number Then
1820:                   errText = Err.Description & " at " & Erl()
1830:                   FormatError(address, errText)
1840:                   StatusASP.ShowTime(" DS2438(2): ")
1870:                   bError = True
1880:               End If
                End If
1890:       End With

' Shared exit for normal completion, a missing device and the error handler. It drops the device
' references and returns bError.
LeaveFast:
1900:       Sensor = Nothing
1910:       owd = Nothing
            container26 = Nothing
1920:       t = Nothing
1930:       DS2438 = bError
1940:       Exit Function

' This handles errors raised while On Error GoTo DeclareError is active. It logs the message with
' the Erl line label and resumes at cleanup without setting bError, so the return value is
' whatever bError held when the error occurred.
DeclareError:
1950:       errText = Err.Description & " at " & Erl()
1960:       FormatError(address, errText)
1970:       StatusASP.ShowTime(" DS2438(3): ")
2000:       Resume LeaveFast

        End Function

        ''' <summary>
        ''' Reads a device through OneWireContainer30, giving a moisture figure from current in slot
        ''' 0 and temperature in slot 1. The error handling, presence check and cleanup follow the
        ''' same pattern as DS2438.
        ''' </summary>
        Public Function DS2760(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
10:         On Error GoTo DeclareError
20:         Dim bError As Boolean = False
30:         Dim current, moisture, temperature As Single
            Dim errText, sAddress As String
            Dim Sensor As Sensor
            Dim owd As OneWireContainer
            Dim container30 As OneWireContainer30
            ' This buffer works as in DS2438: it is read once, then passed to each convert and get
            ' call.
            Dim t() As SByte

            ' A new address gets temperature in slot 1 and code 20 in slot 2. Slot 0 is left as
            ' AddSensor sets it, and the moisture branch runs only when that slot is 23.
            If SensorDictionary.ContainsKey(address) = False Then
40:             AddSensor(Adapter.getDeviceContainer(address), address, 23, sPort)
50:             With SensorDictionary.Item(address)
60:                 .FunctionType(1) = 0
70:                 .FunctionType(2) = 20
80:             End With
90:         End If

100:        Sensor = SensorDictionary.Item(address)

110:        With Sensor
120:            On Error Resume Next
130:            If Not (.HubChannel < 0) Then
140:                .HubChannel = gHubChannel
150:            End If
160:            .HubDevice = gHubDevice
170:            .Port = sPort
180:            sAddress = address
190:            owd = Adapter.getDeviceContainer(address)
200:            container30 = CType(owd, OneWireContainer30)
290:            .OWC = owd
300:            .Present = container30.isPresent()
                ' A readDevice failure marks the sensor absent and returns True through LeaveFast.
                ' Moisture is derived as (1.6 + current) * 100 - 50, so a current of -0.6 gives 50
                ' and a current of 0 gives 110, before calibration. The stored moisture is
                ' compared and saved as a value rounded to two places.
                If .Present Then
210:                t = container30.readDevice()
220:                If Err.Number Then
230:                    .Present = False
240:                    sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
250:                    bError = True
260:                    Err.Clear()
270:                    GoTo LeaveFast
280:                End If

310:                If .FunctionType(0) = 23 Then
320:                    container30.setResistorInternal()
330:                    current = container30.getCurrent(t)
                        ' CURRENT FLOW MEANS GETTING WETTER
340:                    moisture = CSng((1.6 + current) * 100 - 50)
350:                    moisture = Calibrate(sAddress, CStr(moisture), 0)
360:                    If .Value(0) <> Math.Round(CDbl(CStr(moisture)), 2) Then
370:                        .Value(0) = Math.Round(CDbl(CStr(moisture)), 2)
380:                        FormatAnalog(Sensor, 0, (.Index * 8), "")
390:                    End If
400:                End If

410:                If .FunctionType(1) = 0 Then
420:                    container30.doTemperatureConvert(t)
430:                    temperature = container30.getTemperature(t)
440:                    If MetricTemp = False Then
450:                        temperature = CSng(temperature * 1.8 + 32)
460:                    End If
470:                    temperature = CSng(Calibrate(sAddress, CStr(temperature), 1))
480:                    If (.Value(1) <> CStr(temperature)) Then
490:                        .Value(1) = CStr(temperature)
500:                        FormatAnalog(Sensor, 1, (.Index * 8) + 1, "1")
510:                    End If
520:                End If

530:                If Err.Number Then
540:                    errText = Err.Description & " at " & Erl()
550:                    FormatError(address, errText)
560:                    StatusASP.ShowTime(" DS2760(1): ")
590:                    bError = True
600:                End If
610:                On Error GoTo DeclareError
620:                sFeedback = sFeedback & " Temperature=" & temperature & " Current=" & current & " Moisture=" & moisture
630:                On Error Resume Next
640:                On Error GoTo DeclareError
650:                If Err.Number Then
660:                    errText = Err.Description & " at " & Erl()
670:                    FormatError(address, errText)
680:                    StatusASP.ShowTime(" DS2760(2): ")
710:                    bError = True
720:                End If
                End If
730:        End With

' This releases the container and buffer references and returns bError to the caller.
LeaveFast:
740:        Sensor = Nothing
750:        owd = Nothing
            container30 = Nothing
760:        t = Nothing
770:        DS2760 = bError
780:        Exit Function

' This logs the error with its Erl line label and resumes at cleanup. bError is not changed here.
DeclareError:
790:        errText = Err.Description & " at " & Erl()
800:        FormatError(address, errText)
810:        StatusASP.ShowTime(" DS2760(3): ")
840:        Resume LeaveFast

        End Function

    End Module
End Namespace
