' Stand-in for the 1-Wire API for .NET and the 1-Wire devices, written for this project (skeleton).
Namespace com.dalsemi.onewire.container
    Public Class OneWireContainer
        Public Function getName() As String
            Throw New System.NotImplementedException()
        End Function
        Public Function getAddressAsString() As String
            Throw New System.NotImplementedException()
        End Function
        Public Function isPresent() As Boolean
            Throw New System.NotImplementedException()
        End Function
        Public Function readDevice() As SByte()
            Throw New System.NotImplementedException()
        End Function
        Public Sub writeDevice(ByVal state As SByte())
        End Sub
    End Class
    Public MustInherit Class SwitchBase
        Inherits OneWireContainer
        Public Function getLatchState(ByVal channel As Integer, ByVal state As SByte()) As Boolean
            Throw New System.NotImplementedException()
        End Function
        Public Function getLevel(ByVal channel As Integer, ByVal state As SByte()) As Boolean
            Throw New System.NotImplementedException()
        End Function
        Public Function getSensedActivity(ByVal channel As Integer, ByVal state As SByte()) As Boolean
            Throw New System.NotImplementedException()
        End Function
        Public Sub clearActivity()
        End Sub
        Public Sub setLatchState(ByVal channel As Integer, ByVal latchState As Boolean, ByVal doSmart As Boolean, ByVal state As SByte())
        End Sub
        Public Function isPowerSupplied(ByVal state As SByte()) As Boolean
            Throw New System.NotImplementedException()
        End Function
    End Class
    Public MustInherit Class TemperatureBase
        Inherits OneWireContainer
        Public Sub doTemperatureConvert(ByVal state As SByte())
        End Sub
        Public Function getTemperature(ByVal state As SByte()) As Double
            Throw New System.NotImplementedException()
        End Function
    End Class
    Public Class OneWireContainer01
        Inherits OneWireContainer
    End Class
    Public Class OneWireContainer09
        Inherits OneWireContainer
    End Class
    Public Class OneWireContainer05
        Inherits SwitchBase
    End Class
    Public Class OneWireContainer12
        Inherits SwitchBase
    End Class
    Public Class OneWireContainer1F
        Inherits SwitchBase
    End Class
    Public Class OneWireContainer29
        Inherits SwitchBase
    End Class
    Public Class OneWireContainer3A
        Inherits SwitchBase
    End Class
    Public Class OneWireContainer10
        Inherits TemperatureBase
        Public Function getTemperatureResolution(ByVal state As SByte()) As Double
            Throw New System.NotImplementedException()
        End Function
        Public Sub setTemperatureResolution(ByVal resolution As Double, ByVal state As SByte())
        End Sub
    End Class
    Public Class OneWireContainer22
        Inherits TemperatureBase
        Public Function getTemperatureResolution(ByVal state As SByte()) As Double
            Throw New System.NotImplementedException()
        End Function
        Public Sub setTemperatureResolution(ByVal resolution As Double, ByVal state As SByte())
        End Sub
    End Class
    Public Class OneWireContainer28
        Inherits TemperatureBase
        Public Function getTemperatureResolution(ByVal state As SByte()) As Double
            Throw New System.NotImplementedException()
        End Function
        Public Sub setTemperatureResolution(ByVal resolution As Double, ByVal state As SByte())
        End Sub
    End Class
    Public Class OneWireContainer1D
        Inherits OneWireContainer
        Public Function readCounter(ByVal page As Integer) As Long
            Throw New System.NotImplementedException()
        End Function
    End Class
    Public Class OneWireContainer2C
        Inherits OneWireContainer
        Public Function getWiperPosition() As Integer
            Throw New System.NotImplementedException()
        End Function
        Public Function setWiperPosition(ByVal position As Integer) As Boolean
            Throw New System.NotImplementedException()
        End Function
    End Class
    Public Class OneWireContainer20
        Inherits OneWireContainer
        Public Sub doADConvert(ByVal channel As Integer, ByVal state As SByte())
        End Sub
        Public Function getADVoltage(ByVal channel As Integer, ByVal state As SByte()) As Double
            Throw New System.NotImplementedException()
        End Function
        Public Sub setADResolution(ByVal channel As Integer, ByVal resolution As Double, ByVal state As SByte())
        End Sub
        Public Sub setADRange(ByVal channel As Integer, ByVal range As Double, ByVal state As SByte())
        End Sub
    End Class
    Public Class OneWireContainer26
        Inherits TemperatureBase
        Public Sub doHumidityConvert(ByVal state As SByte())
        End Sub
        Public Function getHumidity(ByVal state As SByte()) As Double
            Throw New System.NotImplementedException()
        End Function
        Public Sub doADConvert(ByVal channel As Integer, ByVal state As SByte())
        End Sub
        Public Function getADVoltage(ByVal channel As Integer, ByVal state As SByte()) As Double
            Throw New System.NotImplementedException()
        End Function
        Public Sub setFlag(ByVal flag As Integer, ByVal flagValue As Boolean)
        End Sub
        Public Sub setSenseResistor(ByVal resistance As Double)
        End Sub
        Public Function getCurrent(ByVal state As SByte()) As Double
            Throw New System.NotImplementedException()
        End Function
    End Class
    Public Class OneWireContainer30
        Inherits TemperatureBase
        Public Sub setResistorInternal()
        End Sub
        Public Function getCurrent(ByVal state As SByte()) As Double
            Throw New System.NotImplementedException()
        End Function
    End Class
    Public Class OneWireContainer41
        Inherits TemperatureBase
        Public Sub doHumidityConvert(ByVal state As SByte())
        End Sub
        Public Function getHumidity(ByVal state As SByte()) As Double
            Throw New System.NotImplementedException()
        End Function
    End Class
    Public Class OneWireContainer21
        Inherits TemperatureBase
        Public Sub disableMission()
        End Sub
        Public Sub enableMission(ByVal sampleRate As Integer)
        End Sub
        Public Sub clearMemory()
        End Sub
        Public Sub setFlag(ByVal register As Integer, ByVal bitMask As Integer, ByVal flagValue As Boolean, ByVal state As SByte())
        End Sub
        Public Sub setTemperatureAlarm(ByVal alarmType As Integer, ByVal alarmValue As Double, ByVal state As SByte())
        End Sub
        Public Sub setClockAlarm(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Integer, ByVal day As Integer, ByVal alarmFrequency As Integer, ByVal state As SByte())
        End Sub
        Public Sub setClockAlarmEnable(ByVal alarmEnable As Boolean, ByVal state As SByte())
        End Sub
        Public Sub setClock(ByVal time As Long, ByVal state As SByte())
        End Sub
        Public Sub setMissionStartDelay(ByVal delay As Integer, ByVal state As SByte())
        End Sub
        Public Sub setClockRunEnable(ByVal runEnable As Boolean, ByVal state As SByte())
        End Sub
        Public Function getSampleRate(ByVal state As SByte()) As Integer
            Throw New System.NotImplementedException()
        End Function
        Public Function getTemperatureLog(ByVal state As SByte()) As Object
            Throw New System.NotImplementedException()
        End Function
        Public Function decodeTemperature(ByVal tempByte As SByte) As Double
            Throw New System.NotImplementedException()
        End Function
    End Class
End Namespace
