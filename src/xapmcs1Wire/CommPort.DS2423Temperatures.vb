' Polls 1-Wire devices and turns their readings into sensor values for the rest of the module. The
' counter routine reads two hardware counters and routes each one, by its configured function
' type, to wind speed and gust maths or to the rain, gallon, watt, lightning and generic counter
' helpers. The two temperature routines read a probe, convert and calibrate the reading, and
' publish it. They also drive a discrete alarm channel whose hysteresis limit comes from the
' shared threshold function. Every routine first registers the device in the shared sensor
' dictionary if needed, and returns True when a read failed.
Option Strict Off
Option Explicit On
Namespace xapmcs1Wire
Partial Module CommPort

    ''' <summary>
    ''' Returns True when a counter read failed. New readings are published through the
    ''' Format/Compute helpers, and per-sensor state such as prior counts, gust maximum and
    ''' timestamps lives in the Sensor's Value and LastChange arrays between calls.
    ''' </summary>
    Public Function DS2423(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
        On Error GoTo DS2423Error
        ' Slots 0 and 2 hold the two hardware counters, and slots 5 and 6 mirror them. This lets
        ' FunctionType(5) and FunctionType(6) treat the same counts a second way.
        Dim Counters(6) As Long
        Dim ReportWind As Boolean
        Dim ReportError As Boolean
        Dim ccIndex As Short
        Dim ccItem As Short
        Dim nInterval As Integer
        Dim nItem As Single
        Dim oSensor As Sensor
        Dim oCounter As com.dalsemi.onewire.container.OneWireContainer
        Dim oDS2423 As com.dalsemi.onewire.container.OneWireContainer1D
        ' Lists the Counters/FunctionType indices that this call processes; the choice depends on
        ' the wind cadence below.
        Dim ccCounters() As Short
        Dim ccCounter As Short = 0
        Dim strValue As String
        Dim sError As String

        ReportError = False

        ' First sighting of this address sets default function types for slots 1 to 6.
        ' FunctionType(0) is not set here.
        If Not SensorDictionary.ContainsKey(address) Then
            AddSensor(Adapter.getDeviceContainer(address), address, 2, sPort)
            With SensorDictionary(address)
                .FunctionType(1) = 3
                .FunctionType(2) = 29
                .FunctionType(3) = 30
                .FunctionType(4) = 10
                .FunctionType(5) = 31
                .FunctionType(6) = 29
            End With
        End If
        oSensor = SensorDictionary.Item(address)

        With oSensor
            ' Resume Next stays active until the error handler is restored below, so the cast and
            ' both counter reads cannot jump to DS2423Error.
            On Error Resume Next
            If .HubChannel >= 0 Then .HubChannel = gHubChannel
            If .HubChannel < 0 Then .HubDevice = "" Else .HubDevice = gHubDevice ' a trunk device belongs to no hub
        End With


        oCounter = Adapter.getDeviceContainer(address)
        oDS2423 = oCounter
        oSensor.OWC = oCounter
        oSensor.Present = oDS2423.isPresent
        If Not oSensor.Present Then GoTo ExitDS2423

        ' If this read fails, the assignment is skipped and the Err check below marks the sensor
        ' absent.
        Counters(0) = oDS2423.readCounter(15)
        Counters(5) = Counters(0)

        If Err.Number Then
            oSensor.Present = False
            sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
            ReportError = True
            Err.Clear()
            GoTo ExitDS2423
        End If
        ' A failure here is logged and flagged, but processing continues with Counters(2) and
        ' Counters(6) left at zero.
        Counters(2) = oDS2423.readCounter(14)
        Counters(6) = Counters(2)
        If Err.Number Then
            sError = Err.Description & " at " & Erl()
            FormatError(address, sError)
            StatusASP.ShowTime(" DS2423 with progress(1): ")
            ReportError = True
        End If
        On Error GoTo DS2423Error

        sFeedback = sFeedback & " Counter=" & Counters(0) & "/" & Counters(2)

        With oSensor
            .Port = sPort
            ' Count is raised by 15000 on every call and compared with Poll. With Poll=60000,
            ' after a reset the full wind report happens on the fourth call, and calls one to
            ' three only update the gust.
            .Count = .Count + 15000
            ' Counters that are not wind report every slot on every call.
            If .FunctionType(0) <> 2 Then
                .Count = 0
                ReportWind = False
                ccCounters = New Short() {0, 2, 5, 6}
            Else
                If .Count >= .Poll Then
                    .Count = 0
                    ReportWind = False
                    ccCounters = New Short() {0, 5, 6}
                Else
                    ' Between full reports, only the gust maximum is refreshed, and only when
                    ' FunctionType(1) is 3. Otherwise the sensor falls back to a full report of
                    ' slots 0, 5 and 6.
                    ReportWind = True
                    If .FunctionType(1) = 3 Then
                        ccCounters = New Short() {0}
                    Else
                        ccCounters = New Short() {0, 5, 6}
                        ReportWind = False
                    End If
                End If
            End If
            For ccItem = 0 To UBound(ccCounters)
                ccIndex = ccCounters(ccItem)
                StatusASP.ShowTime(" DS2423 " & .serialNumber & " " & ccIndex & ", Type=" & .FunctionType(ccIndex))
                If .FunctionType(ccIndex) = 2 Then ' wind speed or gustmax
                    gWindSensorPresent = True
                    ' The gust interval is measured from LastChange(1), which is refreshed on
                    ' every call. The speed below uses LastChange(0), which only moves on full
                    ' reports.
                    nInterval = DateDiff(Microsoft.VisualBasic.DateInterval.Second, .LastChange(1), Now)
                    .LastChange(1) = Now
                    StatusASP.ShowTime("Wind Gust Counter=" & Counters(0) & ", Prior Counter=" & .Value(3) & ", Interval=" & nInterval & " seconds, " & "Calibration=" & nWindCalibration & ", Gust Max=" & .Value(1))
                    ' An impossible interval (clock step, or first run) resets the prior count to
                    ' the current one, so the computed delta becomes 0. The interval is forced to
                    ' 15 only to avoid dividing by zero.
                    If nInterval <= 0 Or nInterval >= SecondsPerDay Then nInterval = 15 : .Value(3) = Counters(0)
                    ' Example: prior count 1000, current 1050, interval 15 s, calibration 1 gives
                    ' 50 * 1.2265 / 15, about 4.09, which rounds to 4.
                    nItem = (Counters(0) - Val(.Value(3))) * 1.2265 / nInterval * nWindCalibration
                    If nItem < 0 Then nItem = 0
                    .Value(3) = Counters(0) & ""
                    If nItem > 150 Or nItem < 0 Then nItem = 0
                    If MetricWind = 1 Then
                        nItem = nItem * 0.44704 ' convert from mph to mps
                    ElseIf MetricWind = 2 Then
                        nItem = nItem / 1.152 ' convert from mph to knots
                    End If
                    nItem = Math.Round(nItem)
                    ' Value(1) holds the running gust maximum as a string, compared numerically
                    ' through Val.
                    If nItem > Val(.Value(1)) Then .Value(1) = nItem & ""
                    If Not ReportWind Then
                        nInterval = DateDiff(Microsoft.VisualBasic.DateInterval.Second, .LastChange(0), Now)
                        .LastChange(0) = Now
                        StatusASP.ShowTime("Wind Speed Counter=" & Counters(0) & ", Prior Counter=" & .Value(2) & ", Interval=" & nInterval & " seconds, " & "Calibration=" & nWindCalibration & ", Gust Max=" & .Value(1))
                        ' The same guard as for the gust, but the fallback interval is the poll
                        ' period in seconds.
                        If nInterval <= 0 Or nInterval >= SecondsPerDay Then nInterval = CInt(.Poll / 1000) : .Value(2) = Counters(0)
                        nItem = (Counters(0) - Val(.Value(2))) * 1.2265 / nInterval * nWindCalibration
                        If nItem < 0 Then nItem = 0
                        .Value(2) = Counters(0) & ""
                        If nItem > 150 Or nItem < 0 Then nItem = 0
                        If MetricWind = 1 Then
                            nItem = nItem * 0.44704 ' convert from mph to mps
                        ElseIf MetricWind = 2 Then
                            nItem = nItem / 1.152 ' convert from mph to knots
                        End If
                        nItem = Math.Round(nItem)
                        ' Values are compared as strings, so FormatAnalog runs only when the
                        ' rounded speed actually changes.
                        If .Value(0) <> nItem & "" Then
                            .Value(0) = nItem & ""
                            Call FormatAnalog(oSensor, 0, (.Index * 8), "")
                        End If
                        ' Value(7) remembers the last published gust. The gust channel is re-sent
                        ' only when the maximum differs, and then Value(1) is cleared to start the
                        ' next gust window.
                        If .Value(7) <> .Value(1) Then
                            Call FormatAnalog(oSensor, 1, (.Index * 8) + 1, "1")
                            .Value(7) = .Value(1)
                        End If
                        .Value(1) = 0 & ""
                    End If
                ElseIf .FunctionType(ccIndex) = 4 Then ' rain
                    ' Each non-wind type hands the raw count and the poll period in seconds to its
                    ' helper. The channel number is Index*8 plus the slot.
                    strValue = Counters(ccIndex)
                    Call ComputeRainCount(strValue, oSensor, .Poll / 1000, (.Index * 8) + ccIndex, sPort)
                ElseIf .FunctionType(ccIndex) = 29 Then ' gallon
                    strValue = Counters(ccIndex)
                    Call ComputeGallonCount(strValue, oSensor, .Poll / 1000, (.Index * 8) + ccIndex, sPort)
                ElseIf .FunctionType(ccIndex) = 31 Then ' watts
                    strValue = Counters(ccIndex)
                    Call ComputeWattCount(strValue, oSensor, .Poll / 1000, (.Index * 8) + ccIndex, sPort)
                ElseIf .FunctionType(ccIndex) = 10 Then ' Lightning Count
                    strValue = Counters(ccIndex)
                    Call ComputeLightningCount(strValue, oSensor, .Poll / 1000, (.Index * 8) + ccIndex, sPort)
                ElseIf .FunctionType(ccIndex) = 15 Then ' Generic Counter
                    strValue = Counters(ccIndex)
                    Call ComputeUser0Count(strValue, oSensor, .Poll / 1000, (.Index * 8) + ccIndex, sPort)
                ElseIf .FunctionType(ccIndex) = 17 Then ' Generic Counter 17 Not Zapped
                    strValue = Counters(ccIndex)
                    Call ComputeUser2Count(strValue, oSensor, .Poll / 1000, (.Index * 8) + ccIndex, sPort)
                End If
            Next ccItem
            ' When both hardware counters share a type, their sum is also reported on channel slot
            ' 4. For example, 120 and 30 give "150".
            If .FunctionType(0) = .FunctionType(2) Then
                If .FunctionType(0) = 4 Then 'Rain
                    strValue = CStr(Val(Counters(0)) + Val(Counters(2)))
                    Call ComputeRainCount(strValue, oSensor, .Poll / 1000, (.Index * 8) + 4, sPort)
                ElseIf .FunctionType(0) = 29 Then 'Gallon
                    strValue = CStr(Val(Counters(0)) + Val(Counters(2)))
                    Call ComputeGallonCount(strValue, oSensor, .Poll / 1000, (.Index * 8) + 4, sPort)
                ElseIf .FunctionType(0) = 31 Then 'Watt
                    strValue = CStr(Val(Counters(0)) + Val(Counters(2)))
                    Call ComputeWattCount(strValue, oSensor, .Poll / 1000, (.Index * 8) + 4, sPort)
                ElseIf .FunctionType(0) = 10 Then 'Lightning
                    strValue = CStr(Val(Counters(0)) + Val(Counters(2)))
                    Call ComputeLightningCount(strValue, oSensor, .Poll / 1000, (.Index * 8) + 4, sPort)
                End If
            End If

        End With
' Reached on normal completion, on an absent device and from the handler. It returns the
' accumulated error flag.
ExitDS2423:
        oCounter = Nothing
        oDS2423 = Nothing
        DS2423 = ReportError
        Exit Function

' Logs the failure and exits. Unlike DS1920, this handler leaves ReportError unchanged.
DS2423Error:
        sError = Err.Description & " at " & Erl()
        FormatError(address, sError)
        StatusASP.ShowTime(" DS2423 with progress(2): ")
        Resume ExitDS2423


    End Function

    '' Common module temperature string Function for various protocols
    Function DS18B20(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
        ' Reads the temperature probe, applies its configured resolution, and publishes the
        ' temperature on slot 0 and a threshold alarm on slot 1. Returns True on read or
        ' conversion failure.
        On Error GoTo DS18B20Error

        Dim ReportError As Boolean = False
        Dim Alarm As Boolean
        Dim setting As Single
        Dim oSensor As Sensor
        Dim oOWC As com.dalsemi.onewire.container.OneWireContainer
        Dim oDS18B20 As com.dalsemi.onewire.container.OneWireContainer28
        Dim sError As String
        Dim state As SByte()
        Dim nTemperature As Single

        ' New sensors get FunctionType(1)=11, which makes the temperature branch below run.
        If Not SensorDictionary.ContainsKey(address) Then
            AddSensor(Adapter.getDeviceContainer(address), address, 0, sPort)
            SensorDictionary.Item(address).FunctionType(1) = 11
        End If
        oSensor = SensorDictionary.Item(address)

        With oSensor
            ' Resume Next stays active through the read and conversion, until it is reset after
            ' the conversion error check.
            On Error Resume Next
            If .HubChannel >= 0 Then .HubChannel = gHubChannel
            .HubDevice = gHubDevice
        End With


        oOWC = Adapter.getDeviceContainer(address)
        oDS18B20 = oOWC
        oSensor.OWC = oOWC
        oSensor.Present = oDS18B20.isPresent
        If Not oSensor.Present Then GoTo ExitDS18B20
        ' state is the device's register image, which the resolution, convert and read calls below
        ' operate on.
        state = oDS18B20.readDevice
        If Err.Number Then
            oSensor.Present = False
            sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
            ReportError = True
            Err.Clear()
            GoTo ExitDS18B20
        End If


        If oSensor.FunctionType(0) = 0 Or oSensor.FunctionType(1) = 11 Then
            ' The resolution is only written to the device when it differs, which avoids a write
            ' on every poll.
            If oSensor.LowResolution(0) Then
                If oDS18B20.getTemperatureResolution(state) <> 0.5 Then
                    oDS18B20.setTemperatureResolution(0.5, state)
                    oDS18B20.writeDevice(state)
                End If
            Else
                If oDS18B20.getTemperatureResolution(state) <> 0.0625 Then
                    oDS18B20.setTemperatureResolution(0.0625, state)
                    oDS18B20.writeDevice(state)
                End If
            End If


            oDS18B20.doTemperatureConvert(state)
            nTemperature = CSng(oDS18B20.getTemperature(state))

            ' A conversion error is logged and sets ReportError, but the reading is still
            ' processed.
            If Err.Number Then
                sError = Err.Description & " at " & Erl()
                FormatError(address, sError)
                StatusASP.ShowTime(" DS18B20(1): ")
                ReportError = True
            End If
            On Error GoTo DS18B20Error

            sFeedback = sFeedback & " Temperature=" & nTemperature
            ' A reading of exactly 85 is skipped entirely, so neither the value nor the alarm
            ' changes on that poll.
            If nTemperature <> 85 Then
                ' Example: 21.5 converts to 21.5*1.8+32 = 70.7 before calibration.
                If Not MetricTemp Then
                    nTemperature = CSng(nTemperature * 1.8 + 32)
                End If

                ' Calibration runs after unit conversion, so any offsets apply in the display
                ' unit.
                nTemperature = CSng(Calibrate(address, nTemperature & "", 0))

                ' The threshold depends on the current alarm state, which gives hysteresis.
                setting = TemperatureSwitchLimit(oSensor)

                With oSensor
                    Alarm = (nTemperature > setting)
                    If .ReversePolarity(1) Then Alarm = Not Alarm
                    ' The discrete channel is published on a state change, or once for a new
                    ' device so an initial state is sent.
                    If Alarm <> .IsOn(1) Or .NewDevice(1) Then
                        .NewDevice(1) = False
                        .IsOn(1) = Alarm
                        If Alarm Then
                            .Value(1) = "1"
                        Else
                            .Value(1) = "0"
                        End If
                        Call FormatDiscrete(oSensor, 1, .Index * 8 + 1, "1")
                    End If
                    .Port = sPort
                    ' Only a changed temperature string triggers FormatAnalog.
                    If .Value(0) <> nTemperature & "" Then
                        .Value(0) = nTemperature & ""
                        Call FormatAnalog(oSensor, 0, (.Index * 8), "")
                    End If
                End With
            End If
        End If

' Releases references and returns the error flag; also reached when the device is absent.
ExitDS18B20:
        oSensor = Nothing
        oOWC = Nothing
        oDS18B20 = Nothing
        state = Nothing
        DS18B20 = ReportError
        Exit Function

' Logs and exits without setting ReportError.
DS18B20Error:
        sError = Err.Description & " at " & Erl()
        FormatError(address, sError)
        StatusASP.ShowTime(" DS18B20(2): ")
        Resume ExitDS18B20


    End Function
    '' Common module Temperature Switch Threshold Setting
    Function TemperatureSwitchLimit(ByRef oSensor As Sensor) As Single
        ' Returns the alarm threshold for slot 1. The limit is lower while the alarm is on, so the
        ' reading must fall further to clear it than it rose to set it. On error it logs and
        ' returns 0.
        On Error GoTo TempSwitchError
        Dim nSwitchLimit As Single

        With oSensor
            ' When Calibration(1,1) is 9999, there is one setpoint with a band of plus or minus
            ' 10%. Example: setpoint 80 gives 88 to turn on and 72 to turn off.
            If .Calibration(1, 1) = 9999 Then
                If .IsOn(1) Then
                    nSwitchLimit = CSng(0.9 * .Calibration(1, 0))
                Else
                    nSwitchLimit = CSng(1.1 * .Calibration(1, 0))
                End If
            Else
                ' Otherwise the two calibrations are explicit limits. Example: (1,0)=70 and
                ' (1,1)=75 means on above 75, off at or below 70.
                If .IsOn(1) Then
                    nSwitchLimit = .Calibration(1, 0)
                Else
                    nSwitchLimit = .Calibration(1, 1)
                End If
            End If
        End With

        TemperatureSwitchLimit = nSwitchLimit

TempSwitchExit:
        Exit Function
TempSwitchError:
        hsWritelog("xapmcs1Wire", "TemperatureSwitchLimit")
        Resume TempSwitchExit

    End Function

    '' Common module temperature string Function for various protocols
    Function DS1920(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
        ' Same flow as DS18B20 for this device type. The returned flag is also set when the error
        ' handler runs.
        On Error GoTo DS1920Error

        Dim ReportError As Boolean = False
        Dim Alarm As Boolean
        Dim setting As Single
        Dim oSensor As Sensor
        Dim oOWC As com.dalsemi.onewire.container.OneWireContainer
        Dim oDS1920 As com.dalsemi.onewire.container.OneWireContainer10
        Dim sError As String
        Dim state As SByte()
        Dim nTemperature As Single

        If Not SensorDictionary.ContainsKey(address) Then
            AddSensor(Adapter.getDeviceContainer(address), address, 0, sPort)
            SensorDictionary.Item(address).FunctionType(1) = 11
        End If
        oSensor = SensorDictionary.Item(address)

        With oSensor
            On Error Resume Next
            If .HubChannel >= 0 Then .HubChannel = gHubChannel
            .HubDevice = gHubDevice
        End With


        oOWC = Adapter.getDeviceContainer(address)
        oDS1920 = oOWC
        oSensor.OWC = oOWC
        oSensor.Present = oDS1920.isPresent
        If Not oSensor.Present Then GoTo ExitDS1920
        state = oDS1920.readDevice
        If Err.Number Then
            oSensor.Present = False
            sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
            ReportError = True
            Err.Clear()
            GoTo ExitDS1920
        End If


        If oSensor.FunctionType(0) = 0 Or oSensor.FunctionType(1) = 11 Then
            If oSensor.LowResolution(0) Then
                ' The resolution is only set in the state image passed to the conversion call. No
                ' writeDevice call follows here.
                oDS1920.setTemperatureResolution(0.5, state)
            Else
                oDS1920.setTemperatureResolution(0.1, state)
            End If
            oDS1920.doTemperatureConvert(state)
            nTemperature = CSng(oDS1920.getTemperature(state))

            ' A conversion error is logged and flagged, but the reading is still processed below.
            If Err.Number Then
                sError = Err.Description & " at " & Erl()
                FormatError(address, sError)
                StatusASP.ShowTime(" DS1920(1): ")
                ReportError = True
            End If
            On Error GoTo DS1920Error

            sFeedback = sFeedback & " Temperature=" & nTemperature
            ' As in DS18B20, a reading of exactly 85 leaves the value and alarm unchanged.
            If nTemperature <> 85 Then
                If Not MetricTemp Then
                    nTemperature = CSng(nTemperature * 1.8 + 32)
                End If

                nTemperature = CSng(Calibrate(address, nTemperature & "", 0))

                setting = TemperatureSwitchLimit(oSensor)

                With oSensor
                    Alarm = (nTemperature > setting)
                    If .ReversePolarity(1) Then Alarm = Not Alarm
                    If Alarm <> .IsOn(1) Or .NewDevice(1) Then
                        .NewDevice(1) = False
                        .IsOn(1) = Alarm
                        If Alarm Then
                            .Value(1) = "1"
                        Else
                            .Value(1) = "0"
                        End If
                        Call FormatDiscrete(oSensor, 1, .Index * 8 + 1, "1")
                    End If
                    .Port = sPort
                    If .Value(0) <> nTemperature & "" Then
                        .Value(0) = nTemperature & ""
                        Call FormatAnalog(oSensor, 0, (.Index * 8), "")
                    End If
                End With
            End If
        End If

ExitDS1920:
        oSensor = Nothing
        oOWC = Nothing
        oDS1920 = Nothing
        state = Nothing
        DS1920 = ReportError
        Exit Function

' Unlike the other two routines, this handler marks the call as failed.
DS1920Error:
        sError = Err.Description & " at " & Erl()
        FormatError(address, sError)
        StatusASP.ShowTime(" DS1920(2): ")
        ReportError = True
        Resume ExitDS1920


    End Function
End Module
End Namespace
