Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Jobs 9 and 10: the /stat, /comm and /mess pages, as the host hands requests to SendPage.
''' Tests that save restore what they change.
''' </summary>
<Collection("Program")>
Public Class PageTests
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal oFixture As ProgramFixture)
        P = oFixture
    End Sub

    Private Shared Function Ini(ByVal sSection As String, ByVal sKey As String, Optional ByVal sDefault As String = "") As String
        ' Quotes stored around ini values are stripped, and appending "" turns a Nothing result
        ' into an empty string.
        Return Replace(hs.GetIniSetting(sSection, sKey, sDefault, "xapmcs1Wire.ini"), """", "") & ""
    End Function

    ''' <summary>The page's key of a row: the device's place in SensorDictionary * 8 + channel.</summary>
    Private Shared Function Key(ByVal sSerial As String, ByVal iChannel As Integer) As Integer
        ' The key assumes the page numbers its rows in SensorDictionary's key order. For example,
        ' channel 2 of the fourth device gives 3*8+2 = 26, and a serial missing from the
        ' dictionary gives -8 plus the channel.
        Return SensorDictionary.Keys.ToList().IndexOf(sSerial) * 8 + iChannel
    End Function

    ''' <summary>The fields of one row as the page posts them, e.g. Row(s, 0, "Name=x", "Type=Switch").</summary>
    Private Shared Function Row(ByVal sSerial As String, ByVal iChannel As Integer, ParamArray sFields() As String) As String
        Dim k As Integer = Key(sSerial, iChannel)
        ' With key 26, Row(s, 2, "Name=x y") gives "&Key26=26&Name26=x%20y"; each field is split
        ' at '=', so a value must not itself contain '='.
        Return "&Key" & k & "=" & k & String.Concat(sFields.Select(Function(f) "&" & f.Split("="c)(0) & k & "=" & Uri.EscapeDataString(f.Split("="c)(1))))
    End Function

    ''' <summary>
    ''' Shows the page, then presses Save with the given rows, every general setting as it stands
    ''' (as an unchanged form posts it) and the changed settings ("key=value").
    ''' </summary>
    Private Function Save(ByVal sRows As String, ParamArray sSettings() As String) As String
        ' The page is shown first so that the status table the save reads is built.
        P.Page("\stat")
        Return P.Page("\stat", SaveForm(sRows, sSettings))
    End Function

    ''' <summary>The post of Save, as Save describes it.</summary>
    Private Shared Function SaveForm(ByVal sRows As String, ParamArray sSettings() As String) As String
        Dim o As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Every general setting starts from its current ini value, or from its default when unset,
        ' so the post leaves untouched settings unchanged.
        For i As Integer = 0 To UBound(gArrIniKey)
            o(gArrIniKey(i)) = Replace(hs.GetIniSetting("ONEWIRE", gArrIniKey(i), CStr(gArrIniDefault(i)), "xapmcs1Wire.ini"), """", "")
        Next
        For Each s As String In sSettings
            ' The dictionary ignores case, so a setting passed as "minimumhumidity=30" replaces
            ' the entry read from the ini whatever the case of the ini key.
            o(s.Split("="c)(0)) = s.Split("="c)(1)
        Next
        ' The post begins with clientvalue=yes&Save=Save, followed by the rows and then every
        ' setting escaped; the & "" keeps a Nothing value from failing.
        Return "clientvalue=yes&Save=Save" & sRows & String.Concat(o.Select(Function(kv) "&" & kv.Key & "=" & Uri.EscapeDataString(kv.Value & "")))
    End Function

    Private Shared Function WaitDevice(ByVal sAddress As String, ByVal sKey As String, ByVal sValue As String) As String
        Dim dEnd As Date = Now.AddSeconds(5)
        ' The loop waits up to 5 seconds and then returns the value it finds, so a failing assert
        ' shows the actual device value.
        Do While OneWireSim.SimBus.DeviceValue(sAddress, sKey) <> sValue And Now < dEnd
            Thread.Sleep(50)
        Loop
        Return OneWireSim.SimBus.DeviceValue(sAddress, sKey)
    End Function

    <Fact>
    Public Sub StatShowsSensorTableAndSettings()
        Dim s As String = P.Page("\stat")
        Dim k As Integer = Key("D50000034F1A2B28", 0)
        Assert.Contains("name='Name" & k & "' value='Outside'", s)
        ' The delete choice comes first in the list, and the sensor's current type is the one
        ' marked selected.
        Assert.Contains("name='Type" & k & "' size='1'><option value='Delete Sensor'>Delete Sensor</option><option selected='Temperature'>", s)
        ' A DS2438 A/D channel may also be a switch (the handler's threshold).
        Assert.Contains("<option value='Switch'>", Regex.Match(s, "name='Type" & Key("3A00000112AB3C26", 2) & "'.*?</select>").Value)
        ' The rain gauge's rate (ComputeWaterCount writes it on channel 1) can be chosen there.
        Assert.Contains("<option selected='Rain Rate'>", Regex.Match(s, "name='Type" & Key("2E000000DEAD011D", 1) & "'.*?</select>").Value)
        For Each sPart As String In {"Serial Comm", "Units of Measure", "Formatting", "Rejected Sensor Management", "Humidity", "Barometric Pressure", "LCD Display", "User-Defined Types", "xAP / HTTP", "Query Devices", "Copyright", "href=""/mess""", "name='Background' value='E0E0E0'"}
            Assert.Contains(sPart, s)
        Next
        Assert.EndsWith("</html>" & vbCrLf, s)
    End Sub

    <Fact>
    Public Sub HeaderButtonsSortAndFilterPicksRows()
        ' Each row is found by the 16 word characters written just before its hidden Key input, so
        ' a device appears once for each of its channel rows.
        Dim sRows As Func(Of String, List(Of String)) = Function(sPage) Regex.Matches(sPage, "(\w{16})<input type='hidden' name='Key").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        P.Page("\stat", "clientvalue=yes&Name=Name")
        ' Name is posted twice; after the second press the stored direction is DESC.
        Dim l As List(Of String) = sRows(P.Page("\stat", "clientvalue=yes&Name=Name"))
        Assert.Equal("DESC", Ini("ONEWIRE", "StatusSortDirection"))
        Assert.Equal("1E00000023CD4F3A", l(0)) ' Window
        ' Rev sorts on reverse polarity, then channel: the channel-0 rows of all devices first.
        l = sRows(P.Page("\stat", "clientvalue=yes&Rev=Rev"))
        Assert.Equal("REVERSE", Ini("ONEWIRE", "StatusSortKey"))
        ' After the REVERSE sort, the first five rows come from five different devices, which are
        ' their channel-0 rows.
        Assert.Equal(5, l.Take(5).Distinct().Count())
        l = sRows(P.Page("\stat", "clientvalue=yes&Serial=Serial"))
        ' The serial sort keeps rows of the same device together, so the first two rows share a
        ' serial.
        Assert.Equal(l(0), l(1))
        ' The filter shows only the chosen rows; the others go along hidden.
        Dim s As String = P.Page("\stat", "clientvalue=yes&aFilter=Type+Relay")
        Assert.Equal({"1B0000001C2D3E05", "8C00000014B2C312", "930000000BC23D29", "A700000023CD4E3A"}, sRows(s).Distinct())
        Assert.Contains("<input type='hidden' name='Name" & Key("D50000034F1A2B28", 0) & "' value='Outside'>", s)
        ' An empty filter shows every row again.
        Assert.Contains("D50000034F1A2B28", sRows(P.Page("\stat", "clientvalue=yes&aFilter=")))
    End Sub

    <Fact>
    Public Sub SaveWritesTheIniAndAppliesIt()
        Const G As String = "7F000000A1B2C322", C As String = "C4000000DE0F121D"
        Dim sHumidity As String = Ini("ONEWIRE", "minimumhumidity", "20")
        ' The row with Poll=20000 gives the garage device a poll rate that the rest of the program
        ' does not use yet, which is why the asserts check that PollDictionary gains P20000.
        Dim s As String = Save(Row(G, 0, "Name=Garage Two", "Type=Temperature", "Cal=1.5", "Poll=20000", "Ignore=1", "Resolution=1") &
                               Row(G, 1, "Name=Door", "Type=Switch", "Cal=0", "Ignore=1", "Reverse=1") &
                               Row(C, 5, "Name=Water", "Type=Cum Gallon", "Cal=0"),
                               "minimumhumidity=30", "decimalcharacter=,", "SigDigits35=3")
        Try
            ' Names are saved as one entry per device with eight ';'-separated fields, one for
            ' each channel.
            Assert.Equal("Garage Two;Door;;;;;;", Ini("DEVICES_NAME", G))
            Assert.Equal("20000", Ini("DEVICES_POLL", G))
            ' The sixth field is channel 5, where "Cum Gallon" is saved as type 29.
            Assert.Equal("29", Ini("DEVICES_TYPE", C).Split(";"c)(5))
            ' SigDigits35 is saved under the name Sunlight and read back into
            ' Significant_Digits(35).
            Assert.Equal("3", Ini("SIGNIFICANT_DIGITS", "Sunlight"))
            With SensorDictionary(G)
                Assert.Equal({"Garage Two", "1.5", "20000", "True", "True", "29"}, {.Name(0), CStr(.Calibration(0, 0)), CStr(.Poll), CStr(.LowResolution(0)), CStr(.ReversePolarity(1)), CStr(SensorDictionary(C).FunctionType(5))})
            End With
            Assert.True(PollDictionary.ContainsKey("P20000"))
            Assert.Equal({30S, 3S}, {MinimumHumidity, Significant_Digits(35)})
            Assert.Equal(",", gDecimalCharacter)
            Assert.Contains("value='Garage Two'", s)
            Assert.Contains("name='minimumhumidity' value='30'", s)
        Finally
            ' The restore sets the counter's channel back to "Delete Sensor", which is stored as
            ' type -1; this is checked after the Finally.
            Save(Row(G, 0, "Name=Garage", "Type=Temperature", "Cal=0", "Poll=15000", "Ignore=1") & Row(G, 1, "Name=", "Type=Switch", "Cal=0", "Ignore=1") &
                 Row(C, 5, "Name=", "Type=Delete Sensor", "Cal=0"), "minimumhumidity=" & sHumidity, "decimalcharacter=.", "SigDigits35=0")
        End Try
        Assert.Equal({"Garage", "15000", "-1"}, {SensorDictionary(G).Name(0), CStr(SensorDictionary(G).Poll), CStr(SensorDictionary(C).FunctionType(5))})
    End Sub

    <Fact>
    Public Sub SaveBeforeAnyPageIsShownSavesTheForm()
        ' As after a start, with the page open from before it: no table built yet, and a device
        ' found since then (so not on that page) has no names yet.
        Const G As String = "7F000000A1B2C322", E As String = "E8000801B3C4D510"
        ' Clearing the private shared oRS field of StatusASP makes the program behave as if no
        ' page had been built since start.
        GetType(StatusASP).GetField("oRS", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        SensorDictionary(E).Name(0) = Nothing
        Try
            P.Page("\stat", SaveForm(Row(G, 0, "Name=Garage Two", "Type=Temperature", "Cal=0", "Poll=15000", "Ignore=1")))
            ' E's names had been cleared and E is not in the post, so it is saved with eight empty
            ' fields; the device not in the post keeps its saved names.
            Assert.Equal({"Garage Two;;;;;;;", ";;;;;;;", "Outside;Frost;;;;;;"}, {Ini("DEVICES_NAME", G), Ini("DEVICES_NAME", E), Ini("DEVICES_NAME", "D50000034F1A2B28")})
        Finally
            Save(Row(G, 0, "Name=Garage", "Type=Temperature", "Cal=0", "Poll=15000", "Ignore=1") & Row(E, 0, "Name=Loft", "Type=Temperature", "Cal=0", "Poll=15000", "Ignore=1"))
        End Try
    End Sub

    <Fact>
    Public Sub UnsavedSettingsShowAsTheProgramReadsThem()
        ' So that a Save of the page as shown keeps them: DisplayText on, minimum humidity 20.
        Dim sIni As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config", "xapmcs1Wire.ini")
        hs.FlushIniCache()
        ' The displaykey and minimumhumidity lines are deleted from the ini file itself, without
        ' regard to case, after the cache has been flushed.
        IO.File.WriteAllText(sIni, Regex.Replace(IO.File.ReadAllText(sIni), "(?im)^(displaykey|minimumhumidity)=.*\r?\n", ""))
        IO.File.SetLastWriteTimeUtc(sIni, Date.UtcNow.AddSeconds(1))
        Dim s As String = P.Page("\stat")
        ' With both lines removed, the page must show the values the program uses when they are
        ' absent: display key checked and humidity 20.
        Assert.Contains("name='displaykey' value='1' checked ", s)
        Assert.Contains("name='minimumhumidity' value='20'", s)
    End Sub

    <Fact>
    Public Sub SaveRewritesTheDS2408BetweenLcdAndRelays()
        Const D As String = "6E0000000AB12C29"
        ' This is the hex key of pin 3, which the program keeps in MessageDisplayCollection while
        ' that pin drives the LCD.
        Dim sLcd As String = ToHex(CShort(SensorDictionary(D).Index * 8 + 3))
        Try
            ' Pin 3 back to a switch makes all eight switches; pin 7 made a relay in the same Save stays one.
            Save(Row(D, 3, "Name=Display", "Type=Switch", "Cal=0", "Ignore=1") & Row(D, 7, "Name=Bell", "Type=Relay", "Cal=0", "Ignore=1"))
            ' Seven fields are 11 and channel 7 is 12, matching the switch and relay types of this
            ' Save.
            Assert.Equal("11;11;11;11;11;11;11;12", Ini("DEVICES_TYPE", D))
            Assert.Equal(12, CInt(SensorDictionary(D).FunctionType(7)))
            Assert.DoesNotContain(sLcd, MessageDisplayCollection.Cast(Of String))
        Finally
            Save(Row(D, 3, "Name=Display", "Type=Text", "Cal=0", "Ignore=1") & Row(D, 7, "Name=-1", "Type=Delete Sensor", "Cal=0"))
        End Try
        ' After the restore, pin 3 is type 28 again and pins 4 to 7 are -1.
        Assert.Equal("11;11;11;28;-1;-1;-1;-1", Ini("DEVICES_TYPE", D))
        Assert.Contains(sLcd, MessageDisplayCollection.Cast(Of String))
    End Sub

    <Fact>
    Public Sub BlankAndNonNumericFieldsAreSavedAsTheCodeReadsThem()
        Const E As String = "E8000801B3C4D510"
        Dim sHumidity As String = Ini("ONEWIRE", "minimumhumidity", "20")
        Try
            Dim s As String = Save(Row(E, 0, "Name=Loft", "Type=Temperature", "Cal=x", "Poll=", "Ignore=1") & Row(E, 1, "Name=", "Type=Switch", "Cal=0", "Ignore=1"),
                                   "minimumhumidity=wet", "SigDigits36=abc", "SigDigits0=")
            Assert.Contains("Query Devices", s)
            ' The non-numeric Cal of "x" and the empty Poll both end up as 0, in the ini and in
            ' the sensor.
            Assert.Equal({"0", "0", "0"}, {Ini("DEVICES_POLL", E), CStr(SensorDictionary(E).Poll), CStr(SensorDictionary(E).Calibration(0, 0))})
            ' SigDigits36 is stored as the text typed, under the name Unknown, and SigDigits0
            ' under Temperature is stored empty.
            Assert.Equal({"abc", ""}, {Ini("SIGNIFICANT_DIGITS", "Unknown"), Ini("SIGNIFICANT_DIGITS", "Temperature")})
            ' Read back, the text "abc" and "wet" become 0, while the empty SigDigits0 becomes 1.
            Assert.Equal({0S, 0S, 1S}, {MinimumHumidity, Significant_Digits(36), Significant_Digits(0)})
            Assert.Contains("name='minimumhumidity' value='wet'", s)
        Finally
            Save(Row(E, 0, "Name=Loft", "Type=Temperature", "Cal=0", "Poll=15000", "Ignore=1"), "minimumhumidity=" & sHumidity, "SigDigits36=0")
        End Try
        Assert.Equal(15000, SensorDictionary(E).Poll)
    End Sub

    <Fact>
    Public Sub ButtonsSearchScanAndQuery()
        ' The port is saved as a quoted empty string, so the Search button has to find the adapter
        ' port itself.
        hs.SaveINISetting("ONEWIRE", "DSPort", """""", "xapmcs1Wire.ini")
        P.Page("\stat", "clientvalue=yes&DS9097Ports=Search")
        Assert.Equal("<USB1>", Ini("ONEWIRE", "DSPort"))
        ' Marking the device absent lets the poll Search show that it finds the device again.
        SensorDictionary("4400000198765401").Present = False
        P.Page("\stat", "clientvalue=yes&DS9097Poll=Search")
        Assert.True(SensorDictionary("4400000198765401").Present)
        Dim n As Integer = P.Count
        P.Page("\stat", "clientvalue=yes&BSCQuery=Report")
        Assert.NotNull(P.WaitSent(n, "class=xAPBSC.info", "xapmcs1Wire_Outside.D50000034F1A2B28.Temperature"))
    End Sub

    <Fact>
    Public Sub RowButtonsReachTheDevices()
        P.Page("\stat")
        Dim k As Integer = Key("8C00000014B2C312", 1)
        ' The row key of channel 1 turns that relay on; the latch value 2 has only bit 1 set, the
        ' bit of channel 1.
        P.Page("\stat", "clientinput=" & k & "&clientvalue=ON")
        Assert.Equal("2", WaitDevice("8C00000014B2C312", "latch", "2"))
        P.Page("\stat", "clientinput=" & k & "&clientvalue=OFF")
        Assert.Equal("0", WaitDevice("8C00000014B2C312", "latch", "0"))
        k = Key("6E0000000AB12C29", 3)
        ' The typed text goes in the field named Text plus the row key, and the '+' signs decode
        ' to spaces.
        P.Page("\stat", "clientinput=" & k & "&clientvalue=Enter&Text" & k & "=From+the+page")
        Assert.Equal("From the page", WaitDevice("6E0000000AB12C29", "lcd1", "From the page"))
        k = Key("55000000F0E1D22C", 0)
        P.Page("\stat", "clientinput=" & k & "&clientvalue=Enter&Text" & k & "=200")
        Assert.Equal("200", WaitDevice("55000000F0E1D22C", "wiper", "200"))
        ' The wiper is set back to 128 for later tests, without waiting for it.
        P.Page("\stat", "clientinput=" & k & "&clientvalue=Enter&Text" & k & "=128")
    End Sub

    <Fact>
    Public Sub CommAndMessPagesShowEchoAndLog()
        Echo("", "", "echo from PageTests", "")
        hsWritelog("PageTests", "logged for the page")
        Dim sComm As String = P.Page("\comm"), sMess As String = P.Page("\mess")
        Assert.Contains(" echo from PageTests<br>", sComm)
        Assert.Contains(" | PageTests | logged for the page<br>", sMess)
        ' Log lines appear as time | source | text, with no "LOG: " prefix.
        Assert.DoesNotContain("LOG: ", sMess)
        For Each s As String In {sComm, sMess}
            Assert.Contains("Copyright", s)
            Assert.Contains("<a href=""/stat""", s)
        Next
    End Sub
End Class
