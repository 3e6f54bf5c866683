' Turns raw 1-Wire counter readings into running totals and smoothed rates, and registers sensors
' for polling. ComputeWaterCount keeps one semicolon-separated record per counter channel in the
' ONEWIRE section of xapmcs1Wire.ini; on each call it reads that record, works out a total and a
' rate from the new reading, writes the record back and passes changed values to FormatAnalog.
' AddSensor puts a new Sensor into SensorDictionary and hands it to UpdatePollDictionary, which
' groups sensors into PollTimer entries keyed by poll interval. DS2890 calls AddSensor for an
' address it has not seen and then reads the potentiometer's wiper position. StdTime and
' GetDS2405Config are small helpers for date text and a device-type lookup.
Option Strict Off
Option Explicit On

Namespace xapmcs1Wire
Partial Module CommPort

    ''' <summary>
    ''' Reads the stored record for this channel, gets a total (the count since the day's baseline,
    ''' or the raw count plus wraps on channels 5 to 7) and a rate, saves the record, then scales
    ''' both by calibration, scale and offset into oSensor.Value. If AbsoluteCount is not numeric,
    ''' nothing is saved or changed.
    ''' </summary>
    Public Sub ComputeWaterCount(ByRef sensorType As Short, ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef iIndex As Short, ByRef sPort As String)
10:     On Error GoTo ComputeWatercountVB_Error

20:
        Dim lString, lFields() As String
        ' lPrior is reused three times: first as the stored baseline, then as the count since that
        ' baseline, and finally as the scaled total written to the sensor. lPrevious is the raw
        ' reading saved on the last call.
        Dim lInput, lValue, lSerialNumber, lPrior, lPrevious As String
        Dim lLast, lAccumulator As Double
        Dim lTimeStamp As Date
        Dim lInterval As Double
        Dim lProperty As String
        Dim lAnalog As Double
        ' Channel slot within the sensor. For example, iIndex 13 gives slot 5, so the ini key
        ' becomes "gallon_history5" (or the matching type's name), the suffix is "5" and the
        ' cumulative branch is used.
        Dim lIndex As Short = (iIndex Mod 8)
30:
        Dim lScale As Double
        Dim lOffset As Double
        ' Number of times the 31-bit counter has rolled over. It is only tracked for slots above 4
        ' and stays 0 for the others.
        Dim lWraps As Double
        Dim lSuffix As String
        Dim lRate As Double
        Dim lRateText, lDay As String
        ' The history key depends on the counter type. Any type not listed below, eGallon
        ' included, falls through to "gallon_history".
        lSerialNumber = oSensor.serialNumber
40:     If sensorType = HubDS2423CounterType.eRain Then
50:         lProperty = "rain_history"
60:
        ElseIf sensorType = HubDS2423CounterType.eLightning Then
70:         lProperty = "lightning_history"
80:
        ElseIf sensorType = HubDS2423CounterType.eWatt Then
90:         lProperty = "watt_history"
100:
        ElseIf sensorType = HubDS2423CounterType.eUser0 Then
110:        lProperty = "user0_history"
120:
        ElseIf sensorType = HubDS2423CounterType.eUser2 Then
130:        lProperty = "user2_history"
140:
        Else
150:        lProperty = "gallon_history"
160:
        End If
170:    If (oSensor.Calibration(lIndex, 0) <> 0) Then
180:        lScale = oSensor.Calibration(lIndex, 0)
190:
        Else
200:        lScale = 1
210:
        End If

220:    lSuffix = ""
230:    If lIndex > 1 Then
240:        lProperty = lProperty & CStr(lIndex)
280:
        End If
290:    If lIndex > 0 Then
300:        lSuffix = CStr(lIndex)
310:
        End If
320:    lInput = CStr(CDbl(AbsoluteCount) And 2147483647)
330:    lString = Replace(hs.GetIniSetting("ONEWIRE", lProperty, ";0;0;0;;;;0", "xapmcs1Wire.ini"), Chr(34), "")
340:    lFields = Split(lString, ";")
        ' The record is ";wraps;rate;day;last reading;timestamp;baseline;offset". StringItem
        ' positions 2 to 8 match lFields(1) to lFields(7), so widening the array to eight entries
        ' lets lFields(6) be written even when the stored string is short.
        ReDim Preserve lFields(7)
380:    lPrior = hs.StringItem(lString, 7, ";")
390:    If (IsNumeric(lInput)) Then
400:        lAccumulator = lInput
410:        If Not IsNumeric(lPrior) Then
                ' With no baseline yet, the first reading becomes the baseline, so the daily count
                ' starts at 0.
                lFields(6) = lInput
420:            lPrior = lInput

                ' The record is rejoined so that the StringItem reads below, and the saved field
                ' 7, see the new baseline.
                lString = Join(lFields, ";")
490:
            End If
500:        lLast = lPrior
510:        If (lAccumulator < lLast) Then
520:            lPrior = "0"
530:
            Else
540:            lPrior = CStr(lAccumulator - lLast)
550:
            End If

560:        lDay = hs.StringItem(lString, 4, ";")
570:        If (lDay <> CStr(Microsoft.VisualBasic.Day(Now))) Then
580:            lDay = CStr(Microsoft.VisualBasic.Day(Now))
                ' The stored day-of-month differs from today's (for example 14 against 15), so the
                ' baseline is reset to this reading. The delta for this call was already taken
                ' from the old baseline, and the next call counts from here.
                lFields(6) = lInput
                lString = Join(lFields, ";")
630:
            End If
640:        lPrevious = hs.StringItem(lString, 5, ";")
650:        If Not IsNumeric(lPrevious) Then
660:            lPrevious = lInput
670:
            End If

680:        If (lIndex > 4) Then

                ' Slots 5 to 7 report the raw count instead of the daily delta. A reading below
                ' the last one (say 100 after 2147483000) counts as a rollover and adds one wrap.
                lPrior = lInput
690:            lWraps = Val(hs.StringItem(lString, 2, ";"))
700:            If (lAccumulator < lPrevious) Then
710:                lWraps = lWraps + 1
720:
                End If
730:
            Else
740:            lWraps = 0
750:
            End If
760:        If (Not IsDate(hs.StringItem(lString, 6, ";"))) Then
770:            lTimeStamp = DateAdd(DateInterval.Minute, (SampleInterval * -3), Now)
780:
            Else
790:            lTimeStamp = hs.StringItem(lString, 6, ";")
800:
            End If
810:        lValue = hs.StringItem(lString, 3, ";")
820:        If (IsNumeric(lValue)) Then
830:            lAnalog = CDbl(lValue)
840:
            Else
850:            lAnalog = 0
860:
            End If
            ' The rate is counts per hour since the saved timestamp. For example, a previous
            ' reading of 1200, a current reading of 1260 and 300 seconds between them give
            ' 60/300*3600 = 720. A missing timestamp is treated as three sample intervals ago, and
            ' an interval of 0 gives a rate of 0.
            Dim lRain As Double
870:        lInterval = DateDiff(DateInterval.Second, lTimeStamp, Now)
880:        StatusASP.ShowTime("Daily Counter=" & lInput & ", Prior Counter=" & lPrevious & ", Interval=" & lInterval & " seconds")

910:        If (lInterval = 0) Then
920:            lRain = 0
930:
            Else
940:            lRain = ((lAccumulator - CDbl(lPrevious)) / lInterval) * 60 * 60
950:
            End If
960:        If (sensorType = HubDS2423CounterType.eRain) Then
970:            lRain = lRain * 24
                ' Rain is converted to a per-day rate, then blended with the stored rate (field
                ' 3): new = old*weight + (1-weight)*current. For example, a weight of 0.5, an old
                ' rate of 10 and a current rate of 20 give 15.
                lRain = lAnalog * nRainfallWeight + (1 - nRainfallWeight) * lRain
990:
            ElseIf (sensorType = HubDS2423CounterType.eWatt) Then

                lRain = lAnalog * nWattageWeight + (1 - nWattageWeight) * lRain
991:
            ElseIf (sensorType = HubDS2423CounterType.eGallon) Then

                ' Each type has its own weight. Lightning, and any type not named here, keeps the
                ' unsmoothed rate.
                lRain = lAnalog * nWaterFlowWeight + (1 - nWaterFlowWeight) * lRain
992:
            ElseIf (sensorType = HubDS2423CounterType.eUser0) Then
                lRain = lAnalog * nUser0Weight + (1 - nUser0Weight) * lRain
993:
            ElseIf (sensorType = HubDS2423CounterType.eUser2) Then
                lRain = lAnalog * nUser2Weight + (1 - nUser2Weight) * lRain
1000:
1010:
1020:
1030:
            End If

1040:       If lRain < 0 Then
1050:           lRain = 0
1060:
            End If

            ' The offset lives only in field 8 of the record. It is carried forward unchanged on
            ' every save and added to the final total.
            lOffset = Val(hs.StringItem(lString, 8, ";"))

1070:       lString = ";" & CStr(lWraps) & ";" & CStr(lRain) & ";" & lDay & ";" & lInput & ";" & CStr(Now) & ";" & hs.StringItem(lString, 7, ";") & ";" & CStr(lOffset)

1080:       hs.SaveINISetting("ONEWIRE", lProperty, lString, "xapmcs1Wire.ini")
1090:       If (sensorType = HubDS2423CounterType.eRain) Then
1100:           If (MetricRain) Then
1110:               lPrior = CStr(Math.Round((lWraps * 2147483648.0# + CDbl(MakeNumber(lPrior))) * 0.254, 2)) * nRainfallCalibration * lScale + lOffset
1120:               lRate = lRain * 0.254
1130:
                Else
1140:               lPrior = CStr(Math.Round((lWraps * 2147483648.0# + CDbl(MakeNumber(lPrior))) * 0.01, 2)) * nRainfallCalibration * lScale + lOffset
1150:               lRate = lRain * 0.01
1160:
                End If
1170:           lRate = lRate * nRainfallCalibration * lScale
1180:
            ElseIf (sensorType = HubDS2423CounterType.eGallon) Then
1190:           If (MetricRain) Then
1200:               lPrior = CStr(Math.Round((lWraps * 2147483648.0# + CDbl(MakeNumber(lPrior))) * 3.78541 * nWaterFlowCalibration, 2)) * lScale + lOffset
1210:               lRate = lRain * 4.544
1220:
                Else
1230:               lPrior = CStr(Math.Round((lWraps * 2147483648.0# + CDbl(MakeNumber(lPrior))) * nWaterFlowCalibration, 2)) * lScale + lOffset
1240:               lRate = lRain
1250:
                End If
1260:           lRate = lRate * nWaterFlowCalibration * lScale
1270:
            ElseIf (sensorType = HubDS2423CounterType.eUser0) Then
1280:           If (MetricRain) Then
1290:               lPrior = CStr(Math.Round((lWraps * 2147483648.0# + CDbl(MakeNumber(lPrior))) * 4.544 * nUser0Calibration, 2)) * lScale + lOffset
1300:               lRate = lRain * 4.544
1310:
                Else
1320:               lPrior = CStr(Math.Round((lWraps * 2147483648.0# + CDbl(MakeNumber(lPrior))) * nUser0Calibration, 2)) * lScale + lOffset
1330:               lRate = lRain
1340:
                End If
1350:           lRate = lRate * nUser0Calibration * lScale
1360:
            ElseIf (sensorType = HubDS2423CounterType.eUser2) Then
1370:           If (MetricRain) Then
1380:               lPrior = CStr(Math.Round((lWraps * 2147483648.0# + CDbl(MakeNumber(lPrior))) * 4.544 * nUser2Calibration, 2)) * lScale + lOffset
1390:               lRate = lRain * 4.544
1400:
                Else
1410:               lPrior = CStr(Math.Round((lWraps * 2147483648.0# + CDbl(MakeNumber(lPrior))) * nUser2Calibration, 2)) * lScale + lOffset
1420:               lRate = lRain
1430:
                End If
1440:           lRate = lRate * nUser2Calibration * lScale
1450:
            ElseIf (sensorType = HubDS2423CounterType.eWatt) Then
1460:           lPrior = CStr(Math.Round((lWraps * 2147483648.0# + CDbl(MakeNumber(lPrior))) * nWattageCalibration, 2)) * lScale + lOffset
1470:           lRate = lRain * nWattageCalibration * lScale
1480:
            ElseIf (sensorType = HubDS2423CounterType.eLightning) Then
1490:           lPrior = CStr(Math.Round(lWraps * 2147483648.0# + CDbl(MakeNumber(lPrior)), 2)) * lScale + lOffset
1500:           lRate = lRain * lScale
1510:
            End If
1520:       lRateText = CStr(Math.Round(lRate, 2))
1530:       If (oSensor.Value(lIndex) <> lPrior) Then
1540:           oSensor.Value(lIndex) = lPrior
1550:           FormatAnalog(oSensor, lIndex, iIndex + lIndex, lSuffix)
1560:
            End If

1570:       If (lIndex < 3) Then
1580:           If (oSensor.Value(lIndex + 1) <> lRateText) Then
1590:               oSensor.Value(lIndex + 1) = lRateText
1600:               FormatAnalog(oSensor, lIndex + 1, iIndex + (lIndex) + 1, CStr(lIndex + 1))
1610:
                End If
1620:
            End If
1630:
        End If


' Shared exit point for the normal path and the error handler.
ComputeWatercountVB_ContinueAfterError:
1640:   Exit Sub


' Any runtime error logs only the method name and skips the rest. If the error comes before
' SaveINISetting, the record is left as it was.
ComputeWatercountVB_Error:
1650:   hsWritelog("xapmcs1Wire", " ComputeWaterCount: ")
1660:   Resume ComputeWatercountVB_ContinueAfterError
    End Sub

    ''' <summary>
    ''' Passes the reading on only when AbsoluteCount is longer than two characters, so empty or
    ''' very short strings are ignored. Errors are logged and swallowed.
    ''' </summary>
    Public Sub ComputeRain(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef iIndex As Short, ByRef sPort As String)
10:     On Error GoTo ComputeRainVB_Error
20:     If (Len(AbsoluteCount) > 2) Then
30:         ComputeRainCount(AbsoluteCount, oSensor, SampleInterval, iIndex, sPort)
40:
        End If

ComputeRainVB_ContinueAfterError:
50:     Exit Sub

ComputeRainVB_Error:
60:     hsWritelog("xapmcs1Wire", " ComputeRain: ")
70:     Resume ComputeRainVB_ContinueAfterError

    End Sub




    ''' <summary>
    ''' Same length gate and error handling as ComputeRain, forwarding to ComputeGallonCount.
    ''' </summary>
    Public Sub ComputeGallon(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef iIndex As Short, ByRef sPort As String)
10:     On Error GoTo ComputeGallonVB_Error
20:     If (Len(AbsoluteCount) > 2) Then
30:         ComputeGallonCount(AbsoluteCount, oSensor, SampleInterval, iIndex, sPort)
40:
        End If

ComputeGallonVB_ContinueAfterError:
50:     Exit Sub

ComputeGallonVB_Error:
60:     hsWritelog("xapmcs1Wire", " ComputeGallon: ")
70:     Resume ComputeGallonVB_ContinueAfterError

    End Sub


    ''' <summary>
    ''' Builds "year-month-day" with a two-digit month and day, then appends whatever CStr(theDate)
    ''' shows from its first space onward (normally the time part).
    ''' </summary>
    Public Function StdTime(ByRef theDate As Date) As String
        Dim ab As New FastString

        ab.Add(Year(theDate))
        ab.Add("-")
        ' Left("00", 2 - length) supplies the padding. Month 3 gives "0" and so "03"; month 12
        ' gives "" and so "12". The year is not padded.
        ab.Add(Left("00", 2 - Len(CStr(Month(theDate)))))
        ab.Add(Month(theDate))
        ab.Add("-")
        ab.Add(Left("00", 2 - Len(CStr(DateAndTime.Day(theDate)))))
        ab.Add(DateAndTime.Day(theDate))
        Dim i As Short
        Dim lString As String = CStr(theDate)
        ' When CStr shows no space (for example a date whose time part it omits), only the date
        ' part is returned.
        i = InStr(CStr(theDate), " ")
        If i > 0 Then

            ab.Add(Mid(lString, i))
        End If
        StdTime = ab.Value
        ab = Nothing

        Exit Function

    End Function

    ''' <summary>
    ''' Returns 12 when the Devices section has an entry for this serial with type suffix 12 that is
    ''' neither empty nor "deleted"; otherwise it returns 11.
    ''' </summary>
    Public Function GetDS2405Config(ByRef serialNumber As String) As Short
        Dim lset As String
        lset = Replace(hs.GetIniSetting("Devices", serialNumber & gSensorTypeSuffix(12), "", "xapmcs1Wire.ini"), Chr(34), "")
        If (lset <> "deleted") And (lset <> "") Then
            GetDS2405Config = 12
        Else
            GetDS2405Config = 11
        End If

    End Function

    ''' <summary>
    ''' Registers a newly found device. The sensor is keyed by sAddress in SensorDictionary and then
    ''' queued for polling at its own interval.
    ''' </summary>
    Private Sub AddSensor(ByRef OWC As com.dalsemi.onewire.container.OneWireContainer, ByRef sAddress As String, ByRef iType As Short, ByRef sPort As String)
        Dim lS As New Sensor
        With lS
            .FunctionType(0) = iType
            .serialNumber = sAddress
            .present = True
            .Port = sPort
            .Index = NextSensorIndex(sAddress)
            .OWC = OWC
            ' The poll period is held in milliseconds; DSSampleInterval is multiplied by 1000.
            .Poll = Val(DSSampleInterval) * 1000

        End With

        ' DS2890 checks ContainsKey before calling here, so an address is only added once from
        ' that path.
        SensorDictionary.Add(sAddress, lS)
        UpdatePollDictionary(lS, CStr(lS.Poll))
        lS = Nothing


    End Sub

    ''' <summary>
    ''' Wraps the sensor in a SensorQueue entry (request type 0, one retry) and adds it to the
    ''' PollTimer for its interval, creating that timer on first use. A poll value of 0 or less is
    ''' ignored.
    ''' </summary>
    Public Sub UpdatePollDictionary(ByRef oSensor As Sensor, ByRef sPollin As String)
        Dim Collection As Collection
        Dim lPollTimer As PollTimer
        Dim sPoll As String
        Dim lSensorQueue As SensorQueue

        If sPollin <= 0 Then Exit Sub
        With oSensor
            If (.FunctionType(0) = 2) Then
                ' For function type 2 the cap is decided by the sensor's own Poll: above 15000 it
                ' is grouped under 15000, otherwise under sPollin.
                If (.Poll > 15000) Then
                    sPoll = "15000"
                Else
                    sPoll = sPollin
                End If
            Else
                sPoll = sPollin
            End If
        End With
        lSensorQueue = New SensorQueue
        With lSensorQueue
            .Sensor = oSensor
            .RequestType = 0
            .Retry = 1
        End With
        ' Timers are keyed by "P" plus the interval text. For example, "30000" joins "P30000", so
        ' sensors with the same interval share one timer and collection.
        If PollDictionary.ContainsKey("P" & sPoll) Then
            PollDictionary.Item("P" & sPoll).SensorCollection.Add(lSensorQueue)
        Else
            Collection = New Collection
            Collection.Add(lSensorQueue)
            lPollTimer = New PollTimer
            With lPollTimer
                .SensorCollection = Collection
                .PollInterval = CInt(Val(sPoll))
                .PollKey = "P" & sPoll
            End With
            PollDictionary.Add("P" & sPoll, lPollTimer)
            Collection = Nothing
            lPollTimer = Nothing
        End If
        lSensorQueue = Nothing

    End Sub
    ''' <summary>
    ''' Reads a DS2890 wiper position into Value(0) and appends the result to sFeedback. It returns
    ''' True only when the wiper read itself fails.
    ''' </summary>
    Public Function DS2890(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
10:     On Error GoTo ErrSub

        'Users manual URL http://pdfserv.maxim-ic.com/en/an/AN1758.pdf
20:
        Dim lSensor As Sensor
        Dim failure As Boolean = False
30:
        Dim OWC As com.dalsemi.onewire.container.OneWireContainer
        Dim OWC2C As com.dalsemi.onewire.container.OneWireContainer2C
        Dim sMessage As String
        Dim lResponse As String

        ' Unknown addresses are registered first as function type 13, which the wiper read below
        ' requires.
        If Not (SensorDictionary.ContainsKey(address)) Then
40:         AddSensor(Adapter.getDeviceContainer(address), address, 13, sPort)
50:
        End If

60:     lSensor = SensorDictionary.Item(address)

70:     With lSensor
80:         If Not (.HubChannel < 0) Then
90:             .HubChannel = gHubChannel
100:
            End If
110:        .HubDevice = gHubDevice


120:        OWC = Adapter.getDeviceContainer(address)
130:        OWC2C = OWC
240:        .OWC = OWC
250:        .present = (OWC2C.isPresent)

            ' After the On Error Resume Next below, errors no longer go to ErrSub. A failed wiper
            ' read is caught by the Err.Number check, which marks the sensor absent and jumps to
            ' NextOne.
            If (.present = True) Then
140:            If (lSensor.FunctionType(0) = 13) Then

150:                On Error Resume Next
160:                lResponse = CStr(OWC2C.getWiperPosition())
170:                If (Err.Number <> 0) Then
180:                    .present = False
190:                    sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
200:                    failure = True
210:                    Err.Clear()
220:                    GoTo NextOne
230:
                    End If

260:                sFeedback = sFeedback & " Resistance Level=" & lResponse
270:                .Port = sPort
280:                If (.Value(0) <> lResponse) Then
290:                    .Value(0) = lResponse
300:                    FormatAnalog(lSensor, 0, (lSensor.Index * 8), "")
310:
                    End If
320:
                End If

            End If
330:
        End With

' Both the normal path and the error handler end here, releasing references and returning the
' failure flag.
NextOne:
340:    lSensor = Nothing
350:    OWC = Nothing
        OWC2C = Nothing

360:    DS2890 = failure

370:    Exit Function

' Reports the description with the failing VB line label from Erl, then resumes at NextOne. The
' return value is then whatever failure held, which is False unless the wiper read had already
' failed.
ErrSub:
380:    sMessage = Err.Description & " at " & CStr(Erl())
390:    FormatError(address, sMessage)
400:    StatusASP.ShowTime("DS2890")
430:    Resume NextOne

    End Function

End Module
End Namespace
