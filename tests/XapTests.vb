Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports OneWireSim

''' <summary>
''' Jobs 5-8: xAPBSC.query, xAPBSC.cmd, Message.Display and the periodic xAPBSC.info, through
''' ReadMessage as the host hands messages on, with the device state the simulated bus keeps.
''' </summary>
<Collection("Program")>
Public Class XapTests
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal oFixture As ProgramFixture)
        P = oFixture
    End Sub

    ''' <summary>
    ''' Builds the raw text of an xAP message with LF line endings: a header with a fixed uid and a
    ''' test source, then the given blocks appended as they are. When sTarget is Nothing the target
    ''' line is left out, as the Message.Display test needs.
    ''' </summary>
    Private Shared Function Msg(ByVal sClass As String, ByVal sTarget As String, ByVal ParamArray sBlocks() As String) As String
        Return "xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF.1234:00" & vbLf & "class=" & sClass & vbLf &
            "source=test.xap.tester" & vbLf & If(sTarget Is Nothing, "", "target=" & sTarget & vbLf) & "}" & vbLf & String.Join("", sBlocks)
    End Function

    ''' <summary>
    ''' Puts each pair on its own line inside the named block's braces; with no pairs it yields an
    ''' empty block such as the "request" block of a query.
    ''' </summary>
    Private Shared Function Block(ByVal sName As String, ByVal ParamArray sPairs() As String) As String
        Return sName & vbLf & "{" & vbLf & String.Join("", sPairs.Select(Function(s) s & vbLf)) & "}" & vbLf
    End Function

    ''' <summary>
    ''' Addresses the plugin's own source with the ":&gt;" subaddress, so the blocks' ID lines
    ''' choose the outputs.
    ''' </summary>
    Private Shared Function Cmd(ByVal ParamArray sBlocks() As String) As String
        Return Msg("xAPBSC.cmd", PLUGIN_XAP_SOURCE & ":>", sBlocks)
    End Function

    ''' <summary>Waits up to 30 seconds (an output may wait for the next queue run) for a device value.</summary>
    Private Shared Function WaitState(ByVal sAddress As String, ByVal sKey As String, ByVal fOk As Func(Of String, Boolean)) As String
        ' Polls every 50 ms. Once the deadline passes it returns whatever value it last read, so
        ' the caller's assert reports the actual value instead of hanging.
        Dim dEnd As Date = Now.AddSeconds(30)
        Do
            Dim s As String = SimBus.DeviceValue(sAddress, sKey)
            If fOk(s) OrElse Now > dEnd Then Return s
            Thread.Sleep(50)
        Loop
    End Function

    Private Shared Sub AssertState(ByVal sAddress As String, ByVal sKey As String, ByVal sValue As String)
        Assert.Equal(sValue, WaitState(sAddress, sKey, Function(s) s = sValue))
    End Sub

    ''' <summary>
    ''' Unlike the other tests, this one sends a real UDP datagram to loopback on the fixture's
    ''' listen port rather than handing text to P.Receive.
    ''' </summary>
    <Fact>
    Public Sub QueryDatagramAnswersInfoInXapFormat()
        ' Taking the count first makes WaitSent and Sent look only at messages sent after this
        ' point.
        Dim iFrom As Integer = P.Count
        Dim b As Byte() = Text.Encoding.ASCII.GetBytes(Msg("xAPBSC.query", PLUGIN_XAP_SOURCE & ":xapmcs1Wire_Dimmer.>", Block("request")))
        Using c As New UdpClient()
            c.Send(b, b.Length, New IPEndPoint(IPAddress.Loopback, ProgramFixture.XapListenPort))
        End Using
        Dim s As String = P.WaitSent(iFrom, "class=xAPBSC.info", "Dimmer.55000000F0E1D22C")
        Assert.NotNull(s)
        ' The expected header is exact: the uid comes from uID("0088"), the same ID the commands
        ' below use for this dimmer, and the source ends in ".Index".
        Assert.StartsWith("xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=" & uID("0088") & vbLf &
            "class=xAPBSC.info" & vbLf & "source=" & PLUGIN_XAP_SOURCE & ":xapmcs1Wire_Dimmer.55000000F0E1D22C.Index" & vbLf & "}" & vbLf &
            "output.state" & vbLf & "{" & vbLf, s)
        ' The level is given as n/255 on the last pair, and the block's brace ends the message.
        Assert.Matches("\nLevel=\d+/255\n}\n$", s)
    End Sub

    <Fact>
    Public Sub QueryMatchesWildcardTargetAndSubaddressOnly()
        Dim iFrom As Integer = P.Count
        ' The source is changed in its "branelor." part, so this query should not be answered.
        P.Receive(Msg("xAPBSC.query", PLUGIN_XAP_SOURCE.Replace("branelor.", "other.") & ":>", Block("request")))
        ' A "*" segment in the source and a lower-case subaddress should still match the Pump's
        ' "Relay.1" endpoint.
        P.Receive(Msg("xAPBSC.query", PLUGIN_XAP_SOURCE.Replace(".OneWire.", ".*.") & ":*.8c00000014b2c312.relay", Block("request")))
        Dim s As String = P.WaitSent(iFrom, "class=xAPBSC.info", ":xapmcs1Wire_Pump.8C00000014B2C312.Relay.1" & vbLf)
        Assert.NotNull(s)
        Assert.Contains("output.state" & vbLf & "{" & vbLf & "State=", s)
        ' Exactly one info since iFrom shows that the first query was ignored and the second
        ' matched a single endpoint.
        Assert.Single(P.Sent(iFrom, "class=xAPBSC.info"))
    End Sub

    <Fact>
    Public Sub CmdBlocksSwitchEachRelayFamily()
        Dim iFrom As Integer = P.Count
        Try
            ' Four numbered blocks in one command; the expected latches are 1, 2, 1 and 127. 127
            ' is 255 with only bit 128 cleared.
            P.Receive(Cmd(Block("output.state.1", "ID=0058", "State=ON"), Block("output.state.2", "ID=0051", "State=ON"),
                Block("output.state.3", "ID=0060", "State=ON"), Block("output.state.4", "ID=0077", "State=OFF")))
            AssertState("1B0000001C2D3E05", "latch", "1")
            AssertState("8C00000014B2C312", "latch", "2")
            AssertState("A700000023CD4E3A", "latch", "1")
            AssertState("930000000BC23D29", "latch", "127")
            Assert.NotNull(P.WaitSent(iFrom, "class=xAPBSC.event", "Light.1B0000001C2D3E05.Relay" & vbLf, "State=ON"))
            Assert.NotNull(P.WaitSent(iFrom, "class=xAPBSC.event", "Heater.A700000023CD4E3A.Relay.0" & vbLf, "State=ON"))
        Finally
            ' Reversing every block in Finally leaves the outputs as later tests expect, and the
            ' asserts after End Try confirm it.
            P.Receive(Cmd(Block("output.state.1", "ID=0058", "State=OFF"), Block("output.state.2", "ID=0051", "State=OFF"),
                Block("output.state.3", "ID=0060", "State=OFF"), Block("output.state.4", "ID=0077", "State=ON")))
        End Try
        AssertState("1B0000001C2D3E05", "latch", "0")
        AssertState("8C00000014B2C312", "latch", "0")
        AssertState("A700000023CD4E3A", "latch", "0")
        AssertState("930000000BC23D29", "latch", "255")
    End Sub

    <Fact>
    Public Sub CmdSetsWiperLevelAndLcdText()
        ' The LCD size globals are saved here so the 4 x 20 case below can be undone.
        Dim iFrom As Integer = P.Count, sRows As String = gLCDRows, sCols As String = gLCDCols
        Try
            P.Receive(Cmd(Block("output.state", "ID=0088", "State=ON", "Level=200")))
            AssertState("55000000F0E1D22C", "wiper", "200")
            Assert.NotNull(P.WaitSent(iFrom, "class=xAPBSC.event", "Dimmer.55000000F0E1D22C", "Level=200/255"))
            ' DS2890Write selects the pot by its address and commits the wiper with the release code.
            Common.adapter.beginExclusive(True) : DS2890Write("55000000F0E1D22C", 77) : Common.adapter.endExclusive()
            ' Read without waiting, because the direct write above has already run by this point.
            Assert.Equal("77", SimBus.DeviceValue("55000000F0E1D22C", "wiper"))
            ' With no Level the wiper goes to 0, and the value kept is that level.
            P.Receive(Cmd(Block("output.state", "ID=0088", "State=ON")))
            ' The kept value is asserted right after Receive with no wait, whereas the wiper
            ' itself is awaited.
            Assert.Equal("0", SensorDictionary("55000000F0E1D22C").Value(0))
            AssertState("55000000F0E1D22C", "wiper", "0")
            ' Text after "!" is hex byte pairs.
            P.Receive(Cmd(Block("output.state", "ID=006B", "State=ON", "Text=!48656C6C6F")))
            AssertState("6E0000000AB12C29", "lcd1", "Hello")
            Assert.NotNull(P.WaitSent(iFrom, "class=xAPBSC.event", "Display.6E0000000AB12C29.Text" & vbLf, "State=ON"))
            ' On 4 x 20, each newline starts the next row and a line wraps at 20 characters.
            gLCDRows = "4" : gLCDCols = "20"
            ' Worked case: the rows expected are "AB", "CD", a third line of 21 characters cut at
            ' 20, and its last character "U" wrapped onto row 4.
            P.Receive(Cmd(Block("output.state", "ID=006B", "State=ON", "Text=!41420A43440A4142434445464748494A4B4C4D4E4F505152535455")))
            AssertState("6E0000000AB12C29", "lcd4", "U")
            Assert.Equal({"AB", "CD", "ABCDEFGHIJKLMNOPQRST"}, {"lcd1", "lcd2", "lcd3"}.Select(Function(k) SimBus.DeviceValue("6E0000000AB12C29", k)))
        Finally
            ' The globals are restored before the final command, and the dimmer is left at level
            ' 128.
            gLCDRows = sRows : gLCDCols = sCols
            P.Receive(Cmd(Block("output.state", "ID=0088", "State=ON", "Level=128")))
        End Try
        AssertState("55000000F0E1D22C", "wiper", "128")
    End Sub

    <Fact>
    Public Sub MessageDisplayWritesLinesCutToLcdColumns()
        ' No target is given. The expected second row is the line cut back to "Wind 17 mph and",
        ' 15 characters, with the rest of the line dropped.
        P.Receive(Msg("Message.Display", Nothing, Block("Display.Text", "Line1=Rain today", "Line2=Wind 17 mph and gusting")))
        AssertState("6E0000000AB12C29", "lcd1", "Rain today")
        AssertState("6E0000000AB12C29", "lcd2", "Wind 17 mph and")
    End Sub

    <Fact>
    Public Sub SendBscInfoSettingStartsPeriodicInfo()
        Dim iFrom As Integer = P.Count
        ' The minute of BSCTimer is shortened for the test.
        xAPModule.BSCTimer.Interval = 200
        Try
            ' The setting is written to the INI file and then passed to the form; the info burst
            ' is expected only after that.
            hs.SaveINISetting("ONEWIRE", "sendbscinfo", "2", XAP_INI_FILE)
            P.Form.SetInternalValue("ONEWIRE", "sendbscinfo", "2", XAP_INI_FILE)
            Assert.NotNull(P.WaitSent(iFrom, "class=xAPBSC.info", "Light.1B0000001C2D3E05.Relay" & vbLf))
        Finally
            ' The one-minute interval is restored and the setting is set back to 0, which the
            ' assert below shows disables BSCTimer.
            xAPModule.BSCTimer.Interval = 60000
            hs.SaveINISetting("ONEWIRE", "sendbscinfo", "0", XAP_INI_FILE)
            P.Form.SetInternalValue("ONEWIRE", "sendbscinfo", "0", XAP_INI_FILE)
        End Try
        Assert.False(xAPModule.BSCTimer.Enabled)
        ' Let a burst already under way end before other tests count messages.
        Dim iCount As Integer = -1
        Do Until P.Sent(iFrom, "class=xAPBSC.info").Count = iCount
            iCount = P.Sent(iFrom, "class=xAPBSC.info").Count
            Thread.Sleep(300)
        Loop
    End Sub

    <Fact>
    Public Sub CmdFindsOutputsByTargetAndIgnoresOthers()
        Dim oSensor As Sensor = SensorDictionary("930000000BC23D29")
        ' A second output on the DS2408 before the one the target names.
        oSensor.FunctionType(6) = 12
        Try
            ' Wrong source, so nothing should switch; the two latches checked at the end stay 0
            ' because of this.
            P.Receive(Msg("xAPBSC.cmd", PLUGIN_XAP_SOURCE.Replace("branelor.", "other.") & ":>", Block("output.state", "ID=0058", "State=ON")))
            ' ID 00F7 names the DS2408 output that comes after the added one; the target should
            ' pick it and not the first.
            P.Receive(Cmd(Block("output.state", "ID=00F7", "State=ON")))
            ' The target is the Siren endpoint and the block has no ID, so the output is found by
            ' the target alone.
            P.Receive(Msg("xAPBSC.cmd", PLUGIN_XAP_SOURCE & ":xapmcs1Wire_Siren.>", Block("output.state", "State=OFF")))
            ' Waits only for bit 128 of the latch to clear and ignores the other bits.
            Assert.Equal(0, CInt(WaitState("930000000BC23D29", "latch", Function(s) (CInt(s) And 128) = 0)) And 128)
            Assert.Equal("0", SimBus.DeviceValue("1B0000001C2D3E05", "latch"))
            Assert.Equal("0", SimBus.DeviceValue("8C00000014B2C312", "latch"))
        Finally
            oSensor.FunctionType(6) = 11
            ' Switching ID 0077 on brings the latch back to 255, which the last assert checks.
            P.Receive(Cmd(Block("output.state", "ID=0077", "State=ON")))
        End Try
        AssertState("930000000BC23D29", "latch", "255")
    End Sub
End Class
