' Carries one queued request: the target Sensor, a channel, a request type, a retry count and an
' untyped Value. PollTimer passes each non-Nothing item of its collection to
' CommPort.GetSensorData. Value is an Object, so it can hold any type, and Option Strict Off
' allows late-bound use of it.
Option Strict Off
Option Explicit On
Namespace syneTec
Friend Class SensorQueue
	Private oSensor As Sensor
	Private vValue As Object
	Private iChannel As Short
	Private iRetry As Short
	Private iRequestType As Short

	Public Property Sensor() As Sensor
		Get
			Sensor = oSensor
		End Get
		Set(ByVal Value As Sensor)
			oSensor = Value
		End Set
	End Property

	Public Property Value() As Object
		Get
			Value = vValue
		End Get
		Set(ByVal Value As Object)
			vValue = Value
		End Set
	End Property

	Public Property Channel() As Short
		Get
			Channel = iChannel
		End Get
		Set(ByVal Value As Short)
			iChannel = Value
		End Set
	End Property

	Public Property Retry() As Short
		Get
			Retry = iRetry
		End Get
		Set(ByVal Value As Short)
			iRetry = Value
		End Set
	End Property

	Public Property RequestType() As Short
		Get
			RequestType = iRequestType
		End Get
		Set(ByVal Value As Short)
			iRequestType = Value
		End Set
	End Property
End Class
End Namespace
