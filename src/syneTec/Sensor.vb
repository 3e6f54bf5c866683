Option Strict On
Option Explicit On
Imports com.dalsemi.onewire.container
Namespace syneTec
Friend Class Sensor

	Private sSerialNumber As String
	Private iFunctionType(0 To 7) As Short
	Private nCalibration(0 To 7, 0 To 1) As Single
	Private sPort As String
	Private nHistory(0 To 7) As Single
	Private bReversePolarity(0 To 7) As Boolean
	Private bPresent As Boolean
	Private bIsOn(0 To 7) As Boolean
	Private sValue(0 To 7) As String
	Private bNewDevice(0 To 7) As Boolean
	Private iIndex As Short
	Private sDisplay(0 To 7) As String
	Private sName(0 To 7) As String
	Private iIgnore(0 To 7) As Short
	Private dLastChange(0 To 7) As Date
	Private sHubDevice As String
	Private iHubChannel As Short
	Private bDataFiltered As Boolean
	Private bLowResolution(0 To 7) As Boolean

	Private iPoll As Integer
    Private oOWC As OneWireContainer
	Private bIgnoreDevice As Boolean
	Private iCount As Integer

	Public Sub Class_Initialize()
		Dim i As Short
		sSerialNumber = ""
		sPort = ""
		' Val stops at the first non-numeric character and CInt rounds. So "15" gives 15000,
		' "2.5s" gives 2500, and empty or text gives 0.
		iPoll = CInt(Val(DSSampleInterval) * 1000)
		sHubDevice = ""
		iHubChannel = 0
		iCount = 0
		bDataFiltered = False
		oOWC = Nothing

		For i = 0 To 7
			nHistory(i) = 0
			' Ignore defaults to 1 (not 2), so a new sensor does not report IgnoreDevice.
			iIgnore(i) = 1
			' Each channel starts with the calibration pair (0, 9999) and function type -1. No
			' Display branch tests -1, so it reaches FormatHTML unchanged.
			nCalibration(i, 0) = 0
			nCalibration(i, 1) = 9999
			iFunctionType(i) = -1
			bReversePolarity(i) = False
			bNewDevice(i) = True
			bIsOn(i) = False
			sValue(i) = "0"
			bLowResolution(i) = False
			' LastChange starts one day before construction; DayOfYear adds whole days.
			dLastChange(i) = DateAdd(DateInterval.DayOfYear, -1, Now)
		Next i

		bIgnoreDevice = False
		bPresent = False
		sPort = ""
		iIndex = 0
	End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize()
	End Sub

	''' <summary>
	''' This is the default property, so sensor(2) reads or writes channel 2's name. The getter
	''' throws for channels outside 0 to 7, and the setter silently drops channels above 7.
	''' </summary>
	Default Public Property Name(ByVal iChannel As Short) As String
		Get
			Name = sName(iChannel)
		End Get
		Set(ByVal Value As String)
			If iChannel > 7 Then Exit Property
			sName(iChannel) = Value
		End Set
	End Property

	Public Property LastChange(ByVal iChannel As Short) As Date
		Get
			LastChange = dLastChange(iChannel)
		End Get
		Set(ByVal Value As Date)
			If iChannel > 7 Then Exit Property
			dLastChange(iChannel) = Value
		End Set
	End Property

	 Public Property Ignore(ByVal iChannel As Short) As Short
		 Get
			 Ignore = iIgnore(iChannel)
		 End Get
		 Set(ByVal Value As Short)
			 ' The value is stored only for channels 0 to 7, but the scan below runs either way,
			 ' reusing Value as its counter. IgnoreDevice becomes True only when all eight entries
			 ' equal 2. With channels 0 to 6 at 2 and channel 7 at 1, the loop reaches 7 and
			 ' leaves it False.
			 If iChannel <= 7 Then iIgnore(iChannel) = Value
			 'if all channels ignore then no poll
			 bIgnoreDevice = True
			 For Value = 0 To 7
				 If iIgnore(Value) <> 2 Then
					 bIgnoreDevice = False
					 Exit For
				 End If
			 Next Value
		 End Set
	 End Property

	Public Property LowResolution(ByVal iChannel As Short) As Boolean
		Get
			LowResolution = bLowResolution(iChannel)
		End Get
		Set(ByVal Value As Boolean)
			If iChannel > 7 Then Exit Property
			bLowResolution(iChannel) = Value
		End Set
	End Property

	Public Property serialNumber() As String
		Get
			serialNumber = sSerialNumber
		End Get
		Set(ByVal Value As String)
			sSerialNumber = Value
		End Set
	End Property

    Public Property OWC() As OneWireContainer
        Get
            OWC = oOWC
        End Get
        Set(ByVal Value As OneWireContainer)
            oOWC = Value
        End Set
    End Property

    Public Property FunctionType(ByVal iChannel As Short) As Short
        Get
            FunctionType = iFunctionType(iChannel)
        End Get
        Set(ByVal Value As Short)
            If iChannel > 7 Then Exit Property
            iFunctionType(iChannel) = Value
        End Set
    End Property

	Public Property Value(ByVal iChannel As Short) As String
		Get
			Value = sValue(iChannel)
		End Get
		Set(ByVal Value As String)
			If iChannel > 7 Then Exit Property
			sValue(iChannel) = Value
		End Set
	End Property

	Public Property Display(ByVal iChannel As Short) As String
		Get
			' Type 1 on a serial number ending in "29" uses code 25 plus a name built from the
			' rounded value. Math.Round rounds halves to even, so "47.5" gives "WindDirection48"
			' and "46.5" gives "WindDirection46". A non-numeric value makes CDbl throw.
			If iFunctionType(iChannel) = 1 And Right(sSerialNumber, 2) = "29" Then
				Display = xAPModule.FormatHTML(25, sValue(iChannel), "WindDirection" & CStr(Math.Round(CDbl(sValue(iChannel)))))
			ElseIf iFunctionType(iChannel) = 37 And (iFunctionType(0) = 31 Or iFunctionType(0) = 4 Or iFunctionType(0) = 29 Or iFunctionType(0) = 10) Then   'counter in Millibars and counter is a pressure sensor
				Display = xAPModule.FormatHTML(iFunctionType(0), sValue(iChannel), "")
			Else
				Display = xAPModule.FormatHTML(iFunctionType(iChannel), sValue(iChannel), "")
			End If
		End Get
		Set(ByVal Value As String)
			If iChannel > 7 Then Exit Property
			sDisplay(iChannel) = Value
		End Set
	End Property

	''' <summary>
	''' iIndex here is the parameter and shadows the Index field; neither index is range-checked.
	''' </summary>
	Public Property Calibration(ByVal iChannel As Short, ByVal iIndex As Short) As Single
		Get
			Calibration = nCalibration(iChannel, iIndex)
		End Get
		Set(ByVal Value As Single)
			nCalibration(iChannel, iIndex) = Value
		End Set
	End Property

	Public Property Index() As Short
		Get
			Index = iIndex
		End Get
		Set(ByVal Value As Short)
			iIndex = Value
		End Set
	End Property

	Public Property Poll() As Integer
		Get
			Poll = iPoll
		End Get
		Set(ByVal Value As Integer)
			iPoll = Value
		End Set
	End Property

	Public Property Count() As Integer
		Get
			Count = iCount
		End Get
		Set(ByVal Value As Integer)
			iCount = Value
		End Set
	End Property

	Public Property DataFiltered() As Boolean
		Get
			DataFiltered = bDataFiltered
		End Get
		Set(ByVal Value As Boolean)
			bDataFiltered = Value
		End Set
	End Property

	Public Property HubChannel() As Short
		Get
			HubChannel = iHubChannel
		End Get
		Set(ByVal Value As Short)
			iHubChannel = Value
		End Set
	End Property

	Public Property Port() As String
		Get
			Port = sPort
		End Get
		Set(ByVal Value As String)
			sPort = Value
		End Set
	End Property

	Public Property HubDevice() As String
		Get
			HubDevice = sHubDevice
		End Get
		Set(ByVal Value As String)
			sHubDevice = Value
		End Set
	End Property

	''' <summary>
	''' This setter and the next three per-channel setters have no range check, so a channel above 7
	''' throws instead of being ignored.
	''' </summary>
	Public Property History(ByVal iChannel As Short) As Single
		Get
			History = nHistory(iChannel)
		End Get
		Set(ByVal Value As Single)
			nHistory(iChannel) = Value
		End Set
	End Property

	Public Property ReversePolarity(ByVal iChannel As Short) As Boolean
		Get
			ReversePolarity = bReversePolarity(iChannel)
		End Get
		Set(ByVal Value As Boolean)
			bReversePolarity(iChannel) = Value
		End Set
	End Property

	Public Property Present() As Boolean
		Get
			Present = bPresent
		End Get
		Set(ByVal Value As Boolean)
			bPresent = Value
		End Set
	End Property

	Public Property IsOn(ByVal iChannel As Short) As Boolean
		Get
			IsOn = bIsOn(iChannel)
		End Get
		Set(ByVal Value As Boolean)
			bIsOn(iChannel) = Value
		End Set
	End Property

	Public Property NewDevice(ByVal iChannel As Short) As Boolean
		Get
			NewDevice = bNewDevice(iChannel)
		End Get
		Set(ByVal Value As Boolean)
			bNewDevice(iChannel) = Value
		End Set
	End Property

	''' <summary>
	''' This starts False and changes only when the Ignore setter runs.
	''' </summary>
	Public ReadOnly Property IgnoreDevice() As Boolean
		Get
			IgnoreDevice = bIgnoreDevice
		End Get
	End Property
End Class
End Namespace
