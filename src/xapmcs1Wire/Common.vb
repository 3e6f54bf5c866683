' Defines the shared constants and module-wide state of the 1-Wire service, and loads, checks and
' saves its settings and per-sensor records in xapmcs1Wire.ini. InitHW is the entry point. It
' builds the type-name, suffix and wind-vane tables and creates the dictionaries and queues. It
' then calls SetDefaultPolling and InitINIVariables, which applies each ONEWIRE key through
' SetIniValue, builds AdapterDictionary, and feeds every entry of each DEVICES_ section to
' SetIniSectionValue to fill SensorDictionary. SaveSensors writes SensorDictionary back in the
' same eight-field, ';'-separated layout that SetIniSectionValue reads, so the two must change
' together. Order matters: DEVICES_INDEX resets the dictionary, and DEVICES_PORT needs
' AdapterDictionary to exist already.
Imports com.dalsemi.onewire
Imports com.dalsemi.onewire.adapter
Imports com.dalsemi.onewire.container
Namespace xapmcs1Wire
Partial Module Common
    Public Const DigitalType As Short = 0 'Not a number
    Public Const OutputType As Short = 1 'Not used as an input
    Public Const AnalogType As Short = 2 'Will be scalable
    Public Const VariableType As Short = 3 'Will be scalable
    Public Const Scaling As Single = 100.0! 'Analog scaling constant
    Public Const ENABLE_ECHO As Boolean = False
    ' X10 command values
    Public Const ALL_UNITS_OFF As Short = 0
    Public Const ALL_LIGHTS_ON As Short = 1
    Public Const UON As Short = 2
    Public Const UOFF As Short = 3
    Public Const UDIM As Short = 4
    Public Const UBRIGHT As Short = 5
    Public Const ALL_LIGHTS_OFF As Short = 6
    Public Const EXTENDED_CODE As Short = 7
    Public Const HAIL_REQUEST As Short = 8
    Public Const HAIL_ACK As Short = 9
    Public Const PRESET_DIM_1 As Short = 10
    Public Const PRESET_DIM_2 As Short = 11
    Public Const X_DATA_XFER As Short = 12
    Public Const STATUS_ON As Short = 13
    Public Const STATUS_OFF As Short = 14
    Public Const STATUS_REQUEST As Short = 15
    Public Const DIM_TO_OFF As Short = 16
    ' Special callback code values
    Public Const NO_X10 As Short = 17
    Public Const X10_ANY As Short = 18
    Public Const VALUE_SET As Short = 19
    ' Event types to be passed back with each callback
    Public Const EV_TYPE_X10 As Short = 1
    Public Const EV_TYPE_LOG As Short = 2
    Public Const EV_5 As Short = 5
    ' Control types for Add_Control
    Public Const UI_DROP_LIST As Short = 1
    Public Const UI_TEXT_BOX As Short = 2
    Public Const UI_CHECK_BOX As Short = 3
    Public Const UI_BUTTON As Short = 4
    Public Const UI_LABEL As Short = 5
    ' Input modes
    Public Const IOTYPE_INPUT As Short = 0
    Public Const IOTYPE_OUTPUT As Short = 1
    Public Const IOTYPE_ANALOG_INPUT As Short = 2
    Public Const IOTYPE_VARIABLE As Short = 3
    Public Const IOTYPE_CONTROL As Short = 4
    '   ****** Channel Status **********
    Public Const CHANNEL_STOPPED As Short = 0
    ''' <summary>
    ''' CHANNEL_WAITING is 2 and CHANNEL_RUNNING is 1, so these values do not follow their
    ''' declaration order; compare channel states by constant, never by numeric order.
    ''' </summary>
    Public Const CHANNEL_WAITING As Short = 2
    Public Const CHANNEL_RUNNING As Short = 1
    '    ***** Other constants **********
    'Request Mode
    Public Const REQUEST_INPUT As Short = 0
    Public Const REQUEST_OUTPUT As Short = 1
    Public Const REQUEST_QUERY As Short = 2
    Public Const REQUEST_SEARCH As Short = 3
    Public Const REQUEST_PORTS As Short = 4
    'Ignore options
    Public Const IGNORE_ACCEPT As Short = 0
    Public Const IGNORE_IGNORE As Short = 1
    Public Const IGNORE_REJECT As Short = 2
    'Error codes
    Public Const ERR_NONE As Short = 0
    Public Const ERR_SEND As Short = 1
    Public Const ERR_INIT As Short = 2
    Public OffOn(1) As String
    ''' <summary>
    ''' Sized in InitHW to one slot per DeviceTypeName entry and filled by SetSignificantDigits, so
    ''' it is indexed by the j device function constants below.
    ''' </summary>
    Public Significant_Digits() As Short
    Public Degree As String
    Public Const WIND_MPH As Integer = 0
    Public Const WIND_KPH As Integer = 1
    Public Const WIND_KNOTS As Integer = 2
    Public gWindSensorPresent As Boolean
    Public Const ForAppending As Short = 8
    Public Const ForReading As Short = 1
    Public Const adStateClosed As Short = 0
    Public Const adStateConnecting As Short = 2
    Public Const adStateExecuting As Short = 4
    Public Const adStateFetching As Short = 8
    Public Const adStateOpen As Short = 1
    Public Const adOpenDynamic As Short = 2
    Public Const adLockOptimistic As Short = 3
    Public Const adCmdTable As Short = 2
    Public Const adCmdText As Short = 1
    Public Const adInteger As Short = 3
    Public Const adDate As Short = 7
    Public Const adLongVarWChar As Short = 203
    Public Const adVarWChar As Short = 202
    Public Const adKeyPrimary As Short = 1
    Public Const adColNullable As Short = 2
    Public Const adBoolean As Short = 11
    Public Const adUseClient As Short = 3
    Public Const adUseServer As Short = 2
    Public Const c640 As Short = 0
    Public Const c800 As Short = 1
    Public Const c1024 As Short = 2
    Public Const c1152 As Short = 3
    Public Const c1280 As Short = 4
    Public Const c1560 As Short = 5
    Public Const c2040 As Short = 6
    ' Device function types
    Public Const jTemperature As Short = 0
    Public Const jWindDirection As Short = 1
    Public Const jWindSpeed As Short = 2
    Public Const jWindGust As Short = 3
    Public Const jRainToday As Short = 4
    Public Const jRainRate As Short = 5
    Public Const jHumidity As Short = 6
    Public Const jHumidityRate As Short = 7
    Public Const jBarometer As Short = 8
    Public Const jBarometerRate As Short = 9
    Public Const jLightning As Short = 10
    Public Const jSwitch As Short = 11
    Public Const jRelay As Short = 12
    Public Const jIndex As Short = 13
    Public Const jDistance As Short = 14
    Public Const jUser0 As Short = 15
    Public Const jUser1 As Short = 16
    Public Const jUser2 As Short = 17
    Public Const jUser3 As Short = 18
    Public Const jThermocron As Short = 19
    Public Const jVoltage As Short = 20
    Public Const jpH As Short = 21
    Public Const jBarometerAAG As Short = 22
    Public Const jMoisture As Short = 23
    Public Const jMinutes As Short = 24
    Public Const jStatus As Short = 25
    Public Const jRainMonth As Short = 26
    Public Const jDewPoint As Short = 27
    Public Const jText As Short = 28
    Public Const jGallonToday As Short = 29
    Public Const jGallonRate As Short = 30
    Public Const jWattToday As Short = 31
    Public Const jWattRate As Short = 32
    Public Const jHubSwitch As Short = 33
    Public Const jX10 As Short = 34
    Public Const jSunlight As Short = 35
    Public Const jUnknown As Short = 36
    Public Const jSum As Short = 37
    Public Const jNextDeviceType As Short = 38
    Public Const EchoBufferSize As Short = 25000
    ''' <summary>
    ''' Seventeen slots, 0 to 16; InitHW fills 0 to 15 with one row of four channel voltages per
    ''' vane position.
    ''' </summary>
    Public conv_table(16)() As Single ' Conversion table
    Public CommSettings As String
    Public CommBuffer As String
    Public hs As New xapHTTPTray.Application()
    ''' <summary>
    ''' Slot i holds the serial number of the sensor that owns index i, for i from 1 to 255.
    ''' InitINIVariables clears and refills it to find duplicate indexes and free ones; slot 0 is
    ''' never used by that pass.
    ''' </summary>
    Public gUsedIndex(255) As String
    ''' <summary>
    ''' SetIniValue keeps this within 0 to 15 and NorthDirection2 within 0 to 360, setting 0 for
    ''' anything outside or non-numeric.
    ''' </summary>
    Public NorthDirection As Short
    Public NorthDirection2 As Short
    Public ShowRawData As Boolean
    Public DebugLog As Boolean
    Public DateField As String
    Public VersionId As String
    Public ReversePolarity As Boolean
    Public SensorIndex As Short
    Public LocalTable As Boolean
    Public BarometerSensitivity As Single
    Public RainSensitivity As Single
    Public HumiditySensitivity As Single
    Public initializationComplete As Boolean
    Public gDecimalCharacter As String
    Public LightningCount As Short
    Public LightningDay As Short
    Public BusyServicingInterrupt As Boolean
    Public LimitHumidity As Boolean
    Public DisableWindow As Boolean
    ''' <summary>
    ''' SetIniValue replaces a zero or non-numeric SlowWeight with 10 and FastWeight with 1, so
    ''' after loading neither weight is 0.
    ''' </summary>
    Public SlowWeight As Single
    Public FastWeight As Single
    Public SlowBaroAccumulation As Single
    Public SlowHumidityAccumulation As Single
    Public SlowRainAccumulation As Single
    Public FastBaroAccumulation As Single
    Public FastHumidityAccumulation As Single
    Public FastRainAccumulation As Single
    Public sendQueue As String
    Public WindAccumulation As Single
    Public WindGust As Single
    Public MetricWind As Short
    Public MetricTemp As Boolean
    Public MetricRain As Boolean
    Public MetricBaro As Boolean
    Public gShowSignificantDigits As Boolean
    Public EchoPageShowing As Boolean
    Public barometerRate As Single
    Public rainRate As Single
    Public humidityRate As Single
    Public lastBaro As Single
    Public lastBaroDelta As Single
    Public lastRain As Single
    Public lastRainDelta As Single
    Public lastHumidity As Single
    Public lastHumidityDelta As Single
    Public BusyAbort As Boolean
    Public LastUpdate As Date
    Public SetStep As Short
    Public arrRates As Object
    Public gStateKey As Boolean
    Public gHeaderLinks As String
    Public gDisplayKey As Boolean
    Public iconSize As String
    Public gHubChannel As Short
    Public gHubDevice As String
    Public nBaroCalibrationOffset As Single
    Public nBaroCalibrationSlope As Single
    Public gLCDTypeIsHB As Boolean
    Public gLCDCols As String
    Public gLCDRows As String
    Public DeviceActionCriteria As Object
    Public PersistCriteria As Object
    ''' <summary>
    ''' Keyed by the first 16 characters of each INI key and compared without regard to case.
    ''' SetIniSectionValue creates it again when the first DEVICES_INDEX entry arrives, dropping
    ''' anything loaded before that.
    ''' </summary>
    Public SensorDictionary As Generic.Dictionary(Of String, Sensor)
    ''' <summary>
    ''' SetIniSectionValue adds keys here with Nothing as their value when a sensor of type
    ''' Barometer AAG is loaded; a serial already present is not added twice.
    ''' </summary>
    Public BarometerDictionary As Generic.Dictionary(Of String, OneWireContainer12) ' Used for matching 1 MM calibration searches to two MM device
    ''' <summary>
    ''' Created in InitHW without a comparer, so its keys are compared with case, unlike the other
    ''' dictionaries of this module.
    ''' </summary>
    Public PollDictionary As Generic.Dictionary(Of String, PollTimer)
    Public PollCounter() As Integer
    Public gGetSensorBusy As Boolean
    Public sensorQueueCollection As Generic.Dictionary(Of String, SensorQueue)
    Public OutputQueue As Generic.Queue(Of SensorQueue)
    Public MessageDisplayCollection As Collection
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Public Const SW_SHOWNORMAL As Integer = 1
    Public Declare Function apiURLDownloadToFile Lib "urlmon" Alias "URLDownloadToFileA" (ByVal pCaller As Integer, ByVal szURL As String, ByVal szFileName As String, ByVal dwReserved As Integer, ByVal lpfnCB As Integer) As Integer
    Public gExcludeBanner As Boolean
    Public gFooterTitle As Boolean
    Public gMaxPollingWait As Integer
    Public dirTable() As String
    Public OneWireType() As String
    Public SignficantDigits As Short
    Public Retry As Short
    Public IgnoreData As Boolean
    Public bChangeFeedback As Boolean
    Public sFeedback As String
    Public bStillPolling As Boolean
    Public gBusySearching As Boolean
    ''' <summary>
    ''' Upper-case type codes in j order; TypeLookup upper-cases its input before matching against
    ''' them.
    ''' </summary>
    Public gSensorTypeSuffix() As String
    Public access As OneWireAccessProvider
    Public adapter As DSPortAdapter
    Public OWC As OneWireContainer
    Public firstDS9097Cycle As Boolean
    Public DSSampleInterval As String
    Public DS9097Queue As String
    Public DS9097PollActive As Boolean
    Public doDS9097NormalCycle As Boolean
    Public DS9097SwitchInterval As Integer
    Public DSPort As String
    Public DSPortArray() As String
    Public DSPortArrayRaw() As String
    Public AlarmingSwitches As Boolean
    Public ThermocronDump As Boolean
    Public ThermocronInit As Boolean
    Public MissionAddress As String
    Public MissionDevice As String
    Public MissionControlIndex As Short
    Public gShutdown As Boolean
    Public gShowIcons As Boolean
    Public gHSHeader As Boolean
    Public gAdapterType As String
    Public gNoSerialFilter As Boolean
    Public gShowRejected As Boolean
    Public gRetainRejected As Boolean
    Public gBackground As String
    Public gStyleSheet As String
    ''' <summary>
    ''' SetIniValue overwrites entries jUser0 to jUser3 with the user labels, which then serve as
    ''' display names and as keys in SetSignificantDigits.
    ''' </summary>
    Public DeviceTypeName() As String
    Public MinimumHumidity As Short
    Public SignificantDigits As Short
    Public gFlatTopology As Boolean
    ''' <summary>
    ''' SetIniValue copies this into gSendBSCinfoCount and enables xAPModule.BSCTimer only when it
    ''' is above 0.
    ''' </summary>
    Public gSendBSCinfo As Integer
    Public gSendBSCinfoCount As Integer
    Public nWindCalibration As Single
    Public nWaterFlowCalibration As Single
    Public nRainfallCalibration As Single
    Public nUser0Calibration As Single
    Public nUser2Calibration As Single
    Public nWattageCalibration As Single
    Public nWaterFlowWeight As Single
    Public nRainfallWeight As Single
    Public nUser0Weight As Single
    Public nUser2Weight As Single
    Public nWattageWeight As Single
    Public gUser0Label As String
    Public gUser1Label As String
    Public gUser2Label As String
    Public gUser3Label As String
    Public gUser0Units As String
    Public gUser1Units As String
    Public gUser2Units As String
    Public gUser3Units As String
    ''' <summary>
    ''' SetIniValue sets 1 when the setting is empty, non-numeric or zero, so after loading it is
    ''' never 0.
    ''' </summary>
    Public gds2450voltage As Single
    Public gSetupChangesHappening As Boolean
    Public oEchoWindow As EchoWindow
    Public oBusy As Busy
    Public gHTTPPort As String
    ''' <summary>
    ''' Keyed by port name with '&lt;' and '&gt;' removed, case-insensitive; each value carries its
    ''' adapter type name and a dictionary of the hubs on that port.
    ''' </summary>
    Public AdapterDictionary As Generic.Dictionary(Of String, AdapterInfo)
    Public gEchoText As String
    Public gIREnabled As Boolean
    Public gIOEnabled As Boolean
    Public gX10Enabled As Boolean
    Public gHS As Object
    ''' <summary>
    ''' Fills Significant_Digits from section SIGNIFICANT_DIGITS, where each key is a DeviceTypeName
    ''' entry with its spaces removed; for example "Wind Speed" is looked up as WindSpeed. d holds
    ''' one built-in value per type, passed as the default of each lookup. DeviceTypeName and
    ''' Significant_Digits must be sized first, as InitHW does. It runs after the user labels are
    ''' applied, so a label "Soil Temp" on User0 is looked up as SoilTemp.
    ''' </summary>
    Public Sub SetSignificantDigits()
        On Error GoTo ErrorHandler
        Dim i As Short
        ' Thirty-eight values, one per j constant in order; if DeviceTypeName grows without this
        ' list, the loop raises and the error handler ends it after logging.
        Dim d() As Short = {1, 0, 1, 1, 2, 2, 0, 1, 2, 2, 0, _
                            0, 0, 0, 0, 2, 2, 2, 2, 0, 2, _
                            2, 0, 2, 0, 0, 2, 1, 0, 0, 0, _
                            0, 1, 0, 0, 0, 0, 1}
        Dim DeviceName As String
        For i = 0 To UBound(DeviceTypeName)
            DeviceName = Replace(DeviceTypeName(i), " ", "")
            ' Val turns text that does not start with a number into 0.
            Significant_Digits(i) = Val(hs.GetIniSetting("SIGNIFICANT_DIGITS", DeviceName, CStr(d(i)), "xapmcs1Wire.ini"))
        Next i
ExitHere:
        Exit Sub

ErrorHandler:
        hsWritelog("xapmcs1Wire", "SetSignificantDigits")
        Resume ExitHere
    End Sub
    ''' <summary>
    ''' Seeds DEVICES_POLL only when that section is empty. Every key of DEVICES_NAME then gets the
    ''' sample interval in milliseconds: DSSampleInterval times 1000, so a setting of 5 saves 5000.
    ''' Existing poll settings are never overwritten.
    ''' </summary>
    Private Sub SetDefaultPolling()
        Dim tStr() As String
        Dim s1() As String
        Dim i As Short
        Dim DeviceIndex As Short
        Dim strSection As String
        Dim interval As String
        On Error GoTo ErrorHandler
        If hs.GetINISection("DEVICES_POLL", "xapmcs1Wire.ini") <> "" Then Exit Sub ' We have a section, so don't do anything

        ' The section text is split on null characters below, one key=value per piece; double
        ' quotes are removed and '\[' is turned back into '['.
        strSection = Replace(Replace(hs.GetINISection("DEVICES_NAME", "xapmcs1Wire.ini"), """", ""), "\[", "[")
        If strSection <> "" Then
            ' The default here is 5 seconds, whereas SetIniValue uses 60 for the same key; Val of
            ' a non-numeric setting gives 0, saving an interval of 0.
            interval = Val(Replace(hs.GetIniSetting("ONEWIRE", "DSSampleInterval", "5", "xapmcs1Wire.ini"), """", "")) * 1000
            s1 = Split(strSection, vbNullChar)
            DeviceIndex = 0
            For i = 0 To UBound(s1)
                tStr = Split(s1(i), "=")
                ' Pieces without '=', such as an empty trailing piece, are skipped.
                If UBound(tStr) > 0 Then
                    hs.SaveINISetting("DEVICES_POLL", tStr(0), interval, "xapmcs1Wire.ini")
                End If
            Next
        End If
ExitHere:
        Exit Sub
ErrorHandler:
        hsWritelog("xapmcs1Wire", "SetDefaultPolling")
        Resume ExitHere
    End Sub
    ''' <summary>
    ''' Applies one key=value entry of a DEVICES_ section to the Sensor of that serial, creating and
    ''' adding the Sensor when SensorDictionary lacks it. The serial is the first 16 characters of
    ''' sKey. sValue is split on ';' into one field per sensor function, 0 to 7. Section names match
    ''' in any case, and unknown sections change nothing. sIndex is the running count from
    ''' InitIniSection; only DEVICES_INDEX reads it.
    ''' </summary>
    Public Sub SetIniSectionValue(ByRef sSection As String, ByRef sIndex As String, ByRef sKey As String, ByRef sValue As String)
        Dim StatusAdd As Boolean
        Dim sTemp() As String
        Dim DeviceName As String
        Dim i As Short
        Dim tidx As Short
        Dim tSensor As Sensor
        On Error GoTo ErrorHandler
        ' Pads to exactly eight fields: "1;2" gives tidx 1, so fields 2 to 7 become "-1". A value
        ' with more than eight fields is cut to eight by ReDim Preserve.
        sTemp = Split(sValue, ";")
        tidx = UBound(sTemp)
        ReDim Preserve sTemp(7)
        For i = (tidx + 1) To 7
            sTemp(i) = "-1"
        Next

        ' Keys longer than 16 characters share the Sensor of their first 16; shorter keys are used
        ' whole.
        DeviceName = Left(sKey, 16)
        Select Case LCase(sSection)
            Case LCase("DEVICES_INDEX")
                ' The first entry of a DEVICES_INDEX load starts a new dictionary, so that section
                ' must be loaded before every other one, as InitINIVariables does, or the others
                ' are lost.
                If sIndex = "0" Then SensorDictionary = New Generic.Dictionary(Of String, Sensor)(StringComparer.CurrentCultureIgnoreCase) ' Restablish dictionary

                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    ' Index takes Val of the whole value, which stops at the first non-numeric
                    ' character, so "12;x" gives 12.
                    .Index = Val(sValue)
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case LCase("DEVICES_CAL")
                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    ' Each field is either "a" or "a|b". A lone value stores 9999 as its second
                    ' part, the marker SaveSensors checks before writing "|". For example, "1.5|2"
                    ' stores 1.5 and 2, while the "-1" padding stores -1 and 9999.
                    For i = 0 To UBound(sTemp)
                        Dim calParts As String() = Split(sTemp(i), "|")
                        If UBound(calParts) = 1 Then
                            .Calibration(i, 0) = Val(calParts(0))
                            .Calibration(i, 1) = Val(calParts(1))
                        Else
                            .Calibration(i, 0) = Val(sTemp(i))
                            .Calibration(i, 1) = 9999
                        End If
                    Next
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case LCase("DEVICES_NAME")
                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    For i = 0 To UBound(sTemp)
                        ' Padding fields store the text "-1" as the name.
                        .Name(i) = sTemp(i)
                    Next
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case LCase("DEVICES_POLL")
                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    ' Poll takes Val of the first field, while CommPort.UpdatePollDictionary
                    ' receives the field text as it stands.
                    .Poll = Val(sTemp(0))
                    CommPort.UpdatePollDictionary(tSensor, sTemp(0))
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case LCase("DEVICES_TYPE")
                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    For i = 0 To UBound(sTemp)
                        .FunctionType(i) = Val(sTemp(i))
                    Next
                    ' A Barometer AAG sensor is recorded in BarometerDictionary, and its functions
                    ' 1 and 7 are forced to Temperature and Barometer Rate. The INI entry is
                    ' rewritten with empty fields 2 to 6, which reload as Val("") = 0, the
                    ' Temperature type.
                    If .FunctionType(0) = jBarometerAAG Then ' Build list of Barometers needing calibration
                        If Not BarometerDictionary.ContainsKey(DeviceName) Then BarometerDictionary.Add(DeviceName, Nothing)
                        .FunctionType(7) = jBarometerRate
                        .FunctionType(1) = jTemperature
                        hs.SaveINISetting("DEVICES_TYPE", DeviceName, (jBarometerAAG & ";" & jTemperature & ";;;;;;" & jBarometerRate), "xapmcs1Wire.ini")
                    End If
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case LCase("DEVICES_IGNORE")
                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    For i = 0 To UBound(sTemp)
                        ' Each field is stored as its Val, so the "-1" padding gives -1.
                        .Ignore(i) = Val(sTemp(i))
                    Next
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case LCase("DEVICES_RESOLUTION")
                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    For i = 0 To UBound(sTemp)
                        .LowResolution(i) = StatusASP.ToBoolean(sTemp(i))
                    Next
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case LCase("DEVCIES_REVERSEPOLARITY")
                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    For i = 0 To UBound(sTemp)
                        .ReversePolarity(i) = StatusASP.ToBoolean(sTemp(i))
                    Next
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case LCase("DEVICES_VALUE")
                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    For i = 0 To UBound(sTemp)
                        .Value(i) = Val(sTemp(i))
                    Next
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case LCase("DEVICES_PORT")
                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    ' Only three fields are used: port, hub device and hub channel. A negative
                    ' channel, such as the "-1" padding, becomes 0.
                    ReDim Preserve sTemp(2)
                    .Port = sTemp(0)
                    Dim hubDevice As String = sTemp(1)
                    .HubDevice = hubDevice
                    If Val(sTemp(2)) < 0 Then .HubChannel = 0 Else .HubChannel = Val(sTemp(2))
                    ' A sensor behind a hub registers that hub under its port's adapter, and the
                    ' first new hub clears gFlatTopology. This needs AdapterDictionary, so
                    ' BuildAdapterDictionary must run before this section loads; a port missing
                    ' from it is only logged, and the sensor still keeps the port and hub.
                    If hubDevice <> "" Then
                        If AdapterDictionary.ContainsKey(.Port) Then
                            If Not AdapterDictionary(.Port).HubDictionary.ContainsKey(hubDevice) Then
                                ' The hub maps to its port name; a hub already listed on that port
                                ' is not added again, so reloading gives no duplicates.
                                AdapterDictionary(.Port).HubDictionary.Add(hubDevice, sTemp(0))
                                gFlatTopology = False
                            End If

                        Else
                            hsWritelog("xapmcs1Wire", "Adapter not defined for hub on port " & .Port)
                        End If
                    End If
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case LCase("DEVICES_LASTCHANGE")
                If Not SensorDictionary.ContainsKey(DeviceName) Then  ' find out if a given serial number is already in the dictionary - Will add new if not
                    tSensor = New Sensor
                    StatusAdd = True
                Else
                    tSensor = SensorDictionary(DeviceName)
                    StatusAdd = False
                End If
                With tSensor
                    .serialNumber = DeviceName
                    If Len(sKey) = 18 Then
                        i = Val(Mid(sKey, 18, 1))
                    Else
                        i = 0
                    End If
                    ' Each field that IsDate accepts is stored as that date; any other field,
                    ' including the "-1" padding, gets the fixed default date below.
                    For i = 0 To UBound(sTemp)
                        If IsDate(sTemp(i)) Then
                            .LastChange(i) = sTemp(i)
                        Else
                            .LastChange(i) = #1/1/2000#
                        End If
                    Next
                End With
                If StatusAdd Then SensorDictionary.Add(DeviceName, tSensor)

            Case Else
                ' Do nothing
        End Select
ExitHere:
        ' Only the local reference is released; the Sensor stays in SensorDictionary.
        tSensor = Nothing
        Exit Sub

ErrorHandler:
        ' An error leaves earlier changes to this Sensor in place and logs only the method name.
        hsWritelog("xapmcs1Wire", "SetIniSectionValue")
        Resume ExitHere

    End Sub
    ''' <summary>
    ''' Loads the ONEWIRE setting named by sKey, in any case, into its global, using the built-in
    ''' default that appears in each call. The value is always fetched again from xapmcs1Wire.ini,
    ''' so sValue is not read here. Unknown keys change nothing. InitIniKeys calls this for each key
    ''' of xAPModule.gArrIniKey, and InitHW calls it for three keys that list lacks.
    ''' </summary>
    Public Sub SetIniValue(ByRef sKey As String, ByRef sValue As String)
        Dim s, t() As String
        Dim i As Short
        On Error GoTo ErrorHandler
        Select Case LCase(sKey)
            Case LCase("NorthDirection")
                ' Quotes are stripped before the check, and a number outside 0 to 15 becomes 0;
                ' for example "16" gives 0 and "3" gives 3.
                s = Replace(hs.GetIniSetting("ONEWIRE", "NorthDirection", "0", "xapmcs1Wire.ini"), """", "")
                If IsNumeric(s) Then : NorthDirection = CShort(s)
                    If NorthDirection > 15 Or NorthDirection < 0 Then NorthDirection = 0
                Else : NorthDirection = 0
                End If
            Case LCase("NorthDirection2")
                s = Replace(hs.GetIniSetting("ONEWIRE", "NorthDirection2", "0", "xapmcs1Wire.ini"), """", "")
                If IsNumeric(s) Then
                    ' Val keeps the leading number, and anything outside 0 to 360 becomes 0, so
                    ' "400" gives 0.
                    NorthDirection2 = Val(s)
                    If NorthDirection2 > 360 Or NorthDirection2 < 0 Then NorthDirection2 = 0
                Else : NorthDirection2 = 0
                End If
            Case LCase("ExcludeBanner")
                s = hs.GetIniSetting("ONEWIRE", "ExcludeBanner", "False", "xapmcs1Wire.ini")
                gExcludeBanner = StatusASP.ToBoolean(s)
            Case LCase("FooterTitle")
                s = hs.GetIniSetting("ONEWIRE", "FooterTitle", "False", "xapmcs1Wire.ini")
                gFooterTitle = StatusASP.ToBoolean(s)
            Case LCase("AlarmingSwitches")
                s = hs.GetIniSetting("ONEWIRE", "AlarmingSwitches", "False", "xapmcs1Wire.ini")
                AlarmingSwitches = StatusASP.ToBoolean(s)
            Case LCase("metricTemp")
                s = hs.GetIniSetting("ONEWIRE", "metricTemp", "False", "xapmcs1Wire.ini")
                MetricTemp = StatusASP.ToBoolean(s)
            Case LCase("metricBaro")
                s = hs.GetIniSetting("ONEWIRE", "metricBaro", "False", "xapmcs1Wire.ini")
                MetricBaro = StatusASP.ToBoolean(s)
            Case LCase("metricRain")
                s = hs.GetIniSetting("ONEWIRE", "metricRain", "False", "xapmcs1Wire.ini")
                MetricRain = StatusASP.ToBoolean(s)
            Case LCase("metricWind")
                MetricWind = Val(Replace(hs.GetIniSetting("ONEWIRE", "metricWind", "0", "xapmcs1Wire.ini"), """", ""))
            Case LCase("SlowWeight")
                ' ToSingle returns 10 for non-numeric text, and the next line also replaces a
                ' parsed 0, so SlowWeight always ends up positive or negative, never 0.
                SlowWeight = ToSingle(hs.GetIniSetting("ONEWIRE", "SlowWeight", "10", "xapmcs1Wire.ini"), 10)
                If SlowWeight = 0 Then SlowWeight = 10.0!
            Case LCase("FastWeight")
                FastWeight = ToSingle(hs.GetIniSetting("ONEWIRE", "FastWeight", "1", "xapmcs1Wire.ini"), 1)
                If FastWeight = 0 Then FastWeight = 1.0!
            Case LCase("DSSampleInterval")
                DSSampleInterval = Replace(hs.GetIniSetting("ONEWIRE", "DSSampleInterval", "60", "xapmcs1Wire.ini"), """", "")
            Case LCase("DSPort")
                ' An upper-cased, comma-separated list of ports. DSPortArrayRaw keeps each entry
                ' as written, and DSPortArray drops '<' and '>'. For example, "<com1>,COM2" gives
                ' raw "<COM1>" and "COM2", and clean "COM1" and "COM2".
                DSPort = UCase(Replace(hs.GetIniSetting("ONEWIRE", "DSPort", "", "xapmcs1Wire.ini"), """", ""))
                If DSPort <> "" Then
                    t = Split(DSPort, ",")
                    ReDim DSPortArrayRaw(UBound(t))
                    ReDim DSPortArray(UBound(t))
                    For i = 0 To UBound(DSPortArray)
                        DSPortArrayRaw(i) = t(i)
                        DSPortArray(i) = Replace(Replace(t(i), "<", ""), ">", "")
                    Next
                Else ' Not specified in the ini file... use the default
                    ReDim DSPortArray(0)
                    ReDim DSPortArrayRaw(0)
                    ' With no ports saved, the 1-Wire library's default port property is used.
                    ' "<NA>" counts as none, which leaves one empty entry and makes
                    ' BuildAdapterDictionary return with no adapters.
                    DSPort = UCase(OneWireAccessProvider.getProperty("onewire.port.default"))
                    If DSPort = "<NA>" Then DSPort = ""
                    DSPortArray(0) = DSPort
                    DSPortArrayRaw(0) = DSPort
                End If
            Case LCase("DS9097SwitchInterval")
                s = Replace(hs.GetIniSetting("ONEWIRE", "DS9097SwitchInterval", "", "xapmcs1Wire.ini"), """", "")
                ' Empty or non-numeric text gives 0, which keeps CommPort.SwitchCycleTimer
                ' disabled in InitHW.
                If IsNumeric(s) Then : DS9097SwitchInterval = CInt(s)
                Else : DS9097SwitchInterval = 0
                End If
            Case LCase("MinimumHumidity")
                s = Replace(hs.GetIniSetting("ONEWIRE", "MinimumHumidity", "20", "xapmcs1Wire.ini"), """", "")
                ' The default is 20 when the key is absent, but a saved non-numeric value gives 0.
                If IsNumeric(s) Then : MinimumHumidity = Val(s)
                Else : MinimumHumidity = 0
                End If
            Case LCase("NoSerialFilter")
                s = hs.GetIniSetting("ONEWIRE", "NoSerialFilter", "False", "xapmcs1Wire.ini")
                gNoSerialFilter = StatusASP.ToBoolean(s)
            Case LCase("LimitHumidity")
                s = hs.GetIniSetting("ONEWIRE", "LimitHumidity", "False", "xapmcs1Wire.ini")
                LimitHumidity = StatusASP.ToBoolean(s)
            Case LCase("Background")
                gBackground = Replace(hs.GetIniSetting("ONEWIRE", "Background", "E0E0E0", "xapmcs1Wire.ini"), """", "")
            Case LCase("decimalcharacter")
                gDecimalCharacter = Replace(hs.GetIniSetting("ONEWIRE", "decimalcharacter", ".", "xapmcs1Wire.ini"), """", "")
            Case LCase("HTTPPort")
                gHTTPPort = Replace(hs.GetIniSetting("ONEWIRE", "HTTPPort", "8014", "xapmcs1Wire.ini"), """", "")
            Case LCase("AdapterType")
                gAdapterType = Replace(hs.GetIniSetting("ONEWIRE", "AdapterType", "DS9097U_DS9480", "xapmcs1Wire.ini"), """", "")
            Case LCase("StyleSheet")
                gStyleSheet = Replace(hs.GetIniSetting("ONEWIRE", "StyleSheet", "xapmcs1Wire\StyleNoBody.css", "xapmcs1Wire.ini"), """", "")
            Case LCase("HeaderLinks")
                gHeaderLinks = Replace(hs.GetIniSetting("ONEWIRE", "HeaderLinks", "xapmcs1Wire\Links.htm", "xapmcs1Wire.ini"), """", "")
            Case LCase("ShowIcons")
                s = hs.GetIniSetting("ONEWIRE", "ShowIcons", "1", "xapmcs1Wire.ini")
                gShowIcons = StatusASP.ToBoolean(s)
            Case LCase("HSHeader")
                s = hs.GetIniSetting("ONEWIRE", "HSHeader", "0", "xapmcs1Wire.ini")
                gHSHeader = StatusASP.ToBoolean(s)
            Case LCase("uid")
                xAPModule.gXapUID = Replace(hs.GetIniSetting("ONEWIRE", "uid", "FF.0005:00", "xapmcs1Wire.ini"), """", "")
            Case LCase("statekey")
                ' Any call with this key turns gStateKey on; nothing in this module turns it off.
                gStateKey = True
            Case LCase("displaykey")
                s = hs.GetIniSetting("ONEWIRE", "DisplayKey", "True", "xapmcs1Wire.ini")
                gDisplayKey = StatusASP.ToBoolean(s)
            Case LCase("windcalibration")
                s = hs.GetIniSetting("ONEWIRE", "windcalibration", "1", "xapmcs1Wire.ini")
                nWindCalibration = ToSingle(s, 1)
            Case LCase("waterflowcalibration")
                s = hs.GetIniSetting("ONEWIRE", "waterflowcalibration", "1", "xapmcs1Wire.ini")
                nWaterFlowCalibration = ToSingle(s, 1)
            Case LCase("rainfallcalibration")
                s = hs.GetIniSetting("ONEWIRE", "rainfallcalibration", "1", "xapmcs1Wire.ini")
                nRainfallCalibration = ToSingle(s, 1)
            Case LCase("wattagecalibration")
                s = hs.GetIniSetting("ONEWIRE", "wattagecalibration", "1", "xapmcs1Wire.ini")
                nWattageCalibration = ToSingle(s, 1)
            Case LCase("waterflowweight")
                s = hs.GetIniSetting("ONEWIRE", "waterflowWeight", "0.8", "xapmcs1Wire.ini")
                nWaterFlowWeight = ToSingle(s, 0.8)
            Case LCase("rainfallweight")
                s = hs.GetIniSetting("ONEWIRE", "rainfallWeight", "0.2", "xapmcs1Wire.ini")
                nRainfallWeight = ToSingle(s, 0.2)
            Case LCase("wattageweight")
                s = hs.GetIniSetting("ONEWIRE", "wattageWeight", "0.2", "xapmcs1Wire.ini")
                nWattageWeight = ToSingle(s, 0.2)
            Case LCase("barocalibrationoffset")
                s = hs.GetIniSetting("ONEWIRE", "barocalibrationoffset", "0", "xapmcs1Wire.ini")
                nBaroCalibrationOffset = ToSingle(s, 0)
            Case LCase("barocalibrationslope")
                s = hs.GetIniSetting("ONEWIRE", "barocalibrationslope", "1", "xapmcs1Wire.ini")
                nBaroCalibrationSlope = ToSingle(s, 1)
            Case LCase("lcdtype")
                s = hs.GetIniSetting("ONEWIRE", "lcdtype", "0", "xapmcs1Wire.ini")
                gLCDTypeIsHB = StatusASP.ToBoolean(s)
            Case LCase("lcdrows")
                gLCDRows = Replace(hs.GetIniSetting("ONEWIRE", "lcdrows", "2", "xapmcs1Wire.ini"), """", "")
            Case LCase("lcdcols")
                gLCDCols = Replace(hs.GetIniSetting("ONEWIRE", "lcdcols", "16", "xapmcs1Wire.ini"), """", "")
            Case LCase("ShowRejected")
                s = hs.GetIniSetting("ONEWIRE", "ShowRejected", "1", "xapmcs1Wire.ini")
                gShowRejected = StatusASP.ToBoolean(s)
            Case LCase("RetainRejected")
                s = hs.GetIniSetting("ONEWIRE", "RetainRejected", "0", "xapmcs1Wire.ini")
                gRetainRejected = StatusASP.ToBoolean(s)
            Case LCase("DebugLog")
                s = hs.GetIniSetting("ONEWIRE", "DebugLog", "0", "xapmcs1Wire.ini")
                DebugLog = StatusASP.ToBoolean(s)
            Case LCase("showsignificantdigits")
                s = hs.GetIniSetting("ONEWIRE", "showsignificantdigits", "0", "xapmcs1Wire.ini")
                gShowSignificantDigits = StatusASP.ToBoolean(s)
            Case LCase("sendbscinfo")
                ' xAPModule.BSCTimer must already exist; InitHW creates it before any setting is
                ' applied. For example, 5 sets the count to 5 and starts the timer, and 0 or a
                ' non-numeric value stops it.
                gSendBSCinfo = Val(Replace(hs.GetIniSetting("ONEWIRE", "sendbscinfo", "0", "xapmcs1Wire.ini"), """", ""))
                gSendBSCinfoCount = gSendBSCinfo
                xAPModule.BSCTimer.Enabled = (gSendBSCinfo > 0)
            Case LCase("user0calibration")
                s = hs.GetIniSetting("ONEWIRE", "user0calibration", "1", "xapmcs1Wire.ini")
                nUser0Calibration = ToSingle(s, 1)
            Case LCase("user2calibration")
                s = hs.GetIniSetting("ONEWIRE", "user2calibration", "1", "xapmcs1Wire.ini")
                nUser2Calibration = ToSingle(s, 1)
            Case LCase("user0weight")
                s = hs.GetIniSetting("ONEWIRE", "user0Weight", "0.5", "xapmcs1Wire.ini")
                nUser0Weight = ToSingle(s, 0.5)
            Case LCase("user2weight")
                s = hs.GetIniSetting("ONEWIRE", "user2Weight", "0.5", "xapmcs1Wire.ini")
                nUser2Weight = ToSingle(s, 0.5)
            Case LCase("user0label")
                gUser0Label = Replace(hs.GetIniSetting("ONEWIRE", "user0label", "", "xapmcs1Wire.ini"), """", "")
                ' Each user label also renames its DeviceTypeName entry, which TypeLookupName and
                ' SetSignificantDigits match on afterwards; an empty label leaves an empty name
                ' there.
                DeviceTypeName(jUser0) = gUser0Label
            Case LCase("user1label")
                gUser1Label = Replace(hs.GetIniSetting("ONEWIRE", "user1label", "", "xapmcs1Wire.ini"), """", "")
                DeviceTypeName(jUser1) = gUser1Label
            Case LCase("user2label")
                gUser2Label = Replace(hs.GetIniSetting("ONEWIRE", "user2label", "", "xapmcs1Wire.ini"), """", "")
                DeviceTypeName(jUser2) = gUser2Label
            Case LCase("user3label")
                gUser3Label = Replace(hs.GetIniSetting("ONEWIRE", "user3label", "", "xapmcs1Wire.ini"), """", "")
                DeviceTypeName(jUser3) = gUser3Label
            Case LCase("user0units")
                gUser0Units = Replace(hs.GetIniSetting("ONEWIRE", "user0units", "", "xapmcs1Wire.ini"), """", "")
            Case LCase("user1units")
                gUser1Units = Replace(hs.GetIniSetting("ONEWIRE", "user1units", "", "xapmcs1Wire.ini"), """", "")
            Case LCase("user2units")
                gUser2Units = Replace(hs.GetIniSetting("ONEWIRE", "user2units", "", "xapmcs1Wire.ini"), """", "")
            Case LCase("user3units")
                gUser3Units = Replace(hs.GetIniSetting("ONEWIRE", "user3units", "", "xapmcs1Wire.ini"), """", "")
            Case LCase("ds2540voltage")
                s = Replace(hs.GetIniSetting("ONEWIRE", "ds2540voltage", "", "xapmcs1Wire.ini"), """", "")
                ' MakeNumber keeps the longest numeric leading part, so "5.1V" gives 5.1; an empty
                ' or zero value becomes 1.
                gds2450voltage = MakeNumber(s)
                If gds2450voltage = 0 Then gds2450voltage = 1.0#
            Case Else
        End Select
ExitHere:
        Return
ErrorHandler:
        hsWritelog("xapmcs1Wire", "SetIniValue")
        Resume ExitHere
    End Sub
    ''' <summary>
    ''' Strips quotes and returns nDefault when the rest is not numeric. CSng parses with the current
    ''' culture's decimal separator.
    ''' </summary>
    Private Function ToSingle(ByRef sSetting As String, ByRef nDefault As Single) As Single
        Dim s As String = Replace(sSetting, """", "")
        ' IsNumeric and CSng follow the current culture, so "0.8" gives 0.8 where '.' is the
        ' decimal separator, and a blank setting gives nDefault.
        If IsNumeric(s) Then ToSingle = CSng(s) Else ToSingle = nDefault

    End Function
    ''' <summary>
    ''' Pairs each port in DSPortArray with an adapter type from the comma list gAdapterType, giving
    ''' one AdapterInfo per port with an empty, case-insensitive hub dictionary. The type list is
    ''' fitted to the port count: extra types are dropped, and a short list repeats its last type.
    ''' For example, ports "COM1,COM2,COM3" with types "A,B" give A, B, B. It needs DSPort and
    ''' AdapterType already loaded by SetIniValue.
    ''' </summary>
    Public Sub BuildAdapterDictionary()
        Dim adapterTypes() As String
        Dim i As Short
        Dim newAdapter As AdapterInfo
        Try
            ' Created afresh on each call, so hubs from an earlier load are dropped; if either
            ' setting is empty the dictionary stays empty.
            AdapterDictionary = New Generic.Dictionary(Of String, AdapterInfo)(StringComparer.CurrentCultureIgnoreCase)
            If gAdapterType = "" Then Exit Sub
            If DSPort = "" Then Exit Sub
            adapterTypes = Split(gAdapterType, ",")
            Dim t As Short = UBound(adapterTypes)
            If t > UBound(DSPortArray) Then
                hsWritelog("xapmcs1Wire", "List of ports (" & DSPort & ") does not match size of list of adapters (" & gAdapterType & ")")
                ReDim Preserve adapterTypes(UBound(DSPortArray))
            ElseIf t < UBound(DSPortArray) Then
                hsWritelog("xapmcs1Wire", "List of ports (" & DSPort & ") does not match size of list of adapters (" & gAdapterType & ")")
                ReDim Preserve adapterTypes(UBound(DSPortArray))
                For i = t + 1 To UBound(DSPortArray)
                    adapterTypes(i) = adapterTypes(t)
                Next
            End If
            For i = 0 To UBound(DSPortArray)
                ' A duplicate port name raises in Add. The Catch then logs it and leaves the ports
                ' after it out of the dictionary.
                If Not DSPortArray(i) Is Nothing Then
                    newAdapter = New AdapterInfo
                    newAdapter.Name = adapterTypes(i)
                    newAdapter.Adapter = Nothing
                    newAdapter.HubDictionary = New Generic.Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
                    AdapterDictionary.Add(DSPortArray(i), newAdapter)
                End If
            Next
            ' A single port counts as flat until SetIniSectionValue finds a hub on it in
            ' DEVICES_PORT.
            gFlatTopology = (UBound(DSPortArray) = 0)
            newAdapter = Nothing
        Catch ex As Exception
            hsWritelog("xapmcs1Wire", "BuildAdapterDictionary")
        End Try
    End Sub
    ''' <summary>
    ''' Applies each key of xAPModule.gArrIniKey through SetIniValue, passing the entry at the same
    ''' position of gArrIniDefault. The two arrays must keep the same length and order; if the
    ''' default list is shorter, the loop raises and the keys after that point are skipped after
    ''' logging.
    ''' </summary>
    Public Sub InitIniKeys()
        Dim i As Short
        Dim s As String
        On Error GoTo ErrorHandler
        For i = 0 To UBound(xAPModule.gArrIniKey)
            s = xAPModule.gArrIniDefault(i)
            SetIniValue(xAPModule.gArrIniKey(i), s)
        Next i
ExitHere:
        Exit Sub

ErrorHandler:
        hsWritelog("xapmcs1Wire", "InitIniKeys")
        Resume ExitHere
    End Sub
    ''' <summary>
    ''' Hands each key=value entry of a section that has a non-empty value to SetIniSectionValue,
    ''' with the running count j as its index text. The first kept entry gets "0", which
    ''' DEVICES_INDEX uses to reset SensorDictionary. Entries with an empty value are skipped
    ''' without advancing j, so an empty first entry does not prevent that reset.
    ''' </summary>
    Public Sub InitIniSection(ByRef sSection As String, ByRef sFile As String)
        Dim tStr() As String
        Dim i As Short
        Dim s1() As String
        Dim strSection As String
        Dim j As Short
        Dim s, sKey, sValue As String
        On Error GoTo ErrorHandler
        strSection = Replace(Replace(hs.GetINISection(sSection, sFile), """", ""), "\[", "[")
        If strSection <> "" Then
            s1 = Split(strSection, vbNullChar)
            j = 0
            For i = 0 To UBound(s1)
                ' Only the text between the first and second '=' is passed, so "a=b=c" hands over
                ' the value "b".
                tStr = Split(s1(i), "=")
                If UBound(tStr) > 0 Then
                    If tStr(1) <> "" Then
                        s = j : sKey = tStr(0) : sValue = tStr(1)
                        SetIniSectionValue(sSection, s, sKey, sValue)
                        j = j + 1
                    End If
                End If
            Next
        End If
ExitHere:
        Exit Sub

ErrorHandler:
        hsWritelog("xapmcs1Wire", "InitIniSection")
        Resume ExitHere
    End Sub
    ''' <summary>
    ''' Loads all settings and sensor sections, then makes every sensor index unique within 1 to
    ''' 255, builds the hub arrays and starts polling. Settings come first because
    ''' BuildAdapterDictionary needs DSPort and AdapterType. DEVICES_INDEX is the first section
    ''' because it resets SensorDictionary, and DEVICES_PORT follows BuildAdapterDictionary so each
    ''' hub finds its adapter.
    ''' </summary>
    Public Sub InitINIVariables()
        Dim i As Short
        Dim sTemp, sNew As String
        Dim tList As Collection
        Dim Item As System.Collections.Generic.KeyValuePair(Of String, Sensor)
        Dim adapterEntry As System.Collections.Generic.KeyValuePair(Of String, AdapterInfo)
        Dim sensToAdd As Sensor
        Dim tSensor As Sensor
        On Error GoTo ErrorHandler
        InitIniKeys()
        BuildAdapterDictionary()
        ' Only the exact text "true", in any case, turns this on; the value is not unquoted, so a
        ' quoted "true" leaves it off.
        ShowRawData = LCase(hs.GetIniSetting("ONEWIRE", "ShowRawData", "False", "xapmcs1Wire.ini")) = "true"
        sTemp = Replace(hs.GetIniSetting("ONEWIRE", "LightningCount", "0", "xapmcs1Wire.ini"), """", "")
        If IsNumeric(sTemp) Then LightningCount = CShort(sTemp) Else LightningCount = 0
        ' The day of the month at load time.
        LightningDay = Day(Now)
        InitIniSection("DEVICES_INDEX", "xapmcs1Wire.ini")
        InitIniSection("DEVICES_CAL", "xapmcs1Wire.ini")
        InitIniSection("DEVICES_TYPE", "xapmcs1Wire.ini")
        InitIniSection("DEVICES_NAME", "xapmcs1Wire.ini")
        InitIniSection("DEVICES_IGNORE", "xapmcs1Wire.ini")
        InitIniSection("DEVICES_RESOLUTION", "xapmcs1Wire.ini")
        InitIniSection("DEVCIES_REVERSEPOLARITY", "xapmcs1Wire.ini")
        InitIniSection("DEVICES_VALUE", "xapmcs1Wire.ini")
        InitIniSection("DEVICES_LASTCHANGE", "xapmcs1Wire.ini")
        InitIniSection("DEVICES_PORT", "xapmcs1Wire.ini")
        For i = 1 To 255 : gUsedIndex(i) = "" : Next
        tList = New Collection
        ' create a list of new sensor ids
        For Each Item In SensorDictionary
            sTemp = Item.Key
            tSensor = SensorDictionary(sTemp)
            i = Val(tSensor.Index)
            sNew = tSensor.serialNumber
            tSensor = Nothing
            If i < 1 Or i > 255 Then ' Not a valid index
                tList.Add(SensorDictionary(sTemp))
            Else
                If gUsedIndex(i) <> "" Then ' Duplicate
                    tList.Add(SensorDictionary(sTemp))
                Else
                    gUsedIndex(i) = sNew
                End If
            End If
        Next
        ' The second pass gives each listed sensor the lowest free index. For example, with 1 and
        ' 2 taken and a second sensor on 2, that sensor gets 3. When all 255 are taken, a listed
        ' sensor keeps its old index.
        For Each sensToAdd In tList
            For i = 1 To 255
                If gUsedIndex(i) = "" Then
                    sensToAdd.Index = i
                    gUsedIndex(i) = sensToAdd.serialNumber
                    Exit For
                End If
            Next
        Next
        For Each adapterEntry In AdapterDictionary
            ' Runs after DEVICES_PORT has added every hub to its adapter.
            adapterEntry.Value.BuildHubArray()
        Next
        ' Polling and the message display start only after the indexes have been settled.
        StatusASP.InitPolling()
        StatusASP.BuildMessageDisplayCollection()
        CommBuffer = ""
        SetStep = 1
        Retry = 0
ExitHere:
        Return
ErrorHandler:
        hsWritelog("xapmcs1Wire", "InitINIVariables")
        Resume ExitHere
    End Sub
    ''' <summary>
    ''' Returns the longest leading part of data that IsNumeric accepts, trimmed, or "0" when no
    ''' leading part is numeric. Lengths are tried from the full string down, one IsNumeric call per
    ''' character dropped. For example, "12.5 V" fails whole, "12.5 " passes and trims to "12.5";
    ''' "abc" and "" give "0".
    ''' </summary>
    Public Function MakeNumber(ByRef data As String) As String
        Dim i, j As Short
        On Error GoTo ErrorHandler
        j = Len(data)
        Do While j > 0
            If IsNumeric(Left(data, j)) Then
                i = j
                Exit Do
            End If
            j = j - 1
        Loop
        If j > 0 Then : MakeNumber = Trim(Left(data, i))
        Else : MakeNumber = "0"
        End If
ExitHere:
        Return MakeNumber
ErrorHandler:
        hsWritelog("xapmcs1Wire", " Make Number: ")
        Resume ExitHere
    End Function
    ''' <summary>
    ''' Returns the position of sType, upper-cased, in gSensorTypeSuffix, so "ws" gives 2, the Wind
    ''' Speed type. Empty or unknown text also gives 0, the same as "T" for Temperature, so a 0
    ''' result does not prove a match.
    ''' </summary>
    Public Function TypeLookup(ByRef sType As String) As Short
        Dim Dev As String
        Dim i, j, foundType As Short
        foundType = 0
        If sType <> "" Then
            j = UBound(gSensorTypeSuffix)
            Dev = UCase(sType)
            For i = 0 To j
                If Dev = gSensorTypeSuffix(i) Then
                    foundType = i : Exit For
                End If
            Next i
        End If
        Return foundType
    End Function
    ''' <summary>
    ''' Returns, as text, the j index of a display name in DeviceTypeName. An empty name or "Delete
    ''' Sensor" gives "-1", and an unknown name gives "0", the same as Temperature. "Cum Rain" is
    ''' first mapped to "Rain Today" and gives "4".
    ''' </summary>
    Public Function TypeLookupName(ByRef sType As String) As String
        Dim Dev As String
        Dim i, j, foundType As Short
        If sType = "" Or sType = "Delete Sensor" Then
            foundType = -1
        Else
            foundType = 0
            If sType <> "" Then
                j = UBound(DeviceTypeName)
                ' Cumulative names map to their daily type: "Cum Wattage" to "Wattage Today",
                ' "Cum Rain" to "Rain Today" and "Cum Gallon" to "Gallon Today". Any other "Cum "
                ' prefix is dropped, e.g. "Cum X" matches "X".
                If sType = "Cum Wattage" Then Dev = "Wattage Today" _
                Else If sType = "Cum Rain" Then Dev = "Rain Today" _
                Else If sType = "Cum Gallon" Then Dev = "Gallon Today" _
                Else Dev = Replace(sType, "Cum ", "")
                For i = 0 To j
                    If Dev = DeviceTypeName(i) Then
                        foundType = i : Exit For
                    End If
                Next i
            End If
        End If
        Return CStr(foundType)
    End Function
    ''' <summary>
    ''' Passes Port to InitHW and returns its result: "" on success, otherwise the error
    ''' description.
    ''' </summary>
    Public Function InitIO(ByRef Port As Integer) As String
        Return (InitHW(Port))
    End Function
    ''' <summary>
    ''' Sets up the tables and collections the rest of the program reads, loads the settings and
    ''' starts the polling. With no port saved the adapters are searched first; the bus is then
    ''' scanned, which gives every device its container. Returns "" or the error text.
    ''' </summary>
    Public Function InitHW(ByRef Port As Integer) As String
        Dim oQueue As SensorQueue
        On Error GoTo ErrorHandler
        InitHW = ""
        ' One name per j constant, indexed by it.
        DeviceTypeName = New String() {"Temperature", "Wind Direction", "Wind Speed", "Wind Gust", "Rain Today", _
            "Rain Rate", "Humidity", "Humidity Rate", "Barometer", "Barometer Rate", "Lightning", "Switch", "Relay", _
            "Index", "Distance", "User0", "User1", "User2", "User3", "Thermocron", "Voltage", "pH", "Barometer AAG", _
            "Moisture", "Minutes", "Status", "Rain Month", "Dew Point", "Text", "Gallon Today", "Gallon Rate", _
            "Wattage Today", "Wattage Rate", "Hub Switch", "X10", "Sunlight", "Unknown", "Sum"}
        ' Thirty-eight slots, one per name; SetSignificantDigits fills them later.
        ReDim Significant_Digits(UBound(DeviceTypeName))
        ' Upper-case codes in the same j order as the names; TypeLookup searches this list.
        gSensorTypeSuffix = New String() {"T", "WD", "WS", "WG", "RT", "RR", "H", "HR", "B", "BR", "L", "S", "R", _
            "I", "D", "U0", "U1", "U2", "U3", "TC", "V", "PH", "BA", "M", "MN", "ST", "RM", "DP", "TX", "GT", "GR", _
            "WT", "WR", "HS", "X", "SL", "UN", "SM"}
        ' An HTML entity, so text that uses it is meant for HTML pages.
        Degree = "&deg;"
        ' Ends the icon image that FormatHTML opens before the value.
        iconSize = ".gif'>"
        ' Compass points of the 22.5 degree sectors; 360 degrees is north again.
        dirTable = New String() {"N", "NNE", "NE", "ENE", "E", "ESE", "SE", "SSE", "S", "SSW", "SW", "WSW", "W", _
            "WNW", "NW", "NNW", "N"}
        ' DS2450 channel A to D voltages of the 16 wind-vane positions: each of the eight reed
        ' switches pulls one channel to 0 V (first four) or 2.5 V (last four); between two
        ' switches both are closed. An open channel reads 4.6 V.
        conv_table(0) = New Single() {0, 4.6, 4.6, 4.6}
        conv_table(1) = New Single() {0, 0, 4.6, 4.6}
        conv_table(2) = New Single() {4.6, 0, 4.6, 4.6}
        conv_table(3) = New Single() {4.6, 0, 0, 4.6}
        conv_table(4) = New Single() {4.6, 4.6, 0, 4.6}
        conv_table(5) = New Single() {4.6, 4.6, 0, 0}
        conv_table(6) = New Single() {4.6, 4.6, 4.6, 0}
        conv_table(7) = New Single() {2.5, 4.6, 4.6, 0}
        conv_table(8) = New Single() {2.5, 4.6, 4.6, 4.6}
        conv_table(9) = New Single() {2.5, 2.5, 4.6, 4.6}
        conv_table(10) = New Single() {4.6, 2.5, 4.6, 4.6}
        conv_table(11) = New Single() {4.6, 2.5, 2.5, 4.6}
        conv_table(12) = New Single() {4.6, 4.6, 2.5, 4.6}
        conv_table(13) = New Single() {4.6, 4.6, 2.5, 2.5}
        conv_table(14) = New Single() {4.6, 4.6, 4.6, 2.5}
        conv_table(15) = New Single() {0, 4.6, 4.6, 2.5}
        ' The ONEWIRE keys of the settings form, named as its fields.
        xAPModule.gArrIniKey = New String() {"NorthDirection", "NorthDirection2", "ExcludeBanner", "FooterTitle", _
            "AlarmingSwitches", "metrictemp", "metricbaro", "metricrain", "metricwind", "slowweight", "fastweight", _
            "DSPort", "minimumhumidity", "NoSerialFilter", "limithumidity", "Background", "httpport", "AdapterType", _
            "StyleSheet", "HeaderLinks", "ShowIcons", "HSHeader", "uid", "displaykey", "windcalibration", _
            "waterflowcalibration", "rainfallcalibration", "wattagecalibration", "waterflowweight", "rainfallweight", _
            "wattageweight", "barocalibrationoffset", "barocalibrationslope", "lcdtype", "LCDRows", "LCDCols", _
            "ShowRejected", "RetainRejected", "DebugLog", "showsignificantdigits", "sendbscinfo", "user0calibration", _
            "user2calibration", "user0weight", "user2weight", "user0label", "user1label", "user2label", "user3label", _
            "user0units", "user1units", "user2units", "user3units", "decimalcharacter"}
        xAPModule.gArrIniDefault = New String() {"0", "0", "False", "False", "False", "False", "False", "False", "0", _
            "10", "1", "", "20", "False", "False", "E0E0E0", "8014", "DS9097U_DS9480", "xapmcs1Wire\StyleNoBody.css", _
            "xapmcs1Wire\Links.htm", "1", "0", "FF.0005:00", "True", "1", "1", "1", "1", "0.8", "0.2", "0.2", "0", "1", "0", _
            "2", "16", "1", "0", "0", "0", "0", "1", "1", "0.5", "0.5", "", "", "", "", "", "", "", "", "."}
        ' These are created before any setting is loaded, because SetIniSectionValue and
        ' BuildAdapterDictionary add into them.
        SensorDictionary = New Generic.Dictionary(Of String, Sensor)(StringComparer.CurrentCultureIgnoreCase)
        BarometerDictionary = New Generic.Dictionary(Of String, OneWireContainer12)(StringComparer.CurrentCultureIgnoreCase)
        PollDictionary = New Generic.Dictionary(Of String, PollTimer)
        sensorQueueCollection = New Generic.Dictionary(Of String, SensorQueue)(StringComparer.CurrentCultureIgnoreCase)
        OutputQueue = New Generic.Queue(Of SensorQueue)
        MessageDisplayCollection = New Collection
        ' sendbscinfo counts BSCTimer ticks of one minute.
        xAPModule.BSCTimer = New System.Timers.Timer(60000)
        ' Settings that the form does not post.
        For Each s As String In New String() {"DSSampleInterval", "DS9097SwitchInterval", "ds2540voltage"}
            SetIniValue(s, "")
        Next
        ' Only writes DEVICES_POLL entries and reads DSSampleInterval itself, so it needs no
        ' in-memory sensor state.
        SetDefaultPolling()
        InitINIVariables()
        ' Runs after InitINIVariables so the user labels have already renamed their DeviceTypeName
        ' entries, which it uses as keys.
        SetSignificantDigits()
        ' System.Timers.Timer rejects an interval of 0, hence the minimum of 1 ms; the timer runs
        ' only when the interval is positive.
        CommPort.SwitchCycleTimer = New System.Timers.Timer(Math.Max(DS9097SwitchInterval, 1))
        CommPort.SwitchCycleTimer.Enabled = (DS9097SwitchInterval > 0)
        ' With no port saved yet the adapters are searched; then every port is scanned.
        If Replace(hs.GetIniSetting("ONEWIRE", "DSPort", "", "xapmcs1Wire.ini"), """", "") = "" Then
            oQueue = New SensorQueue
            oQueue.RequestType = RequestType.Ports
            CommPort.GetSensorData(oQueue)
        End If
        oQueue = New SensorQueue
        oQueue.RequestType = RequestType.Search
        CommPort.GetSensorData(oQueue)
        ' This is reached only when no step above raised; an error skips it and returns the
        ' description instead.
        initializationComplete = True
ExitHere:
        Exit Function
ErrorHandler:
        InitHW = Err.Description
        hsWritelog("xapmcs1Wire", "InitHW " & Err.Description)
        Resume ExitHere
    End Function
    ''' <summary>
    ''' Writes every sensor back to the eleven DEVICES_ sections, clearing them first so that
    ''' sensors removed from SensorDictionary disappear from the file. Calibration adds "|" and the
    ''' second value unless that value is 9999, so 1.5 with 9999 saves as "1.5", and 1.5 with 2 as
    ''' "1.5|2". Booleans save as "1" or "0", and DEVICES_PORT saves port;hub;channel. If a write
    ''' raises, the sensors after it are not saved.
    ''' </summary>
    Public Sub SaveSensors()
        On Error GoTo ErrorHandler
        Dim ly As Short
        Dim c(7) As String
        Dim b(7) As String
        Dim Names(7) As String
        Dim sKey As String
        Dim Ignore(7) As String
        Dim LowResolution(7) As String
        Dim ReversePolarity(7) As String
        Dim Values(7) As String
        Dim LastChange(7) As String
        Dim tSensor As Sensor

        Dim Item As System.Collections.Generic.KeyValuePair(Of String, Sensor)

        hs.ClearIniSection("DEVICES_CAL", "xapmcs1Wire.ini")
        hs.ClearIniSection("DEVICES_TYPE", "xapmcs1Wire.ini")
        hs.ClearIniSection("DEVICES_INDEX", "xapmcs1Wire.ini")
        hs.ClearIniSection("DEVICES_NAME", "xapmcs1Wire.ini")
        hs.ClearIniSection("DEVICES_IGNORE", "xapmcs1Wire.ini")
        hs.ClearIniSection("DEVICES_RESOLUTION", "xapmcs1Wire.ini")
        hs.ClearIniSection("DEVCIES_REVERSEPOLARITY", "xapmcs1Wire.ini")
        hs.ClearIniSection("DEVICES_VALUE", "xapmcs1Wire.ini")
        hs.ClearIniSection("DEVICES_PORT", "xapmcs1Wire.ini")
        hs.ClearIniSection("DEVICES_POLL", "xapmcs1Wire.ini")
        hs.ClearIniSection("DEVICES_LASTCHANGE", "xapmcs1Wire.ini")
        ' With no sensors, the sections stay cleared and empty.
        If SensorDictionary.Count > 0 Then
            For Each Item In SensorDictionary
                tSensor = Item.Value
                sKey = Item.Key
                ' Each section gets eight ";" fields per sensor, the count SetIniSectionValue pads
                ' to on load.
                For ly = 0 To 7
                    c(ly) = tSensor.Calibration(ly, 0)
                    If tSensor.Calibration(ly, 1) <> 9999 Then ' Something special going on here
                        c(ly) = c(ly) & "|" & CStr(tSensor.Calibration(ly, 1))
                    End If
                    b(ly) = tSensor.FunctionType(ly)
                    Ignore(ly) = tSensor.Ignore(ly)
                    LowResolution(ly) = BoolTo01(tSensor.LowResolution(ly))
                    ReversePolarity(ly) = BoolTo01(tSensor.ReversePolarity(ly))
                    Values(ly) = tSensor.Value(ly)
                    LastChange(ly) = tSensor.LastChange(ly)
                    Names(ly) = tSensor.Name(ly)
                Next ly

                hs.SaveINISetting("DEVICES_CAL", sKey, Join(c, ";"), "xapmcs1Wire.ini")
                hs.SaveINISetting("DEVICES_INDEX", sKey, tSensor.Index, "xapmcs1Wire.ini")
                hs.SaveINISetting("DEVICES_TYPE", sKey, Join(b, ";"), "xapmcs1Wire.ini")
                hs.SaveINISetting("DEVICES_NAME", sKey, Join(Names, ";"), "xapmcs1Wire.ini")
                hs.SaveINISetting("DEVICES_IGNORE", sKey, Join(Ignore, ";"), "xapmcs1Wire.ini")
                hs.SaveINISetting("DEVICES_RESOLUTION", sKey, Join(LowResolution, ";"), "xapmcs1Wire.ini")
                hs.SaveINISetting("DEVCIES_REVERSEPOLARITY", sKey, Join(ReversePolarity, ";"), "xapmcs1Wire.ini")
                hs.SaveINISetting("DEVICES_POLL", sKey, tSensor.Poll, "xapmcs1Wire.ini")
                ' Three fields, in the order the DEVICES_PORT load reads them back.
                hs.SaveINISetting("DEVICES_PORT", sKey, tSensor.Port & ";" & tSensor.HubDevice & ";" & (tSensor.HubChannel), "xapmcs1Wire.ini")
                hs.SaveINISetting("DEVICES_VALUE", sKey, Join(Values, ";"), "xapmcs1Wire.ini")
                hs.SaveINISetting("DEVICES_LASTCHANGE", sKey, Join(LastChange, ";"), "xapmcs1Wire.ini")
                tSensor = Nothing
            Next
        End If
ExitHere:
        Exit Sub

ErrorHandler:
        hsWritelog("xapmcs1Wire", "SaveSensors")
        Resume ExitHere
    End Sub
    Private Function BoolTo01(ByRef b As Boolean) As String
        If b Then : Return "1"
        Else : Return "0"
        End If
    End Function
    ''' <summary>
    ''' Removes "&amp;nbsp" entities and every "&lt;...&gt;" span, repeating until no '&lt;' has a
    ''' later '&gt;'. For example, "a&lt;b&gt;c&lt;/b&gt;&amp;nbsp;d" gives "acd". A '&lt;' with no
    ''' closing '&gt;' ends the loop and stays, so "x&lt;y" is returned unchanged. Positions are
    ''' Short, so a tag found past 32767 characters raises, and the handler returns the text
    ''' stripped so far.
    ''' </summary>
    Public Function StripHTML(ByRef strText As String) As String
        Dim nLeft, nRight As Short
        Dim strTemp As String
        On Error GoTo ErrorHandler
        ' The form with the semicolon goes first; removing "&nbsp" first would leave a stray ";".
        strTemp = Replace(Replace(strText, "&nbsp;", "", , , CompareMethod.Text), "&nbsp", "", , , CompareMethod.Text)
        While True
            nLeft = InStr(1, strTemp, "<")
            If nLeft > 0 Then
                nRight = InStr(nLeft + 1, strTemp, ">")
                If nRight > 0 Then
                    ' A tag at the very start leaves only the text after its '>'.
                    If nLeft = 1 Then
                        strTemp = Mid(strTemp, nRight + 1)
                    Else
                        ' When '>' is the last character, only the text before the tag remains.
                        If nRight < Len(strTemp) Then
                            strTemp = Left(strTemp, nLeft - 1) & Mid(strTemp, nRight + 1)
                        Else
                            strTemp = Left(strTemp, nLeft - 1)
                        End If
                    End If
                Else : Exit While
                End If
            Else : Exit While
            End If
        End While
ExitHere:
        StripHTML = strTemp
        Return StripHTML
ErrorHandler:
        hsWritelog("xapmcs1Wire", "StripHTML Error: ")
        Resume ExitHere
    End Function
    Public Sub hsWritelogFile(ByRef sName As String, Optional ByRef sText As String = "")

        hs.WritelogFile(sName, sText)
    End Sub
    ''' <summary>
    ''' Every error handler in this module logs through here with the module name as the source.
    ''' </summary>
    Public Sub hsWritelog(ByRef sSource As String, ByRef sMessage As String)
        hs.Writelog(sSource, sMessage)
    End Sub
End Module
End Namespace
