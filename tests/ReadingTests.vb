Imports System.Threading
Imports OneWireSim

''' <summary>
''' Adapter search, bus scan, each family's readings, echo, poll timers and the fast switch cycle.
''' Expected values follow the handlers' formulas from the device's next raw reading.
''' </summary>
<Collection("Program")>
Public Class ReadingTests
    Private ReadOnly P As ProgramFixture
    Private Const F As String = "xapmcs1Wire.ini"
    Private Const Gauge As String = "2E000000DEAD011D", Wiper As String = "55000000F0E1D22C"

    Public Sub New(ByVal oFixture As ProgramFixture)
        P = oFixture
    End Sub

    ' Holds the poll timers and the fast switch cycle, so that only the test reads the bus.
    Private Sub Hold(ByVal bOn As Boolean)
        gSetupChangesHappening = bOn
        CommPort.SwitchCycleTimer.Interval = If(bOn, 3600000, DS9097SwitchInterval)
        Dim dEnd As Date = Now.AddSeconds(10)
        Do While bOn AndAlso (gGetSensorBusy OrElse Not CommPort.SwitchCycleTimer.Enabled) AndAlso Now < dEnd
            Thread.Sleep(20)
        Loop
    End Sub

    ' A poll through the program's request path, as a PollTimer does.
    Private Sub Poll(ParamArray sSerials() As String)
        For Each s As String In sSerials
            CommPort.GetSensorData(New SensorQueue With {.Sensor = SensorDictionary(s), .RequestType = 0, .Retry = 1})
        Next
        CommPort.ProcessSensorQueue()
    End Sub

    ' The message count once all sent so far are in (a marker sent after them is).
    Private Function Settled() As Integer
        Dim sMark As String = Guid.NewGuid().ToString()
        Using c As New Net.Sockets.UdpClient()
            c.Send(Text.Encoding.ASCII.GetBytes(sMark), 36, New Net.IPEndPoint(Net.IPAddress.Loopback, ProgramFixture.XapSendPort))
        End Using
        P.WaitSent(0, sMark)
        Return P.Count
    End Function

    Private Function Raw(ByVal sSerial As String, ByVal sKey As String) As Double
        Dim s As String = SimBus.DeviceValue(sSerial, sKey)
        If s Like "0x*" Then Return Convert.ToInt32(Mid(s, 3), 16)
        Return Val(s)
    End Function

    Private Sub Near(ByVal nExpected As Double, ByVal nActual As Double)
        Assert.InRange(nActual, nExpected - 0.011, nExpected + 0.011)
    End Sub

    Private Function V(ByVal sSerial As String, ByVal iChannel As Short) As Double
        Return Val(SensorDictionary(sSerial).Value(iChannel))
    End Function

    ' The event of a channel since message n: uid Index*8+channel, source name.serial.type, text.
    Private Function EventOf(ByVal n As Integer, ByVal sSerial As String, ByVal iChannel As Short, ByVal sType As String, ByVal sText As String) As String
        Dim o As Sensor = SensorDictionary(sSerial)
        Return P.WaitSent(n, "class=xAPBSC.event", "uid=" & uID(ToLongHex(o.Index * 8 + iChannel)) & vbLf,
            ":xapmcs1Wire_" & o.Name(iChannel) & "." & sSerial & "." & sType & vbLf, sText & vbLf)
    End Function

    Private Function Rec() As String()
        Return Split(hs.GetIniSetting("ONEWIRE", "rain_history", "", F), ";")
    End Function

    Private Function Ini(ByVal sKey As String) As String
        Return Replace(hs.GetIniSetting("ONEWIRE", sKey, "", F), """", "")
    End Function

    <Fact>
    Public Sub AdapterSearchSavesPortAndType()
        Hold(True)
        Try
            hs.SaveINISetting("ONEWIRE", "AdapterType", "", F)
            P.Page("\stat", "clientvalue=yes&DS9097Ports=1")
            ' The search reloads the settings; a scan gives the devices their containers again.
            Hold(True)
            P.Page("\stat", "clientvalue=yes&DS9097Poll=1")
        Finally
            Hold(False)
        End Try
        Assert.Equal("<USB1>", Ini("DSPort"))
        Assert.Equal("DS9490", Ini("AdapterType"))
        Assert.True(SensorDictionary("D50000034F1A2B28").Present)
    End Sub

    <Fact>
    Public Sub BusScanRegistersNewDevicesAndShowsMissingOnes()
        Hold(True)
        Dim n As Integer = Settled()
        Try
            P.Page("\stat", "clientvalue=yes&DS9097Poll=1")
            Settled()
        Finally
            Hold(False)
        End Try
        ' Not in the settings: registered on its hub branch with the lowest free index, and saved.
        Dim oNew As Sensor = SensorDictionary("2D0000000A1B2C28")
        Assert.Equal("B50000000E0F10EF", oNew.HubDevice)
        Assert.Equal(1S, oNew.HubChannel)
        Dim oUsed = SensorDictionary.Values.Where(Function(s) s IsNot oNew).Select(Function(s) CInt(s.Index))
        Assert.Equal(Enumerable.Range(1, 255).First(Function(i) Not oUsed.Contains(i)), CInt(oNew.Index))
        Assert.Equal(CStr(oNew.Index), hs.GetIniSetting("DEVICES_INDEX", "2D0000000A1B2C28", "", F))
        ' Listed but not on the bus: not present, red on /stat. Found: contacts on (one event), barometer chips present.
        Assert.False(SensorDictionary("0A00000000F0AA28").Present)
        Dim sPage As String = P.Page("\stat")
        Dim iAt As Integer = sPage.IndexOf("0A00000000F0AA28<input type='hidden'")
        Dim iRow As Integer = sPage.LastIndexOf("<tr", iAt)
        Assert.Contains("led-red", sPage.Substring(iRow, iAt - iRow))
        Assert.Equal("1", SensorDictionary("4400000198765401").Value(0))
        Assert.Single(P.Sent(n, "_Tag.4400000198765401.Switch" & vbLf))
        Assert.True(SensorDictionary("62000000CC22DD12").Present)
    End Sub

    <Fact>
    Public Sub BusScanWithoutHubsOnceAndSearchErrorsEnd()
        Hold(True)
        Try
            ' A port with no hubs is searched once: each device echoed once.
            With AdapterDictionary("USB1")
                Dim oHubs As Dictionary(Of String, String) = .HubDictionary
                .HubDictionary = New Dictionary(Of String, String) : .BuildHubArray()
                gEchoText = ""
                CommPort.GetDS9097DataOnce("USB1")
                .HubDictionary = oHubs : .BuildHubArray()
            End With
            Assert.Single(Text.RegularExpressions.Regex.Matches(gEchoText, "Address=D50000034F1A2B28 "))
            ' A failing search ends the scan and clears its flag; the wind read frees the adapter.
            SimBus.SearchFails = True
            Dim oScan As New Thread(Sub() CommPort.GetDS9097DataOnce("USB1"))
            oScan.Start()
            Dim bEnded As Boolean = oScan.Join(10000)
            SimBus.SearchFails = False
            oScan.Join()
            Assert.True(bEnded)
            Assert.False(bStillPolling)
            SimBus.SearchFails = True
            Dim oGust As New Thread(Sub() CommPort.ComputeWindGust("USB1"))
            oGust.Start() : oGust.Join()
            SimBus.SearchFails = False
            Assert.True(CommPort.SetAdapterPort("USB1").beginExclusive(False))
        Finally
            SimBus.SearchFails = False
            CommPort.SetAdapterPort("USB1").endExclusive()
            CommPort.GetDS9097DataOnce("USB1")
            Hold(False)
        End Try
    End Sub

    <Fact>
    Public Sub TemperaturesInChosenUnitsOnTrunkAndBranch()
        ' DS18B20, DS1822, DS1920, DS1921, and a DS18B20 on a hub branch read while the trunk is selected.
        Dim sAll() As String = {"D50000034F1A2B28", "7F000000A1B2C322", "E8000801B3C4D510", "4F00000B2C3D4E21", "C80000034F1A2D28"}
        Hold(True)
        Try
            For Each bMetric As Boolean In {True, False}
                MetricTemp = bMetric
                SensorDictionary(sAll(0)).LowResolution(0) = bMetric
                CommPort.SelectHubBranch("USB1", "", -1)
                Dim t() As Double = sAll.Select(Function(s) Raw(s, "temp")).ToArray()
                Dim n As Integer = Settled()
                Poll(sAll)
                ' Low resolution reads the DS18B20 in half degrees.
                If bMetric Then t(0) = Math.Floor(t(0) / 0.5) * 0.5
                For i As Integer = 0 To sAll.Length - 1
                    Near(If(bMetric, t(i), t(i) * 1.8 + 32), V(sAll(i), 0))
                    Assert.NotNull(EventOf(n, sAll(i), 0, "Temperature", "Text=" & Math.Round(V(sAll(i), 0), 1)))
                Next
                Assert.Equal(If(bMetric, 0.5, 0.0625), Raw(sAll(0), "res"))
            Next
            ' A failed conversion gives no reading: no event, the value stays.
            Dim sLast As String = SensorDictionary(sAll(1)).Value(0), n2 As Integer = Settled()
            SimBus.SetDeviceValue(sAll(1), "convert", "0")
            Poll(sAll(1))
            Settled()
            Assert.Empty(P.Sent(n2, "xAPBSC.event", sAll(1)))
            Assert.Equal(sLast, SensorDictionary(sAll(1)).Value(0))
        Finally
            SimBus.SetDeviceValue(sAll(1), "convert", "1")
            MetricTemp = False
            SensorDictionary(sAll(0)).LowResolution(0) = False
            Hold(False)
        End Try
    End Sub

    <Fact>
    Public Sub HumidityVoltagesAndCurrentWithFilters()
        Const H As String = "3A00000112AB3C26"
        Hold(True)
        Try
            Dim nVdd As Double = Raw(H, "vdd"), nVad As Double = Raw(H, "vad"), nSens As Double = Raw(H, "vsens")
            MinimumHumidity = 50
            Poll(H)
            ' Below MinimumHumidity the DS2438 humidity reads 100.
            Assert.Equal("100", SensorDictionary(H).Value(0))
            Near(nVdd, V(H, 2)) : Near(nVad, V(H, 3)) : Near(nSens, V(H, 4))
            Assert.Equal(Math.Round(nSens / 0.000039), V(H, 5))
            ' A drop of more than 10 % is held back once, then taken.
            MinimumHumidity = 20
            Dim n As Integer = Settled()
            Poll(H)
            Assert.Equal("100", SensorDictionary(H).Value(0))
            Dim nHum As Double = Raw(H, "hum")
            Poll(H)
            Assert.NotNull(EventOf(n, H, 0, "Humidity", "Text=" & nHum))
            Assert.Single(P.Sent(n, "Humidity." & H & ".Humidity" & vbLf))
        Finally
            MinimumHumidity = 20
            Hold(False)
        End Try
    End Sub

    <Fact>
    Public Sub RainTodayRateAndTotalsWithDailyRollOver()
        Hold(True)
        Try
            MetricRain = True
            Dim r0() As String = Rec(), c As Double = Raw(Gauge, "countB")
            Dim n As Integer = Settled()
            Poll(Gauge)
            Dim r1() As String = Rec()
            ' Today from the day's first count, in mm; the rate per day, smoothed with the rainfall weight.
            Near(Math.Round((c - Val(r1(6))) * 0.254, 2) * nRainfallCalibration, V(Gauge, 0))
            Dim dt As Long = DateDiff(DateInterval.Second, CDate(r0(5)), CDate(r1(5)))
            Dim nRate As Double = If(dt = 0, 0, (c - Val(r0(4))) / dt * 3600 * 24)
            nRate = Math.Max(0, Val(r0(2)) * nRainfallWeight + (1 - nRainfallWeight) * nRate)
            Near(Math.Round(nRate * 0.254 * nRainfallCalibration, 2), V(Gauge, 1))
            Assert.True(V(Gauge, 1) > 0)
            Assert.NotNull(EventOf(n, Gauge, 0, "RainToday", "Text=" & Math.Round(V(Gauge, 0), 2)))
            ' Totals: the whole count (no made-up 31-bit wrap), rain in mm and the lightning count.
            Near(Math.Round(c * 0.254, 2) * nRainfallCalibration, V(Gauge, 5))
            Assert.Equal(Raw(Gauge, "countA"), V(Gauge, 6))
            ' A new day starts from the current count.
            r1(3) = "0"
            hs.SaveINISetting("ONEWIRE", "rain_history", Join(r1, ";"), F)
            c = Raw(Gauge, "countB")
            Poll(Gauge)
            Assert.Equal(CStr(c), Rec()(6))
            Assert.Equal(CStr(Microsoft.VisualBasic.Day(Now)), Rec()(3))
        Finally
            MetricRain = False
            Hold(False)
        End Try
    End Sub

    <Fact>
    Public Sub WindDirectionAndMoisture()
        Const A As String = "2B00000007A8B920", M As String = "0D0000006A7B8C30"
        Hold(True)
        Try
            NorthDirection = 2
            Dim nB As Double = Raw(A, "ad1"), nCurrent As Double = Raw(M, "current")
            Dim n As Integer = Settled()
            Poll(A, M)
            ' conv_table row 12 (B open) or 11 (B at 2.5 V): 16 - row - NorthDirection steps of 22.5 degrees.
            Dim sDirection As String = If(nB > 3.5, "45", "68")
            Assert.Equal(sDirection, SensorDictionary(A).Value(0))
            Assert.NotNull(EventOf(n, A, 0, "WindDirection", "Text=" & sDirection))
            Near(nB, V(A, 3))
            Near((1.6 + nCurrent) * 100 - 50, V(M, 0))
        Finally
            NorthDirection = 0
            Hold(False)
        End Try
    End Sub

    <Fact>
    Public Sub SwitchesLatchesIButtonsAndWiper()
        Const X As String = "930000000BC23D29", D As String = "8C00000014B2C312", B As String = "1E00000023CD4F3A", L As String = "1B0000001C2D3E05"
        Hold(True)
        Try
            Dim iLevel As Integer = CInt(Raw(X, "level")), iLatch As Integer = CInt(Raw(X, "latch")), iDoor As Integer = CInt(Raw(D, "level"))
            Dim iBell As Integer = CInt(Raw(B, "level")), iLight As Integer = CInt(Raw(L, "latch")), nWiper As Double = Raw(Wiper, "wiper")
            Poll(X, D, B, L, "9B00000123456701", "62000000AABBCC09", Wiper)
            For i As Short = 0 To 6
                Assert.Equal((iLevel >> i) And 1, V(X, i))
            Next
            Assert.Equal((iLatch >> 7) And 1, V(X, 7))
            Assert.Equal(iDoor And 1, V(D, 0))
            Assert.Equal(iBell And 1, V(B, 0)) : Assert.Equal((iBell >> 1) And 1, V(B, 1))
            Assert.Equal(iLight And 1, V(L, 0))
            Assert.Equal(1, V("9B00000123456701", 0)) : Assert.Equal(1, V("62000000AABBCC09", 0))
            Assert.Equal(nWiper, V(Wiper, 0))
        Finally
            Hold(False)
        End Try
    End Sub

    <Fact>
    Public Sub AagBarometerWithCalibration()
        Const B1 As String = "51000000AA11BB12", B2 As String = "62000000CC22DD12"
        Hold(True)
        Try
            MetricBaro = True : nBaroCalibrationOffset = 1
            Dim d1 As Double = Raw(B1, "d1")
            Dim n As Integer = Settled()
            Poll(B1)
            ' Sample words: C1 8192, C2 1000, C3 100; D2 28378 is 154 above the reference temperature.
            Dim nP As Double = 250 + ((24576 + 8192 + 100 * 154 / 1024.0) * (d1 - 7168) / 16384.0 - 4000) / 32
            Near(nP + 1, V(B1, 0))
            Assert.Equal(V(B1, 0), V(B2, 0))
            Near((20 + 154 * 100 / 10240.0) * 1.8 + 32, V(B2, 1))
            Assert.NotNull(EventOf(n, B1, 0, "BarometerAAG", "Text=" & Math.Round(V(B1, 0))))
            ' A temperature word of 32768 or more is read as it is.
            SimBus.SetDeviceValue(B1, "d2", "32800")
            Poll(B1)
            Near((20 + (32800 - 28224) * 100 / 10240.0) * 1.8 + 32, V(B2, 1))
            ' A failed step (the read chip's sense line low) keeps the last values.
            Dim nLast() As Double = {V(B1, 0), V(B2, 1)}
            SimBus.SetDeviceValue(B2, "level", "0")
            Poll(B1)
            Assert.Equal(nLast, {V(B1, 0), V(B2, 1)})
        Finally
            SimBus.SetDeviceValue(B1, "d2", "28378") : SimBus.SetDeviceValue(B2, "level", "3")
            MetricBaro = False : nBaroCalibrationOffset = 0
            Hold(False)
        End Try
    End Sub

    <Fact>
    Public Sub DS2438BarometerCalibratedWithRatePerHour()
        ' A/D channel 1 as a barometer, smoothed by its calibration 0.5 from 1, and the rate in channel 7.
        Const H As String = "3A00000112AB3C26"
        Dim o As Sensor = SensorDictionary(H)
        Dim iType() As Short = {o.FunctionType(0), o.FunctionType(7)}, sValue() As String = {o.Value(0), o.Value(7)}
        Hold(True)
        Try
            o.FunctionType(0) = jBarometer : o.FunctionType(7) = jBarometerRate
            o.Calibration(0, 0) = 0.5 : o.History(0) = 1
            SlowBaroAccumulation = 0 : FastBaroAccumulation = 0
            Poll(H)
            Dim nBaro As Double = CSng(o.Value(3)) * nBaroCalibrationSlope + nBaroCalibrationOffset
            Near(Math.Round((1 + nBaro) / 2, 2), V(H, 0))
            Near((FastBaroAccumulation - SlowBaroAccumulation) / o.Poll * 3600000, V(H, 7))
        Finally
            o.FunctionType(0) = iType(0) : o.FunctionType(7) = iType(1) : o.Calibration(0, 0) = 0
            o.Value(0) = sValue(0) : o.Value(7) = sValue(1)
            Hold(False)
        End Try
    End Sub

    <Fact>
    Public Sub FailedReadsAndMissingHubsFreeTheAdapter()
        ' Reads that fail (a CRC error) on the DS2890 written to and on a DS2409 being switched, a
        ' configured hub that is gone, an unknown port: each call fails, and the adapter is free.
        Const Hub As String = "3C0000000D9E8F1F", Gone As String = "7700000000AB001F"
        Dim oAdapter As com.dalsemi.onewire.adapter.DSPortAdapter = AdapterDictionary("USB1").Adapter
        Dim Free As Func(Of Boolean) = Function() Tasks.Task.Run(Function()
                                                                       If Not oAdapter.beginExclusive(False) Then Return False
                                                                       oAdapter.endExclusive()
                                                                       Return True
                                                                   End Function).Result
        Dim oGone As New Sensor With {.serialNumber = Gone, .Port = "USB1"}
        oGone.FunctionType(0) = 33
        Hold(True)
        Try
            SimBus.SetDeviceValue(Wiper, "readerror", "1")
            CommPort.OneWireOutput(SensorDictionary(Wiper), 200, 0, 1)
            Assert.True(Free())
            Assert.True(CommPort.SelectHubBranch("USB1", "", -1))
            SimBus.SetDeviceValue(Hub, "readerror", "1")
            Assert.False(CommPort.SelectHubBranch("USB1", Hub, 0))
            Assert.True(Free())
            SimBus.SetDeviceValue(Hub, "readerror", "0")
            SensorDictionary.Add(Gone, oGone) : AdapterDictionary("USB1").HubDictionary.Add(Gone, "USB1")
            Assert.False(CommPort.SelectHubBranch("USB1", Gone, 0))
            Assert.True(Free())
            Assert.False(CommPort.SelectHubBranch("COM9", "", 0))
        Finally
            oAdapter.endExclusive()
            SimBus.SetDeviceValue(Wiper, "readerror", "0") : SimBus.SetDeviceValue(Hub, "readerror", "0")
            SensorDictionary.Remove(Gone) : AdapterDictionary("USB1").HubDictionary.Remove(Gone)
            SensorDictionary(Wiper).Present = True : SensorDictionary(Hub).Present = True
            Hold(False)
        End Try
    End Sub

    <Fact>
    Public Sub ChangedReadingSendsOneEventUnchangedNone()
        Const C As String = "A100000055667741"
        Hold(True)
        Try
            Poll(C, Wiper)
            Dim n As Integer = Settled()
            ' The humidity steps; the temperature and the wiper stay.
            Poll(Wiper) : Poll(C)
            Settled()
            Assert.Single(P.Sent(n, C))
            Assert.NotNull(EventOf(n, C, 0, "Humidity", "Text=" & V(C, 0)))
            Assert.Empty(P.Sent(n, Wiper))
        Finally
            Hold(False)
        End Try
    End Sub

    <Fact>
    Public Sub EchoShowsOnComm()
        Hold(True)
        Try
            Poll(Wiper)
        Finally
            Hold(False)
        End Try
        Assert.Contains("Address=" & Wiper & " Family=DS2890 Resistance Level=" & Raw(Wiper, "wiper"), P.Page("\comm"))
        gEchoText = New String("x"c, 30000)
        CommPort.Echo("", "now", "last", "")
        Assert.Equal(25000, gEchoText.Length)
        Assert.EndsWith("now last" & vbCrLf, gEchoText)
    End Sub

    <Fact>
    Public Sub PollTimersPollAcceptedDevices()
        ' Only its poll timer reads this DS18B20, and its temperature steps on every read.
        Dim n As Integer = Settled()
        Assert.True(Enumerable.Range(1, 5).Any(Function(i) P.WaitSent(n, "Outside.D50000034F1A2B28.Temperature" & vbLf) IsNot Nothing))
    End Sub

    <Fact>
    Public Sub FastSwitchCycleReadsContactsAndWind()
        Const T As String = "4400000198765401", B1 As String = "51000000AA11BB12", K As String = "C4000000DE0F121D"
        ' With the poll timers held, the cycle finds the contact on the DS2409 aux branch on again.
        gSetupChangesHappening = True
        Try
            Dim n As Integer = Settled()
            SensorDictionary(T).IsOn(0) = False : SensorDictionary(T).Value(0) = "0"
            SensorDictionary(B1).Value(0) = "1013.5"
            Assert.True(Enumerable.Range(1, 3).Any(Function(i) EventOf(n, T, 0, "Switch", "State=ON") IsNot Nothing))
            Assert.Equal("1013.5", SensorDictionary(B1).Value(0))
            ' Wind speed and gust in m/s from the count over the time since the last read, also for
            ' a trunk device last read while a hub branch was on.
            Hold(True)
            CommPort.SelectHubBranch("USB1", "B50000000E0F10EF", 3)
            Poll(K)
            MetricWind = 1
            Dim c As Double = Raw(K, "countB")
            With SensorDictionary(K)
                .LastChange(0) = Now.AddSeconds(-10) : .LastChange(1) = .LastChange(0)
                .Value(2) = CStr(c - 50) : .Value(3) = .Value(2)
            End With
            CommPort.ComputeWindGust("USB1")
            Dim nSpeed As Double = Math.Round(50 * 1.2265 / 10 * nWindCalibration * 0.44704)
            Assert.Equal(nSpeed, V(K, 0))
            Assert.Equal(nSpeed, V(K, 7))
            ' Trunk devices read by the cycle, also on its hub branch passes, belong to no hub.
            CommPort.PollDS9097Switches("USB1")
            Assert.Equal({"", ""}, {SensorDictionary(K).HubDevice, SensorDictionary("1B0000001C2D3E05").HubDevice})
            ' The cycle holds the bus while it runs, then frees it and handles what was queued.
            CommPort.GetSensorData(New SensorQueue With {.Sensor = SensorDictionary(T), .RequestType = 0, .Retry = 1})
            GetType(xap1Wire).Assembly.GetType("xapmcs1Wire.CommPort").GetMethod("SwitchCycleTimer_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {Nothing, Nothing})
            Assert.False(gGetSensorBusy)
            Assert.Empty(sensorQueueCollection)
        Finally
            MetricWind = 0
            Hold(False)
        End Try
    End Sub
End Class
