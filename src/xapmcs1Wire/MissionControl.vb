' Dialog that edits a thermochron mission for the 1-Wire device at MissionAddress, keeping its
' settings as one record under the Devices section of xapmcs1Wire.ini. Loading reads that record
' into the text boxes, check boxes and the Option1 radio group, then parses and clamps the numbers
' and writes the corrected values back to the controls. Closing the form in any way rebuilds the
' record from the controls and saves it, so the field order used on load and on close must match.
' The two buttons only set the ThermocronDump or ThermocronInit flag and close.
Option Explicit On

Namespace xapmcs1Wire
Friend Class MissionControl
	Inherits System.Windows.Forms.Form
	
    ''' <summary>
    ''' Sixteen-bit members in the same order as the Windows SYSTEMTIME structure.
    ''' </summary>
    Private Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure
    ''' <summary>
    ''' VBFixedArray(63) gives each name bounds 0 to 63 (64 bytes) only as a declaration; the arrays
    ''' stay Nothing until Initialize runs ReDim, so call it before filling or passing the
    ''' structure.
    ''' </summary>
    Private Structure TIME_ZONE_INFORMATION
        Dim bias As Integer
        <VBFixedArray(63)> Dim StandardName() As Byte
        Dim StandardDate As SYSTEMTIME
        Dim StandardBias As Integer
        <VBFixedArray(63)> Dim DaylightName() As Byte
        Dim DaylightDate As SYSTEMTIME
        Dim DaylightBias As Integer

        Public Sub Initialize()
            ReDim StandardName(63)
            ReDim DaylightName(63)
        End Sub
    End Structure

	Dim ControlIndex As Short
	
	Private Sub DumpMission_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles DumpMission.Click
		' Closing fires MissionControl_FormClosed, so the current field values are saved as well.
		ThermocronDump = True
		Me.Close()
	End Sub
	
	Private Sub InitMission_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles InitMission.Click

		ThermocronInit = True
		Me.Close()
	End Sub

	Public Sub MissionControl_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
		Dim Splitter As Object
        Dim SplitMission() As String, SplitCSV() As String
        Dim IniMission As String
        Dim DelayValue As Short
        Dim LowAlarmValue As Short
        Dim HighAlarmValue As Short
        Dim SecondValue As Short
        Dim MinuteValue As Short
        Dim HourValue As Short
        Dim DayValue As Short
        Dim MinTemp As Short
        Dim MaxTemp As Short
		Dim ClockAlarmOn As Boolean
        Dim SampleRate As Short
        Dim AlarmMask As Short

		On Error GoTo ERROR_HANDLER
		
		' Only addresses longer than 16 characters are shown, cut to their first 16; shorter ones
		' leave SensorAddress unchanged.
		If Len(MissionAddress) > 16 Then
			SensorAddress.Text = Strings.Left(MissionAddress, 16)
		End If
		
		IniMission = hs.GetIniSetting("Devices", MissionAddress, "", "xapmcs1Wire.ini")
		' Quotes are stripped before splitting, undoing the quotes FormClosed wraps round the
		' record; field 0 is the device name and field 1 the semicolon list.
		SplitCSV = Split(Replace(IniMission, """", ""), ",")
		
		' Without a comma, or with too few semicolon fields, the controls keep their existing
		' values, which are still validated below.
		If UBound(SplitCSV) > 0 Then
            SplitMission = Split(SplitCSV(1), ";")
            If UBound(SplitMission) > 10 Then
                SampleInterval.Text = SplitMission(0)
                LowTempAlarm.Text = SplitMission(1)
                HighTempAlarm.Text = SplitMission(2)
                AlarmDay.Text = SplitMission(3)
                AlarmSecond.Text = SplitMission(4)
                AlarmMinute.Text = SplitMission(5)
                AlarmHour.Text = SplitMission(6)
                StartDelay.Text = SplitMission(7)
                EnableRollover.CheckState = CShort(SplitMission(8))

                AlarmMask = CShort(SplitMission(9))
                ' The stored number is the index of the checked Option1 button, as written by
                ' FormClosed.
                Option1(AlarmMask).Checked = True
                SynchronizeTime.CheckState = CShort(SplitMission(10))
                EnableClockAlarm.CheckState = CShort(SplitMission(11))
            End If
		End If
		
        ' Text that CShort or CBool cannot convert jumps to ERROR_HANDLER, which logs and exits,
        ' skipping all the clamping below.
        SampleRate = CShort(SampleInterval.Text)
		DelayValue = CShort(StartDelay.Text)
		LowAlarmValue = CShort(LowTempAlarm.Text)
		HighAlarmValue = CShort(HighTempAlarm.Text)
		ClockAlarmOn = CBool(EnableClockAlarm.CheckState)
		' The radio index decides which alarm fields are read: 0 reads seconds, 1 adds minutes, 2
		' adds hours, 3 or more adds the day; unread values stay 0. The index is then remapped,
		' e.g. 0 becomes 31 and 2 becomes 19.
		If ClockAlarmOn Then
			SecondValue = CShort(AlarmSecond.Text)
			If AlarmMask > 0 Then
				MinuteValue = CShort(AlarmMinute.Text)
				If AlarmMask > 1 Then
					HourValue = CShort(AlarmHour.Text)
                    If AlarmMask > 2 Then
                        DayValue = CShort(AlarmDay.Text)
                        If AlarmMask > 3 Then
                            AlarmMask = 16
                        Else
                            AlarmMask = 17
                        End If
                    Else
                        AlarmMask = 19
                    End If
                Else
                    AlarmMask = 23
				End If
			Else
                AlarmMask = 31
			End If
		End If
        ' Held to 1..255, so 0 becomes 1 and 300 becomes 255, and the box shows the corrected
        ' value.
        If (SampleRate < 1) Then SampleRate = 1
        If (SampleRate > 255) Then SampleRate = 255
        SampleInterval.Text = CStr(SampleRate)

        ' Limits are -40 to 85 when MetricTemp is set, otherwise -40 to 185.
        If MetricTemp Then
            MinTemp = -40
            MaxTemp = 85
        Else
            MinTemp = -40
            MaxTemp = 185
        End If
        If (LowAlarmValue < MinTemp) Then LowAlarmValue = MinTemp
        If (LowAlarmValue > MaxTemp) Then LowAlarmValue = MaxTemp
        LowTempAlarm.Text = CStr(LowAlarmValue)

        If (HighAlarmValue < MinTemp) Then HighAlarmValue = MinTemp
        If (HighAlarmValue > MaxTemp) Then HighAlarmValue = MaxTemp
        HighTempAlarm.Text = CStr(HighAlarmValue)

        ' DayValue is 0 unless the day was read above, so it then shows as 1.
        If (DayValue < 1) Then DayValue = 1
        If (DayValue > 7) Then DayValue = 7
        AlarmDay.Text = CStr(DayValue)

        ' Mod wraps instead of clamping: 75 seconds becomes 15, 90 minutes 30, 25 hours 1.
        SecondValue = CShort(SecondValue Mod 60)
        AlarmSecond.Text = CStr(SecondValue)

        MinuteValue = CShort(MinuteValue Mod 60)
        AlarmMinute.Text = CStr(MinuteValue)

        HourValue = CShort(HourValue Mod 24)
        AlarmHour.Text = CStr(HourValue)

EXIT_POINT:
		Exit Sub
		
ERROR_HANDLER: 
		
		hsWritelog("xapmcs1Wire", "Mission Load: ")
		Resume EXIT_POINT
		
	End Sub

    Private Sub MissionControl_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

        Dim SelectedIndex As Short
        Dim ChildIndex As Short
        Dim MissionRecord As FastString
        Dim Splitter As Object

        On Error Resume Next

        ' If no button is checked, SelectedIndex stays 0.
        For ChildIndex = 0 To Option1.Count() - 1
            If Option1.Item(ChildIndex).Checked Then
                ' find the radio button that is checked
                SelectedIndex = ChildIndex
                Exit For
            End If
        Next ChildIndex

        MissionRecord = New FastString
        ' Layout: quote, MissionDevice, comma, twelve semicolon fields in the order
        ' MissionControl_Load reads them, two commas, quote.
        MissionRecord.Add("""")

        MissionRecord.Add(MissionDevice)
        MissionRecord.Add(",")
        MissionRecord.Add(SampleInterval.Text)
        MissionRecord.Add(";")
        MissionRecord.Add(LowTempAlarm.Text)
        MissionRecord.Add(";")
        MissionRecord.Add(HighTempAlarm.Text)
        MissionRecord.Add(";")
        MissionRecord.Add(AlarmDay.Text)
        MissionRecord.Add(";")
        MissionRecord.Add(AlarmSecond.Text)
        MissionRecord.Add(";")
        MissionRecord.Add(AlarmMinute.Text)
        MissionRecord.Add(";")
        MissionRecord.Add(AlarmHour.Text)
        MissionRecord.Add(";")
        MissionRecord.Add(StartDelay.Text)
        MissionRecord.Add(";")

        ' CheckState is written as its number so Load can restore it with CShort.
        MissionRecord.Add(CStr(EnableRollover.CheckState))
        MissionRecord.Add(";")

        MissionRecord.Add(CStr(SelectedIndex))
        MissionRecord.Add(";")

        MissionRecord.Add(CStr(SynchronizeTime.CheckState))
        MissionRecord.Add(";")

        MissionRecord.Add(CStr(EnableClockAlarm.CheckState))
        MissionRecord.Add(",")
        MissionRecord.Add(",")
        MissionRecord.Add("""")

        ' Same section, key and file that MissionControl_Load reads, so the next load sees these
        ' values.
        hs.SaveINISetting("Devices", MissionAddress, MissionRecord.Value, "xapmcs1Wire.ini")
        Splitter = Split(MissionRecord.Value, ",")

        MissionRecord = Nothing
EXIT_POINT:
        Exit Sub

ERROR_HANDLER:

        hsWritelog("xapmcs1Wire", "Mission Load: ")
        Resume EXIT_POINT

    End Sub
End Class
End Namespace
