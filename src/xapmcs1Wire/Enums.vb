Option Strict Off
Option Explicit On

Namespace xapmcs1Wire
''' <summary>
''' Named values used by the device handlers. Function and device types are the j constants of
''' Common (indexes into DeviceTypeName and gSensorTypeSuffix); channels are sensor slots 0 to 7.
''' </summary>
Public Module Enums

    Public Enum FunctionType As Short
        Read = jSwitch
        LatchOutput = jRelay
        LCD = jText
    End Enum

    ''' <summary>
    ''' DS2408 pins. With an LCD on slot 3, slots 0 to 2 are its switch inputs.
    ''' </summary>
    Public Enum IOX8Pin As Short
        Channel0 = 0
        Channel2 = 2
        LCD = 3
        Channel7 = 7
    End Enum

    Public Enum DeviceTypes As Short
        Switch = jSwitch
        Hub = jHubSwitch
        Other = jStatus
    End Enum

    ''' <summary>
    ''' Hub channel slots.
    ''' </summary>
    Public Enum DeviceFunctions As Short
        Dig_Input = 0
        Input = 1
        Digital = 2
    End Enum

    Public Enum SensorTypes As Short
        DS2450 = jWindDirection
        DS1921K = jThermocron
    End Enum

    Public Enum SensorFunctions As Short
        Compass = jWindDirection
        FuelGauge = jDistance
        DS2450_VoltageMonitor = jSwitch
        AnalogInput = jVoltage
    End Enum

    ''' <summary>
    ''' GetSensorData's request types.
    ''' </summary>
    Public Enum RequestType As Short
        Output = REQUEST_OUTPUT
        Search = REQUEST_SEARCH
        Ports = REQUEST_PORTS
    End Enum

    Public Enum AAGFunctionType As Short
        eBarometer = jBarometerAAG
    End Enum

    Public Enum HubDS2438FunctionType As Short
        eTemperature = jTemperature
        eWindDirection = jWindDirection
    End Enum

    Public Enum HubDS18B20FunctionType As Short
        eTemperature = jTemperature
    End Enum

    Public Enum HubDS2423FunctionType As Short
        eWind = jWindSpeed
        eRain = jRainToday
    End Enum

    Public Enum HubDS2436FunctionType As Short
        eRateHplus = jBarometerRate
    End Enum

    ''' <summary>
    ''' The counter kinds that ComputeWaterCount tells apart.
    ''' </summary>
    Public Enum HubDS2423CounterType As Short
        eRain = jRainToday
        eLightning = jLightning
        eGallon = jGallonToday
        eWatt = jWattToday
        eUser0 = jUser0
        eUser2 = jUser2
    End Enum
End Module
End Namespace
