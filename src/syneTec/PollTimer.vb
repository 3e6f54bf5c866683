Option Strict On
Option Explicit On
Namespace syneTec
''' <summary>
''' Polls every PollInterval milliseconds by chaining 15-second timer events, with any remainder
''' taken first.
''' </summary>
Public Class PollTimer

	Private WithEvents ServerTimer As New Timers.Timer
	Private iPollInterval As Integer
	Private iPollCounter As Integer
	Private sPollKey As String
	Private oSensorCollection As Collection
	Private iTimerStartTick As Integer

	''' <summary>
	''' The timer stays stopped until Start is called.
	''' </summary>
	Public Sub New()
		MyBase.New()
		ServerTimer.Stop()
        'note interval is 1 minute
		ServerTimer.Interval = 60000
		iPollCounter = 0
		iPollInterval = 60000
		sPollKey = ""
		SensorCollection = Nothing
		iTimerStartTick = System.Environment.TickCount
	End Sub

	Private Sub Class_Terminate() 
		ServerTimer.Stop()
		ServerTimer = Nothing
		SensorCollection = Nothing
	End Sub

	Public Property PollInterval() As Integer
		Get
			PollInterval = iPollInterval
		End Get
		Set(ByVal Value As Integer)
			iPollInterval = Value
		End Set
	End Property

	Public Property PollKey() As String
		Get
			PollKey = sPollKey
		End Get
		Set(ByVal Value As String)
			sPollKey = Value
		End Set
	End Property

	Public Property SensorCollection() As Collection
		Get
			SensorCollection = oSensorCollection
		End Get
		Set(ByVal Value As Collection)
			oSensorCollection = Value
		End Set
	End Property

	''' <summary>
	''' 65000 ms gives a 5000 ms first tick and a counter of 4, so the poll comes after 5 + 4 x 15 =
	''' 65 seconds. 60000 gives 15000 ms ticks and a counter of 3. Zero never enables the timer.
	''' </summary>
	Public Sub Start()

		Dim nRemainder As Integer
		Dim oMyTimer As Timers.Timer
		oMyTimer = ServerTimer

		'break the interval requested up into 15 second timer events
		'with a final correction for the remainder
		nRemainder = iPollInterval Mod 15000
		If nRemainder = 0 Then
			If Not (iPollInterval = 0) Then
				iPollCounter = CInt(Int(iPollInterval / 15000) - 1)
				oMyTimer.Interval = 15000
				oMyTimer.Enabled = True
			End If
		Else
			oMyTimer.Interval = nRemainder
			oMyTimer.Enabled = True
			iPollCounter = CInt(Int(iPollInterval / 15000))
		End If

		oMyTimer = Nothing
	End Sub

	Private Sub ServerTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.Timers.ElapsedEventArgs) Handles ServerTimer.Elapsed

		On Error GoTo ErrorHandler

		Dim oMyTimer As Timers.Timer
		Dim bResetTimer As Boolean
		Dim iNewInterval As Integer
		Dim oSensorItem As SensorQueue

		StatusASP.ShowTime("PollTimer " & sPollKey & ", Count=" & CStr(iPollCounter) & ", StartTick=" & CStr(iTimerStartTick) & ", TickNow=" & CStr(System.Environment.TickCount))

		' Events that arrive before 75% of the scheduled interval has passed are dropped, for
		' example under 11250 ms after a 15000 ms reschedule. Each event is still logged above.
		' The ticks elapsed are taken modulo 2^32, so this holds across the tick counter's wrap.
		If ((CLng(System.Environment.TickCount) - iTimerStartTick) And &HFFFFFFFFL) < ServerTimer.Interval * 3 / 4 Then Exit Sub

		oMyTimer = ServerTimer

		bResetTimer = False

		'don't poll devices when a change is being made, but be sure to stop current action
		If Not gSetupChangesHappening Then
			'if counter is not zero the not time to repoll
			If iPollCounter > 0 Then
				iPollCounter = iPollCounter - 1
				iNewInterval = 15000
			Else	 'this is a poll time
				bResetTimer = True
				'process any incoming data for this device
				iNewInterval = iPollInterval Mod 15000
				If iNewInterval = 0 Then
					iNewInterval = 15000
					iPollCounter = CInt(Int(iPollInterval / 15000) - 1)
				Else
					iPollCounter = CInt(Int(iPollInterval / 15000))
				End If
			End If
            iTimerStartTick = System.Environment.TickCount       ' the next 75% of interval counts from here
			'turn off and back on with a new interval
			oMyTimer.Enabled = False
			oMyTimer.Interval = iNewInterval
			oMyTimer.Enabled = True
			If bResetTimer = True Then
				If Not oSensorCollection Is Nothing Then
					If oSensorCollection.Count > 0 Then
						For Each oSensorItem In oSensorCollection
							If Not oSensorItem Is Nothing Then
								CommPort.GetSensorData(oSensorItem)
							End If
						Next oSensorItem
					End If
				End If

				oSensorItem = Nothing
                ' Runs once per poll, after data has been requested from every sensor.
                CommPort.ProcessSensorQueue()

			End If
		End If

ExitSub:

		Exit Sub

ErrorHandler: 

		hsWritelog("syneTec", "PollTimer")
		' Resume Next continues after the failing statement, so one failing sensor does not stop
		' the loop.
		Resume Next

	End Sub


End Class
End Namespace
