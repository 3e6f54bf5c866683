Imports System.IO

''' <summary>
''' Job 1: the program's own start (Load, InitHW) against the sample bus and settings.
''' </summary>
<Collection("Program")>
Public Class StartTests
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal oFixture As ProgramFixture)
        P = oFixture
    End Sub

    <Fact>
    Public Sub StartFindsTheBusReportsAndServesIt()
        ' Every device of the file, trunk and branches, is known, with the branch it sits on.
        Assert.True(SensorDictionary.ContainsKey("D50000034F1A2B28"))
        Assert.Equal("B50000000E0F10EF", SensorDictionary("1E00000023CD4F3A").HubDevice)
        Assert.Equal(2, CInt(SensorDictionary("1E00000023CD4F3A").HubChannel))
        Assert.True(SensorDictionary("B70000034F1A2C28").Present)
        ' The scan's findings are saved.
        Dim sIni As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config", "xapmcs1Wire.ini"))
        Assert.Contains("[DEVICES_VALUE]", sIni)
        ' The first readings went out as events, the page lists the devices, the log holds no failure.
        Assert.NotNull(P.WaitSent(0, "class=xAPBSC.event", "xapmcs1Wire_Outside.D50000034F1A2B28.Temperature", "Text=70.7"))
        Assert.Contains("D50000034F1A2B28", P.Page("\stat"))
        Assert.All(P.StartLog.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries), Sub(l) Assert.Contains("Single Channel Mode", l))
    End Sub
End Class
