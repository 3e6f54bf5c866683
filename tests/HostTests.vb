Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

''' <summary>
''' Job 11 (host calls, tray Exit), 12 (Thermocron mission dialog with DS1921K), 13 (adapter watchdog).
''' </summary>
<Collection("Program")>
Public Class HostTests
    Private ReadOnly P As ProgramFixture
    Private Const THERMOCRON As String = "4F00000B2C3D4E21"

    Public Sub New(ByVal oFixture As ProgramFixture)
        P = oFixture
    End Sub

    <Fact>
    Public Sub GetPropertyAnswersEachNameTheHostAsks()
        ' Each asserted name is a key the host asks GetProperty for, and every value comes back as
        ' a string except TrayList (a string array) and trayicon (an object array).
        Dim F As xap1Wire = P.Form
        Assert.Equal("xapmcs1Wire", F.GetProperty("PluginName"))
        Assert.Equal({"xapmcs1Wire", "xapmcs1Wire Comm", "xapmcs1Wire Messages", "Exit"}, DirectCast(F.GetProperty("TrayList"), String()))
        Assert.Equal("branelor.OneWire", F.GetProperty("XAPSOURCE"))
        Assert.Equal("", F.GetProperty("instance"))
        ' The uid is compared with the program's own constant, so this holds whatever value
        ' PLUGIN_XAP_UID has.
        Assert.Equal(PLUGIN_XAP_UID, F.GetProperty("xapuid"))
        Assert.Equal(CStr(ProgramFixture.HttpPort), F.GetProperty("httpport"))
        Assert.Equal("xapmcs1Wire\Links.htm", F.GetProperty("headerlinks"))
        Assert.Equal("0", F.GetProperty("debug"))
        Assert.Equal("Application", F.GetProperty("role"))
        Assert.Equal("xap1wire", F.GetProperty("roleform"))
        ' The trayicon value must be an Object array whose items are all Icon objects; the
        ' DirectCast throws if it is any other type.
        Dim oIcons As Object() = DirectCast(F.GetProperty("trayicon"), Object())
        Assert.All(oIcons, Sub(o) Assert.IsType(Of System.Drawing.Icon)(o))
        Assert.Equal(2, oIcons.Length)
        ' A name the program does not know gives an empty string rather than Nothing or an
        ' exception.
        Assert.Equal("", F.GetProperty("nosuchname"))
    End Sub

    <Fact>
    Public Sub SetInternalValueAppliesOnlyOneWireKeysOfItsOwnIni()
        ' The current ini value is kept so that the Finally block can put back both the file and
        ' the global.
        Dim sOld As String = hs.GetIniSetting("ONEWIRE", "ExcludeBanner", "False", "xapmcs1Wire.ini")
        Try
            hs.SaveINISetting("ONEWIRE", "ExcludeBanner", "True", "xapmcs1Wire.ini")
            ' These two calls are ignored: the first names another ini file, and the second names
            ' another section of the right file.
            P.Form.SetInternalValue("ONEWIRE", "ExcludeBanner", "True", "other.ini")
            P.Form.SetInternalValue("OTHER", "ExcludeBanner", "True", "xapmcs1Wire.ini")
            Assert.False(gExcludeBanner)
            ' Only this call applies the value, which shows that the section and the file name are
            ' matched without regard to case.
            P.Form.SetInternalValue("onewire", "ExcludeBanner", "True", "XAPMCS1WIRE.INI")
            Assert.True(gExcludeBanner)
        Finally
            hs.SaveINISetting("ONEWIRE", "ExcludeBanner", sOld, "xapmcs1Wire.ini")
            ' Saving the ini alone does not change gExcludeBanner, so the global is also reset
            ' through SetInternalValue.
            P.Form.SetInternalValue("ONEWIRE", "ExcludeBanner", sOld, "xapmcs1Wire.ini")
        End Try
    End Sub

    <Fact>
    Public Sub HostHandsXapMessagesAndPagesToTheProgram()
        ' A query as it comes in over UDP: the host hands it to xAPMessage, the program answers.
        Dim iFrom As Integer = P.Count
        ' In the shown XapMessage, CompareTarget matches only the part of the target before ':',
        ' so PLUGIN_XAP_SOURCE must match the program's source element by element; the ':>'
        ' sub-address is not compared.
        Dim sQuery As String = "xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF123400" & vbLf &
            "class=xAPBSC.query" & vbLf & "source=test.host.test" & vbLf & "target=" & PLUGIN_XAP_SOURCE & ":>" & vbLf & "}" & vbLf & "request" & vbLf & "{" & vbLf & "}" & vbLf
        Dim b As Byte() = Text.Encoding.ASCII.GetBytes(sQuery)
        ' The query goes as one datagram to the listen port on loopback, the same way the host
        ' would receive it off the network.
        Using c As New UdpClient()
            c.Send(b, b.Length, New IPEndPoint(IPAddress.Loopback, ProgramFixture.XapListenPort))
        End Using
        ' WaitSent looks only at messages sent from index iFrom on, so an info message that names
        ' the Outside sensor's serial must be a reply to this query.
        Assert.NotNull(P.WaitSent(iFrom, "class=xAPBSC.info", "D50000034F1A2B28"))
        ' Pages the program has no link for are empty.
        Assert.Equal("", P.Page("\help"))
        Assert.Equal("", P.Page("\tray"))
        Assert.Equal("", P.Page("\nothing"))
    End Sub

    ''' <summary>
    ''' The Mission control of a Thermocron row opens the dialog on the form's thread; Initialize
    ''' saves the mission and the next poll of the DS1921 programs it (Fahrenheit to Celsius,
    ''' clamped); opened again, the dialog shows the saved alarm time and frequency.
    ''' </summary>
    <Fact>
    Public Sub ThermocronMissionIsSetInTheDialogAndProgrammedOnThePoll()
        Dim oSensor As Sensor = SensorDictionary(THERMOCRON)
        Dim iType As Short = oSensor.FunctionType(0)
        oSensor.FunctionType(0) = jThermocron
        Try
            ' The running program's shown main form is OpenForms(0); the fixture's form, never shown,
            ' gets its window on this thread and is listed as Show would list it.
            Dim h As IntPtr = P.Form.Handle
            ' The reflection call relies on Application having a non-public shared AddForm method;
            ' if it is missing, GetMethod returns Nothing and the Invoke throws.
            GetType(Application).GetMethod("AddForm", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {P.Form})
            ' Group 1 is the numeric row key of the Mission button on the status page; without a
            ' match it is an empty string, and the post after it opens no dialog.
            Dim sKey As String = Text.RegularExpressions.Regex.Match(P.Page("\stat"), "name='(\d+)' value='Mission'").Groups(1).Value
            ' Posting clientinput and clientvalue is how the page reports a row button press, here
            ' the Mission button of that key.
            P.Page("\stat", "clientinput=" & sKey & "&clientvalue=Mission&page=status")
            Dim oDialog As MissionControl = WaitDialog()
            ' The mission is tracked by the serial with "TC" appended, the same key the ini
            ' Devices entry uses.
            Assert.Equal(THERMOCRON & "TC", MissionAddress)
            Assert.Equal("Fridge", MissionDevice)
            Assert.Equal(THERMOCRON, oDialog.SensorAddress.Text)
            oDialog.SampleInterval.Text = "20"
            oDialog.LowTempAlarm.Text = "50"
            oDialog.HighTempAlarm.Text = "300"
            oDialog.AlarmHour.Text = "6"
            oDialog.AlarmMinute.Text = "15"
            oDialog.EnableClockAlarm.Checked = True
            oDialog.Option1(3).Checked = True
            oDialog.InitMission.PerformClick()
            ' The saved entry contains the typed values as entered (20, 50, 300, then minute 15
            ' and hour 6, then frequency 3), still in Fahrenheit; conversion happens only when the
            ' device is programmed.
            Assert.Equal("""Fridge,20;50;300;1;0;15;6;0;0;3;0;1,,""", hs.GetIniSetting("Devices", THERMOCRON & "TC", "", "xapmcs1Wire.ini"))

            ' enableMission(rate) ran: the rate stays when the next DS1921 read stops the mission.
            PollThermocron(Function() Not ThermocronInit And OneWireSim.SimBus.DeviceValue(THERMOCRON, "rate") = "20")
            ' Each key=value pair is split at '='. The low alarm of 50 F becomes (50-32)*5/9 = 10
            ' C. The high alarm of 300 F would be about 148.9 C and is clamped to 85. An empty log
            ' value means the log was cleared.
            For Each kv In {"alarmlow=10", "alarmhigh=85", "alarmhour=6", "alarmminute=15", "alarmfreq=3", "clockalarm=1", "log="}
                Assert.Equal(kv.Split("="c)(1), OneWireSim.SimBus.DeviceValue(THERMOCRON, kv.Split("="c)(0)))
            Next

            Dim oAgain As New MissionControl
            ' Calling the load handler directly fills the new dialog from the saved entry without
            ' showing it.
            oAgain.MissionControl_Load(oAgain, EventArgs.Empty)
            Assert.Equal("6", oAgain.AlarmHour.Text)
            Assert.True(oAgain.Option1(3).Checked)
            oAgain.Dispose()
        Finally
            ' The function type is restored even when an assert fails, so other tests see the
            ' sensor as it was.
            oSensor.FunctionType(0) = iType
        End Try
    End Sub

    <Fact>
    Public Sub ThermocronDumpReadsTheLogWithoutInitOnThePoll()
        ' The alarm hour is read first so the test can show afterwards that the dump did not
        ' program the device.
        Dim sHour As String = OneWireSim.SimBus.DeviceValue(THERMOCRON, "alarmhour")
        ' A mission asked for another Thermocron leaves this one's log alone.
        MissionAddress = "0000000000000021TC" : ThermocronInit = True
        ' The condition is already True, so exactly one poll round runs with the init aimed at
        ' another address.
        PollThermocron(Function() True)
        ThermocronInit = False
        MissionAddress = THERMOCRON & "TC" : ThermocronDump = True
        ' The poll repeats until the program clears ThermocronDump.
        PollThermocron(Function() Not ThermocronDump)
        Assert.Equal(sHour, OneWireSim.SimBus.DeviceValue(THERMOCRON, "alarmhour"))
        ' The sample's log 19, 19.5, 20, 20.5 C is kept, in Fahrenheit, with the rate of 10.
        Assert.Contains("Thermochron dump (" & THERMOCRON & "), sample rate 10: 66.2,67.1,68,68.9" & vbCrLf, LogOf(AppDomain.CurrentDomain.BaseDirectory))
        ' A dump round must not also write the ordinary sensor reading line for this serial to the
        ' log.
        Assert.DoesNotContain("Sensor " & THERMOCRON, LogOf(AppDomain.CurrentDomain.BaseDirectory))
    End Sub

    <Fact>
    Public Sub WatchdogRunsEveryTwiceTheLongestPoll()
        ' The field is read from the private shared _MonitorTimer of the CommPort type by name; a
        ' wrong name makes GetType or GetField return Nothing and the test fails with an
        ' exception.
        Dim oTimer As Timers.Timer = DirectCast(GetType(xap1Wire).Assembly.GetType("xapmcs1Wire.CommPort").GetField("_MonitorTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Timers.Timer)
        Assert.True(oTimer.Enabled)
        ' 30000 ms is twice a longest poll of 15000 ms.
        Assert.Equal(30000.0, oTimer.Interval)
    End Sub

    ''' <summary>
    ''' Tray item 1 goes to ShellExecute (logged: no shell32 here); Exit (4) saves the sensors and
    ''' ends the program; started again on an empty bus it shows the saved values.
    ''' </summary>
    <Fact>
    Public Sub TrayExitSavesSensorsAndARestartHasThemBack()
        Dim sBase As String = AppDomain.CurrentDomain.BaseDirectory
        ' The directory name carries PortBase, and any older copy is deleted so the child starts
        ' from a fresh ini and log.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "xapmcs1Wire-exit-" & ProgramFixture.PortBase)
        If Directory.Exists(sDir) Then Directory.Delete(sDir, True)
        Directory.CreateDirectory(Path.Combine(sDir, "Config"))
        For Each s As String In {"xapmcs1Wire.exe", "xapHTTPTray.dll", "OneWireAPI.dll", "VB6Compat.dll"}
            File.Copy(Path.Combine(sBase, s), Path.Combine(sDir, s))
        Next
        Dim sIni As String = Path.Combine(sDir, "Config", "xapmcs1Wire.ini")
        Dim sUrl As String = "http://127.0.0.1:" & (ProgramFixture.PortBase + 87) & "/stat"
        ' The child's HTTP port is set by replacing the exact text HTTPPort="8014"; if the ini
        ' holds that setting written any other way, nothing is replaced and sUrl will not reach
        ' the child.
        File.WriteAllText(sIni, File.ReadAllText(Path.Combine(sBase, "xapmcs1Wire.ini")).Replace("HTTPPort=""8014""", "HTTPPort=""" & (ProgramFixture.PortBase + 87) & """"))
        ' This device file names only the adapter, so on the restart no device can supply readings
        ' and any value shown must come from the ini.
        File.WriteAllText(Path.Combine(sDir, "empty.devices"), "adapter {DS9490} USB1" & vbLf)

        Dim oRun As Process = StartChild(sDir, Path.Combine(sBase, "sample.devices"))
        Try
            ' Both checks run on every attempt; PageOf returns an empty string while the HTTP
            ' server is not yet answering.
            WaitFor(Function() PageOf(sUrl) <> "" And File.ReadAllText(sIni).Contains("[DEVICES_LASTCHANGE]"))
            ' Each line written to standard input selects a tray item by number.
            oRun.StandardInput.WriteLine("1")
            WaitFor(Function() LogOf(sDir).Contains("TraySelection shell32"))
            ' Exit is to write the readings back.
            File.WriteAllText(sIni & ".new", Text.RegularExpressions.Regex.Replace(File.ReadAllText(sIni), "\[DEVICES_VALUE\][^\[]*", ""))
            File.Replace(sIni & ".new", sIni, Nothing)
            oRun.StandardInput.WriteLine("4")
            Assert.True(oRun.WaitForExit(60000))
            ' The pattern expects 70.25 as the second field of the sensor's saved entry.
            Assert.Matches("A100000055667741=[^;]*;70.25;", File.ReadAllText(sIni))

            oRun = StartChild(sDir, Path.Combine(sDir, "empty.devices"))
            ' The saved reading of 70.25 appears on the page with one decimal as 70.2 °F.
            WaitFor(Function() PageOf(sUrl).Contains("70.2&deg;F"))
            oRun.StandardInput.WriteLine("4")
            Assert.True(oRun.WaitForExit(60000))
        Finally
            ' oRun holds whichever child was started last, so a failure in either run kills that
            ' child.
            If Not oRun.HasExited Then oRun.Kill()
        End Try
    End Sub

    ''' <summary>
    ''' Application.DoEvents processes this thread's pending messages, which lets the dialog open
    ''' here; the search checks OpenForms every 50 ms for 10 seconds before it throws.
    ''' </summary>
    Private Function WaitDialog() As MissionControl
        Dim dEnd As Date = Now.AddSeconds(10)
        Do
            Application.DoEvents()
            Dim o As MissionControl = Application.OpenForms.OfType(Of MissionControl)().FirstOrDefault()
            If o IsNot Nothing Then Return o
            Threading.Thread.Sleep(50)
        Loop While Now < dEnd
        Throw New TimeoutException("no MissionControl")
    End Function

    ''' <summary>Polls the DS1921 as its poll timer does, until bDone.</summary>
    Private Sub PollThermocron(ByVal bDone As Func(Of Boolean))
        ' Each attempt builds a fresh queue entry for the Thermocron, reads it, and processes the
        ' queue, so bDone is checked only after a complete round.
        WaitFor(Function()
                    Dim q As New SensorQueue
                    q.Sensor = SensorDictionary(THERMOCRON)
                    GetSensorData(q)
                    ProcessSensorQueue()
                    Return bDone()
                End Function)
    End Sub

    Private Shared Sub WaitFor(ByVal bDone As Func(Of Boolean))
        Dim dEnd As Date = Now.AddSeconds(60)
        ' The condition is tested before the deadline, so a condition that is already met returns
        ' at once; otherwise the assert fails the test with "timed out" after 60 seconds.
        Do Until bDone()
            Assert.True(Now < dEnd, "timed out")
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Private Shared Function PageOf(ByVal sUrl As String) As String
        Try
            Using c As New WebClient
                Return c.DownloadString(sUrl)
            End Using
        Catch ex As Exception
            ' Any error, including a refused connection, gives an empty string, so callers cannot
            ' tell a down server from an empty page.
            Return ""
        End Try
    End Function

    Private Shared Function LogOf(ByVal sDir As String) As String
        ' The log is read from Data\syneTec.txt under the given directory; an empty string means
        ' the file is not there yet.
        Dim sLog As String = Path.Combine(sDir, "Data", "syneTec.txt")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function

    Private Shared Function StartChild(ByVal sDir As String, ByVal sDevices As String) As Process
        ' The copied program runs under mono with its path quoted, so spaces in the temporary path
        ' are allowed.
        Dim si As New ProcessStartInfo("mono", """" & Path.Combine(sDir, "xapmcs1Wire.exe") & """")
        ' Shell execute must be off for standard input to be redirected and for the environment
        ' variables to take effect.
        si.UseShellExecute = False
        si.RedirectStandardInput = True
        si.EnvironmentVariables("ONEWIRE_DEVICE_FILE") = sDevices
        ' The child's xAP ports are also offsets from PortBase, set through environment variables
        ' instead of the ini.
        si.EnvironmentVariables("XAP_LISTEN_PORT") = CStr(ProgramFixture.PortBase + 88)
        si.EnvironmentVariables("XAP_SEND_PORT") = CStr(ProgramFixture.PortBase + 89)
        Return Process.Start(si)
    End Function
End Class
