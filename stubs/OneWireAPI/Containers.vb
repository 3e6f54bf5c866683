' Stand-in for the 1-Wire API for .NET (namespace com.dalsemi.onewire.container) and for the
' 1-Wire devices, written for this project. One class per family the program uses, named as the
' program expects (TypeName is tested), with only the members it calls. Getters return the raw
' readings of the device-file keys named below; all computing stays in the program. A device that
' is not present (not in the file, or on a hub branch that is off) makes reads and writes throw
' OneWireException.
Imports OneWireSim

Namespace com.dalsemi.onewire.container

    Public Class OneWireContainer
        Friend Device As SimDevice

        Friend Shared Function Create(ByVal d As SimDevice) As OneWireContainer
            Dim c As OneWireContainer
            Select Case d.Family
                Case &H1 : c = New OneWireContainer01
                Case &H5 : c = New OneWireContainer05
                Case &H9 : c = New OneWireContainer09
                Case &H10 : c = New OneWireContainer10
                Case &H12 : c = New OneWireContainer12
                Case &H1D : c = New OneWireContainer1D
                Case &H1F : c = New OneWireContainer1F
                Case &H20 : c = New OneWireContainer20
                Case &H21 : c = New OneWireContainer21
                Case &H22 : c = New OneWireContainer22
                Case &H26 : c = New OneWireContainer26
                Case &H28 : c = New OneWireContainer28
                Case &H29 : c = New OneWireContainer29
                Case &H2C : c = New OneWireContainer2C
                Case &H30 : c = New OneWireContainer30
                Case &H3A : c = New OneWireContainer3A
                Case &H41 : c = New OneWireContainer41
                Case Else : c = New OneWireContainer
            End Select
            c.Device = d
            Return c
        End Function

        ''' <summary>The part name that the program's GetDeviceFamily maps.</summary>
        Public Function getName() As String
            Select Case Device.Family
                Case &H1 : Return "DS1990A"
                Case &H5 : Return "DS2405"
                Case &H9 : Return "DS1982"
                Case &H10 : Return "DS1920"
                Case &H12 : Return "DS2406"
                Case &H1D : Return "DS2423"
                Case &H1F : Return "DS2409"
                Case &H20 : Return "DS2450"
                Case &H21 : Return "DS1921"
                Case &H22 : Return "DS1822"
                Case &H26 : Return "DS2438"
                Case &H28 : Return "DS18B20"
                Case &H29 : Return "DS2408"
                Case &H2C : Return "DS2890"
                Case &H30 : Return "DS2760"
                Case &H3A : Return "DS2413"
                Case &H41 : Return "DS1922/DS1923"
            End Select
            Return "Device type: " & Device.Family.ToString("X2")
        End Function

        Public Function getAddressAsString() As String
            Return Device.Address
        End Function

        Public Function isPresent() As Boolean
            SyncLock SimBus.Gate
                Return SimBus.IsVisible(Device)
            End SyncLock
        End Function

        Public Function readDevice() As SByte()
            SyncLock SimBus.Gate
                Return SimState.Read(Device)
            End SyncLock
        End Function

        Public Sub writeDevice(ByVal state As SByte())
            SyncLock SimBus.Gate
                SimState.Write(Device, state)
            End SyncLock
        End Sub

        Friend Function Field(ByVal state As SByte(), ByVal key As String) As Double
            Return SimState.GetField(Device, state, key)
        End Function

        Friend Sub SetField(ByVal state As SByte(), ByVal key As String, ByVal value As Double)
            SimState.SetField(Device, state, key, value)
        End Sub

        ''' <summary>A direct device write (not through a state array).</summary>
        Friend Sub Store(ByVal key As String, ByVal value As Double)
            SyncLock SimBus.Gate
                SimState.RequirePresent(Device)
                Device.SetNumber(key, value)
                SimBus.Flush()
            End SyncLock
        End Sub
    End Class

    ''' <summary>DS1990A iButton: presence only.</summary>
    Public Class OneWireContainer01
        Inherits OneWireContainer
    End Class

    ''' <summary>DS1982 memory iButton: presence only.</summary>
    Public Class OneWireContainer09
        Inherits OneWireContainer
    End Class

    ''' <summary>DS2405 (05), DS2406 (12), DS2409 (1F), DS2408 (29) and DS2413 (3A) share these.</summary>
    Public Class OneWireContainer05
        Inherits SwitchBase
    End Class

    Public Class OneWireContainer12
        Inherits SwitchBase
    End Class

    ''' <summary>DS2409 coupler: latch bit 0 is the main branch, bit 1 the aux branch.</summary>
    Public Class OneWireContainer1F
        Inherits SwitchBase
    End Class

    ''' <summary>DS2408: eight channels (bits 0-7); byte traffic in SimProtocol.</summary>
    Public Class OneWireContainer29
        Inherits SwitchBase
    End Class

    Public Class OneWireContainer3A
        Inherits SwitchBase
    End Class

    ''' <summary>DS1920 (10), DS1822 (22), DS18B20 (28): keys temp (degrees C) and res.</summary>
    Public Class OneWireContainer10
        Inherits ResolutionBase
    End Class

    Public Class OneWireContainer22
        Inherits ResolutionBase
    End Class

    Public Class OneWireContainer28
        Inherits ResolutionBase
    End Class

    ''' <summary>DS2423 counter: page 14 is key countA, page 15 key countB (other pages 0). A count
    ''' never goes back: its listed values are read in turn, then the last one holds.</summary>
    Public Class OneWireContainer1D
        Inherits OneWireContainer

        Public Function readCounter(ByVal page As Integer) As Long
            SyncLock SimBus.Gate
                SimState.RequirePresent(Device)
                If page < 14 OrElse page > 15 Then Return 0
                readCounter = CLng(Device.ReadNumber(If(page = 14, "countA", "countB"), 0))
                SimBus.Flush()
            End SyncLock
        End Function
    End Class

    ''' <summary>DS2890 potentiometer: key wiper (0-255).</summary>
    Public Class OneWireContainer2C
        Inherits OneWireContainer

        Public Function getWiperPosition() As Integer
            SyncLock SimBus.Gate
                SimState.RequirePresent(Device)
                Return CInt(Device.ReadNumber("wiper", 0))
            End SyncLock
        End Function

        Public Function setWiperPosition(ByVal position As Integer) As Boolean
            Store("wiper", position And &HFF)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' DS2450 A/D: keys ad0..ad3 (volts at the inputs), res0..res3 (bits), range0..range3 (volts).
    ''' A conversion gives the input cut to the resolution's step and to 0..range.
    ''' </summary>
    Public Class OneWireContainer20
        Inherits OneWireContainer

        Public Sub doADConvert(ByVal channel As Integer, ByVal state As SByte())
            Dim range As Double = Field(state, "range" & channel)
            Dim stepSize As Double = range / Math.Pow(2, Field(state, "res" & channel))
            Dim v As Double = Math.Floor(Field(state, "ad" & channel) / stepSize + 0.000001) * stepSize
            SetField(state, "ad" & channel, Math.Max(0, Math.Min(range, v)))
        End Sub

        Public Function getADVoltage(ByVal channel As Integer, ByVal state As SByte()) As Double
            Return Field(state, "ad" & channel)
        End Function

        Public Sub setADResolution(ByVal channel As Integer, ByVal resolution As Double, ByVal state As SByte())
            SetField(state, "res" & channel, resolution)
        End Sub

        Public Sub setADRange(ByVal channel As Integer, ByVal range As Double, ByVal state As SByte())
            SetField(state, "range" & channel, range)
        End Sub
    End Class

    ''' <summary>
    ''' DS2438: keys temp, hum (percent), vdd (A/D channel 0), vad (channel 1), vsens (volts across
    ''' the sense resistor, channel 2); getCurrent gives vsens / the sense resistor. setFlag(n, v)
    ''' stores key flagN.
    ''' </summary>
    Public Class OneWireContainer26
        Inherits TemperatureBase
        Private senseResistor As Double = 0.025

        Public Sub doHumidityConvert(ByVal state As SByte())
        End Sub

        Public Function getHumidity(ByVal state As SByte()) As Double
            Return Field(state, "hum")
        End Function

        Public Sub doADConvert(ByVal channel As Integer, ByVal state As SByte())
        End Sub

        Public Function getADVoltage(ByVal channel As Integer, ByVal state As SByte()) As Double
            Select Case channel
                Case 0 : Return Field(state, "vdd")
                Case 1 : Return Field(state, "vad")
                Case 2 : Return Field(state, "vsens")
            End Select
            Throw New ArgumentException("DS2438 has no A/D channel " & channel)
        End Function

        Public Sub setFlag(ByVal flag As Integer, ByVal flagValue As Boolean)
            Store("flag" & flag, If(flagValue, 1, 0))
        End Sub

        Public Sub setSenseResistor(ByVal resistance As Double)
            senseResistor = resistance
        End Sub

        Public Function getCurrent(ByVal state As SByte()) As Double
            Return Field(state, "vsens") / senseResistor
        End Function
    End Class

    ''' <summary>DS2760: keys temp and current (amperes).</summary>
    Public Class OneWireContainer30
        Inherits TemperatureBase

        Public Sub setResistorInternal()
        End Sub

        Public Function getCurrent(ByVal state As SByte()) As Double
            Return Field(state, "current")
        End Function
    End Class

    ''' <summary>DS1922/DS1923: keys temp and hum.</summary>
    Public Class OneWireContainer41
        Inherits TemperatureBase

        Public Sub doHumidityConvert(ByVal state As SByte())
        End Sub

        Public Function getHumidity(ByVal state As SByte()) As Double
            Return Field(state, "hum")
        End Function
    End Class

    ''' <summary>
    ''' DS1921 Thermochron: key temp, the mission settings mission (0/1), rate, control (register
    ''' 526; setFlag on other registers is ignored), alarmhigh (alarm type 2), alarmlow (type 4),
    ''' alarmhour, alarmminute, alarmsecond, alarmday, alarmfreq, clockalarm, clock (ms since 1970),
    ''' clockrun, startdelay, and key log: the logged temperatures in degrees C, comma separated.
    ''' </summary>
    Public Class OneWireContainer21
        Inherits TemperatureBase

        Public Sub disableMission()
            Store("mission", 0)
        End Sub

        Public Sub enableMission(ByVal sampleRate As Integer)
            Store("rate", sampleRate)
            Store("mission", 1)
        End Sub

        Public Sub clearMemory()
            SyncLock SimBus.Gate
                SimState.RequirePresent(Device)
                Device.SetValue("log", "")
                Device.SetValue("mission", "0")
                SimBus.Flush()
            End SyncLock
        End Sub

        Public Sub setFlag(ByVal register As Integer, ByVal bitMask As Integer, ByVal flagValue As Boolean, ByVal state As SByte())
            If register <> 526 Then Return
            Dim v As Integer = CInt(Field(state, "control"))
            If flagValue Then v = v Or bitMask Else v = v And Not bitMask
            SetField(state, "control", v)
        End Sub

        Public Sub setTemperatureAlarm(ByVal alarmType As Integer, ByVal alarmValue As Double, ByVal state As SByte())
            If alarmType = 2 Then SetField(state, "alarmhigh", alarmValue)
            If alarmType = 4 Then SetField(state, "alarmlow", alarmValue)
        End Sub

        Public Sub setClockAlarm(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Integer, ByVal day As Integer, ByVal alarmFrequency As Integer, ByVal state As SByte())
            SetField(state, "alarmhour", hours)
            SetField(state, "alarmminute", minutes)
            SetField(state, "alarmsecond", seconds)
            SetField(state, "alarmday", day)
            SetField(state, "alarmfreq", alarmFrequency)
        End Sub

        Public Sub setClockAlarmEnable(ByVal alarmEnable As Boolean, ByVal state As SByte())
            SetField(state, "clockalarm", If(alarmEnable, 1, 0))
        End Sub

        Public Sub setClock(ByVal time As Long, ByVal state As SByte())
            SetField(state, "clock", time)
        End Sub

        Public Sub setMissionStartDelay(ByVal delay As Integer, ByVal state As SByte())
            SetField(state, "startdelay", delay)
        End Sub

        Public Sub setClockRunEnable(ByVal runEnable As Boolean, ByVal state As SByte())
            SetField(state, "clockrun", If(runEnable, 1, 0))
        End Sub

        Public Function getSampleRate(ByVal state As SByte()) As Integer
            Return CInt(Field(state, "rate"))
        End Function

        ''' <summary>The log as the part stores it: one byte per entry, (degrees C + 40) * 2.</summary>
        Public Function getTemperatureLog(ByVal state As SByte()) As OneWireSim.ByteList
            Dim text As String
            SyncLock SimBus.Gate
                SimState.RequirePresent(Device)
                text = Device.Peek("log", "")
            End SyncLock
            Dim list As New System.Collections.Generic.List(Of SByte)
            For Each item As String In text.Split(","c)
                If item.Trim() = "" Then Continue For
                Dim b As Integer = CInt(Math.Round((SimBus.ToNumber(item, 0) + 40) * 2)) And &HFF
                list.Add(CSByte(If(b > 127, b - 256, b)))
            Next
            Return New OneWireSim.ByteList(list)
        End Function

        Public Function decodeTemperature(ByVal tempByte As SByte) As Double
            Return (CInt(tempByte) And &HFF) / 2.0 - 40
        End Function
    End Class

End Namespace

Namespace OneWireSim

    ''' <summary>
    ''' Members shared by the switch families: keys level, latch and activity (bit n = channel n;
    ''' DS2406/DS2413 channel A = 0, B = 1), power (isPowerSupplied) and alarm (isAlarming).
    ''' </summary>
    Public MustInherit Class SwitchBase
        Inherits com.dalsemi.onewire.container.OneWireContainer

        Public Function getLatchState(ByVal channel As Integer, ByVal state As SByte()) As Boolean
            Return (CInt(Field(state, "latch")) And (1 << channel)) <> 0
        End Function

        Public Function getLevel(ByVal channel As Integer, ByVal state As SByte()) As Boolean
            Return (CInt(Field(state, "level")) And (1 << channel)) <> 0
        End Function

        Public Function getSensedActivity(ByVal channel As Integer, ByVal state As SByte()) As Boolean
            Return (CInt(Field(state, "activity")) And (1 << channel)) <> 0
        End Function

        ''' <summary>Clears a fixed activity value; a stepped one goes on stepping.</summary>
        Public Sub clearActivity()
            SyncLock SimBus.Gate
                SimState.RequirePresent(Device)
                Dim v As SimValue = Nothing
                If Device.Values.TryGetValue("activity", v) AndAlso v.ToString().IndexOf("|"c) < 0 Then Device.SetValue("activity", "0")
                SimBus.Flush()
            End SyncLock
        End Sub

        Public Sub setLatchState(ByVal channel As Integer, ByVal latchState As Boolean, ByVal doSmart As Boolean, ByVal state As SByte())
            Dim v As Integer = CInt(Field(state, "latch"))
            If latchState Then v = v Or (1 << channel) Else v = v And Not (1 << channel)
            SetField(state, "latch", v)
            If Device.Family = &H1F Then SetField(state, "cmd", If(latchState, channel + 1, -(channel + 1)))
        End Sub

        Public Function isPowerSupplied(ByVal state As SByte()) As Boolean
            Return Field(state, "power") <> 0
        End Function
    End Class

    ''' <summary>Temperature families: key temp in degrees C.</summary>
    Public MustInherit Class TemperatureBase
        Inherits com.dalsemi.onewire.container.OneWireContainer

        ''' <summary>Key convert=0: the device answers reads but fails the conversion.</summary>
        Public Sub doTemperatureConvert(ByVal state As SByte())
            If Device.PeekNumber("convert", 1) = 0 Then Throw New com.dalsemi.onewire.OneWireException("Conversion failed: " & Device.Address)
        End Sub

        Public Overridable Function getTemperature(ByVal state As SByte()) As Double
            Return Field(state, "temp")
        End Function
    End Class

    ''' <summary>DS1920, DS1822, DS18B20: the temperature comes cut to the resolution (key res).</summary>
    Public MustInherit Class ResolutionBase
        Inherits TemperatureBase

        Public Overrides Function getTemperature(ByVal state As SByte()) As Double
            Dim res As Double = Field(state, "res")
            If res <= 0 Then Return Field(state, "temp")
            Return Math.Floor(Field(state, "temp") / res + 0.000001) * res
        End Function

        Public Function getTemperatureResolution(ByVal state As SByte()) As Double
            Return Field(state, "res")
        End Function

        Public Sub setTemperatureResolution(ByVal resolution As Double, ByVal state As SByte())
            SetField(state, "res", resolution)
        End Sub
    End Class

    ''' <summary>What getTemperatureLog returns; the program reads it late-bound.</summary>
    Public Class ByteList
        Private ReadOnly items As System.Collections.Generic.List(Of SByte)

        Friend Sub New(ByVal list As System.Collections.Generic.List(Of SByte))
            items = list
        End Sub

        Public Function getSize() As Integer
            Return items.Count
        End Function

        Public Function getAt(ByVal index As Integer) As SByte
            Return items(index)
        End Function
    End Class

End Namespace
