Option Strict Off
Option Explicit On

Imports System.Timers

Namespace xapmcs1Wire
Module xAPModule

    Public gArrIniKey() As String
    Public gArrIniSection() As String
    Public gArrIniDefault As Object
    ''' <summary>
    ''' Each sensor owns MAX_CHANNEL + 1 = 8 channel slots, so its unit code is Index * 8 + channel.
    ''' For example, Index 2, channel 5 gives 21, sent as "0015". BSCCmd reverses this with division
    ''' and Mod by the same value, so changing this constant changes every existing unit code.
    ''' </summary>
    Public Const MAX_CHANNEL As Short = 7
    Public gThisComputer As String
    Public gXAPEcho As Boolean
    Public gHomeseerPath As String
    ''' <summary>
    ''' uID keeps all but the last two characters of this value, so it must hold at least two
    ''' characters.
    ''' </summary>
    Public gXapUID As String

    ''' <summary>
    ''' WithEvents lets BSCTimer_Tick handle Elapsed through its Handles clause.
    ''' </summary>
    Public WithEvents BSCTimer As System.Timers.Timer
    ''' <summary>
    ''' This is a double-quote character.
    ''' </summary>
    Public Const q As String = ChrW(34)


    ''' <summary>
    ''' Creates each folder in the path s except the last segment, which is taken to be a file name.
    ''' For "C:\a\b\f.txt", d starts as "C:" and then C:\a and C:\a\b are created. For
    ''' "\\srv\share\dir\f.txt", d starts at "\\srv\share" and only \\srv\share\dir is created. A
    ''' path with neither a colon nor a leading "\\" is left alone.
    ''' </summary>
    Public Sub CreateFolders(ByRef s As String)
        On Error GoTo EH

        Dim i As Short
        Dim d As String

10:     i = InStr(s, ":")
20:     If i = 0 Then
30:         i = InStr(s, "\\")
40:         If i = 0 Then
50:             Exit Sub
60:         End If
70:         i = InStr(i + 2, s, "\")
80:         If i = 0 Then
90:             Exit Sub
100:        End If
110:        i = InStr(i + 1, s, "\")
120:        If i = 0 Then
130:            Exit Sub
140:        End If
150:        i = i - 1
160:    End If
170:
180:    d = Left(s, i)
190:
200:    Dim p() As String = Split(Mid(s, i + 1), "\")

220:    For i = 1 To UBound(p) - 1
230:        d = d & "\" & p(i)
240:        If Not System.IO.Directory.Exists(d) Then
250:            System.IO.Directory.CreateDirectory(d)
260:        End If
270:    Next i

exit_sub:
271:    Exit Sub
EH:
280:    hsWritelog("xapmcs1Wire", " CreateFolders " & d)
290:    Resume exit_sub
300:    Resume Next
End Sub

    ' ******************************************************************************************************
    '   Module	:	ReadMessage
    '   Parameters:	oXapMessage
    '   Action	:	Parse the received message if it applies to us and set the appropriate digital status item
    '   Entry	:	oXapMessage	set to the latest xAP message from the oXAPINCOMMING client
    '   Exit	:
    '   Date    :   October 2005
    '
    '   Change history.
    '   20-Apr-11   Wrote 1
    ' *******************************************************************************************************
    Public Sub ReadMessage(ByRef oXapMessage As xapHTTPTray.XapMessage)
        Dim arrLines As FastString = New FastString
        Dim iLoop As Short
        Dim iMessageLoop As Short
        Dim sAddress As String
        Dim sID As String
        Dim sTopic As String
        Dim sTarget As String
        Dim sLine As String
        Dim sMessage As String
        Dim value As Object

        On Error GoTo EH

        With oXapMessage

            '   Assume nothing is valid content yet
            sID = ""
            sMessage = ""
            sTopic = ""

            '   Is this a query?
            If .CompareClass("xAPBSC.query") Then
                '   Is this request sent to us ?
                If .CompareTarget(PLUGIN_XAP_SOURCE) Then
                    ' The message target is passed on as the filter for which channels to report.
                    BSCQuery(.MsgTarget)
                End If

                '   Is this a Command
            ElseIf .CompareClass("xAPBSC.cmd") Then
                '	Is this cmd sent to us ?
                If .CompareTarget(PLUGIN_XAP_SOURCE) Then
                    sID = .GetItem("output.state", "State")
                    StatusASP.ShowTime("BSCCmd Output.State")
                    ' GetItem returns "Unknown" for a missing block. A single "output.state" block
                    ' is handled as one command. Otherwise numbered blocks "output.state.1" to
                    ' "output.state.8" are read until the first missing one.
                    If sID = "Unknown" Then
                        '   this is a multiple message, we have to iterate into the sensors
                        For iLoop = 1 To 8
                            sID = .GetItem("output.state." & iLoop, "State")
                            If sID = "Unknown" Then
                                Exit For
                            End If
                            sAddress = .GetItem("output.state." & iLoop, "ID")
                            StatusASP.ShowTime("BSCCmd output.state." & iLoop & " ID=" & sAddress)
                            BSCCmd(.MsgTarget, sAddress, .GetItem("output.state." & iLoop, "State"), .GetItem("output.state." & iLoop, "Text"), .GetItem("output.state." & iLoop, "Level"))
                        Next
                    Else
                        '   Retrieve the address
                        sAddress = .GetItem("output.state", "ID")
                        BSCCmd(.MsgTarget, sAddress, .GetItem("output.state", "State"), .GetItem("output.state", "Text"), .GetItem("output.state", "Level"))
                    End If
                End If

                '   Is this a Display Message?
            ElseIf .CompareClass("Message.Display") Then
                ' Unlike queries and commands, this class is not checked with CompareTarget. Every
                ' display in MessageDisplayCollection is passed to BSCCmd, which still applies the
                ' target filter.
                If MessageDisplayCollection.Count > 0 Then
                    For iMessageLoop = 1 To CType(gLCDRows, Integer)
                        sLine = .GetItem("Display.Text", "Line" & iMessageLoop)
                        If sLine = "Unknown" Then sLine = ""
                        ' Each of the gLCDRows lines is padded with 22 spaces and cut to gLCDCols,
                        ' and a missing line becomes blank. A line is padded to the full width
                        ' only while gLCDCols is no more than the line length plus 22.
                        sMessage = sMessage & Left(sLine & "                      ", CType(gLCDCols, Integer))
                    Next
                    '   Retrieve the source address for this request
                    sTarget = .MsgTarget
                    ' After the colon there is only ">", so every display passes the filter.
                    If sTarget = "Unknown" Then sTarget = ">:>"
                    '   loop through the displays we maintain for this 1-wire controller
                    For Each value In MessageDisplayCollection
                        ' Each collection entry is used as the hex unit code of a display channel.
                        BSCCmd(sTarget, CStr(value), "ON", sMessage)
                    Next
                End If
            End If

        End With

exit_sub:
        arrLines = Nothing

        Exit Sub
EH:
        hsWritelog("xapmcs1Wire", "Readmessage")
        Resume exit_sub
    End Sub
    '   ******************************************************************************************************
    '  Module	:	Format the analog data
    '  Parameters:	oSensor - sensor to send data for
    '                iChannel - Channel to format (based one)
    '                iIndex   - Which index this is from 1 to Max_Index
    '                sChannel - name of sensor
    '  Action	:	Status, values for analog sensors is value ( 0 to 999)
    '  Entry	:
    '  Exit	:
    '   Date	:	July 27, 2005
    '   Change history.
    '   02-Jan-06	Ver 1	Wrote
    '   29-Mar-11   moved/created for XAP
    '   ******************************************************************************************************
    '	Send sensor status (Analog)
    Public Sub FormatAnalog(ByRef oSensor As Sensor, ByRef iChannel As Short, ByRef iIndex As Short, Optional ByRef sChannel As String = "")
        ' A unit code of "FFFE" is used when iIndex + iChannel is below 1. Otherwise the code
        ' comes from the sensor's own Index, not from iIndex. LastChange is stamped even when
        ' nothing is sent, for example when Port is empty or the channel is ignored.
        On Error GoTo EH

        Dim sPort As String
        Dim sUnitCode As String
        Dim sSerialNumber As String
        Dim sStatus As String
        Dim sTarget As String
        Dim sChan As String
        Dim sValue As String
        Dim sType As String

10:     With oSensor

20:         sSerialNumber = .serialNumber
30:         If (iIndex + iChannel) < 1 Then
40:             sUnitCode = "FFFE"
50:         Else
60:             sUnitCode = ToLongHex(.Index * (MAX_CHANNEL + 1) + iChannel)
70:         End If
80:         .LastChange(iChannel) = Now
90:         sStatus = .Value(iChannel)

100:        sChan = ""
110:        If Not IsNothing(sChannel) Then
120:            If sChannel <> "" Then
130:                sChan = "." & sChannel
140:            End If
150:        End If

160:        sValue = MakeNumber(sStatus)

170:        sPort = .Port
180:        StatusASP.ShowTime("Format Analog " & sSerialNumber & "=" & sValue & ", port=" & sPort _
                & ", accept=" & (.Ignore(iChannel) = 0) _
                & ", Channel=" & iChannel _
                & ", Type=" & .FunctionType(iChannel))

190:        If sPort <> "" Then
200:            sType = "input.state"

210:            If .Ignore(iChannel) = 0 Then
220:                If .FunctionType(iChannel) = jSum Then
230:                    sTarget = DeviceTypeName(.FunctionType(0))
240:                Else
250:                    If .FunctionType(iChannel) > -1 Then
260:                        sTarget = DeviceTypeName(.FunctionType(iChannel))
270:                        ' added code to make more sense of date elements
280:                        If iChannel > 4 Then

290:                            If iChannel = 5 Then
300:                                If (.FunctionType(0) = jGallonToday) Or (.FunctionType(0) = jRainToday) Or (.FunctionType(0) = jWattToday) Or (.FunctionType(0) = jLightning) Then
310:                                    sTarget = "Cum " & Replace(sTarget, " Today", "")
320:                                End If
330:                            Else
340:                                If (.FunctionType(2) = jGallonToday) Or (.FunctionType(2) = jRainToday) Or (.FunctionType(2) = jWattToday) Or (.FunctionType(2) = jLightning) Then
350:                                    sTarget = "Cum " & Replace(sTarget, " Today", "")
360:                                End If
370:                            End If
380:                        End If
390:                    Else        ' iChannel < 0
400:                        GoTo exit_sub
410:                    End If
420:                End If

430:                hs.SendXap("", "xAPBSC.event", sType, IncludeContent(oSensor, iChannel), _
                        "xapmcs1Wire_" & .Name(iChannel) & "." & .serialNumber & "." & Replace(sTarget, " ", "") & sChan, _
                        uID(sUnitCode))

440:            End If
450:        End If
460:    End With

' A negative function type jumps here, so nothing is sent for it.
exit_sub:
470:    Exit Sub
EH:
480:    hsWritelog("xapmcs1Wire", "FormatAnalog " & sSerialNumber & " Channel=" & iChannel & "=" & sStatus)

490:    Resume exit_sub
End Sub
'   ******************************************************************************************************
'  Module	:	ToHex
'  Parameters:	iDec - decimal number (between 0 and 254)
'  Action	:	Converts from decimal to hex
'  Exit	:	"00" to "FE", FE if number out of range
'   Date	:	July 30, 2005
'   Change history.
'   02-Jan-06	Ver 1	Wrote
'   29-Mar-11   moved/created for XAP
'   ******************************************************************************************************
Public Function ToHex(ByRef iDec As Short) As String

    On Error GoTo EH
    Dim hexDigits() As String

10:

    ' Values from 0 to 254 become two hex digits: 171 is 10 * 16 + 11, which gives "AB". Anything
    ' outside that range returns "FE".
    If (iDec > 254) Or (iDec < 0) Then
20:     ToHex = "FE"
30: Else
40:     hexDigits = {"0", "1", "2", "3", "4", "5", "6", "7", _
                       "8", "9", "A", "B", "C", "D", "E", "F"}
50:
60:     ToHex = hexDigits(Int(iDec / 16)) & hexDigits(iDec Mod 16)
70: End If
exit_function:
80: Exit Function
EH:
90: hsWritelog("xapmcs1Wire", "ToHex " & iDec)

100:    Resume exit_function

End Function
'   ******************************************************************************************************
'  Module	:	Format the Discrete data
'  Parameters:	oSensor - sensor to send data for
'                iChannel - Channel to format (based one)
'                iIndex   - Which index this is from 1 to Max_Index
'                sChannel - name of channel
'  Action	:	Status, values for discrete sensors is "ON" and "OFF"
'  Exit	:
'   Date	:	July 27, 2005
'   Change history.
'   02-Jan-06	Ver 1	Wrote
'   29-Mar-11   moved/created for XAP
'   ******************************************************************************************************
'	Send sensor status (discrete)
Public Sub FormatDiscrete(ByRef oSensor As Sensor, ByRef iChannel As Short, ByRef iIndex As Short, Optional ByRef sChannel As String = "")
    ' A negative function type is reported as type 11. Types 12 and 13 are sent as output.state,
    ' all others as input.state. Nothing is sent when Port is empty or the channel is ignored.
    On Error GoTo EH

10: With oSensor
        Dim iFunctiontype As Short
        Dim sUnitCode As String
        Dim sType As String
        Dim sChan As String
        Dim sValue As String
        Dim sPort As String
30:     If (iIndex + iChannel) < 1 Then
40:         sUnitCode = "FFFE"
50:     Else
60:         sUnitCode = ToLongHex(.Index * (MAX_CHANNEL + 1) + iChannel)
70:     End If
80:     .LastChange(iChannel) = Now
90:     iFunctiontype = .FunctionType(iChannel)
100:    If iFunctiontype < 0 Then iFunctiontype = jSwitch
110:    sValue = .Value(iChannel)
120:    sChan = ""
130:    If Not IsNothing(sChannel) Then
140:        If sChannel <> "" Then
150:            sChan = "." & sChannel
160:        End If
170:    End If

180:    If iFunctiontype = jRelay Or iFunctiontype = jIndex Then
190:        sType = "output.state"
200:    Else
210:        sType = "input.state"
220:    End If
230:    sPort = .Port
240:    If sPort <> "" And .Ignore(iChannel) = 0 Then
250:        hs.SendXap("", "xAPBSC.event", sType, IncludeContent(oSensor, iChannel), _
                "xapmcs1Wire_" & .Name(iChannel) & "." & .serialNumber & "." & _
                Replace(DeviceTypeName(iFunctiontype), " ", "") & sChan, uID(sUnitCode))

290:    End If

300: End With
exit_sub:
310: Exit Sub
EH:
320: hsWritelog("xapmcs1Wire", "FormatDiscrete: ")
330: Resume exit_sub
End Sub
'   ******************************************************************************************************
'   Module	:   FormatError
'   Parameters:	SensorID - Name of sensor that failed
'                sText - Reason for failure
'   Action	:	Command is not recognized from the home answerer, or
'				the command is recognized, but no item was found to alter the status of
'   Entry	:
'   Exit	:
'   Date    :   July 18, 2005
'   Change history.
'   02-Jan-06	Ver 1	Wrote
'   29-Mar-11   moved/created for XAP
'   ******************************************************************************************************
Public Sub FormatError(ByRef SensorID As String, ByRef sText As String)
    ' The log uses the name of channel 0, or a blank name if the sensor is not in
    ' SensorDictionary.
    On Error GoTo EH
    Dim sName As String

10: If SensorDictionary.ContainsKey(SensorID) Then
20:     sName = SensorDictionary(SensorID).Name(0)
30: Else
40:     sName = ""
50: End If

60: hsWritelog("xapmcs1Wire", "Sensor " & SensorID & " (" & sName & ") " & sText)

exit_sub:
70: Exit Sub

EH:
80: hsWritelog("xapmcs1Wire", "FormatError: ")

90: Resume exit_sub

End Sub
'   ******************************************************************************************************
'   Module	:	IsBounded
'   Parameters:
'               arrTemp	Array to test
'   Action	:	Will return whether the array passed is already dimensioned or not.
'   Entry	:   arrTemp contains an array to test for filling
'   Exit	:
'   Date    :   May 2005
'
'   Change history.
'   02-Jan-06	Ver 1	Wrote
'   ******************************************************************************************************
Public Function IsBounded(ByRef arrTemp As Object) As Boolean
    ' A zero-length array has UBound -1 and still counts as bounded. Only Nothing or a value that
    ' is not an array raises, which leaves the result False.
    On Error Resume Next
    '	Try and get the upperbound of the array, if there is no array, or if it is of zero length
    '	then an error will occur which can be read from the Err object
10: IsBounded = IsNumeric(UBound(arrTemp))
    If Err.Number Then
        Err.Clear()
    End If

End Function

#Region "XAP Tools"
' Add or update devices from the network to the group lists
Public Sub UpdateConfiguration(ByRef sID As String, ByRef sChannel As String, ByRef sType As String)

    Dim thisSensor As Sensor

    ' sChannel and sType must convert to Short, and the channel must be inside the FunctionType
    ' array. There is no handler here, so a bad value raises to the caller. A newly added sensor
    ' gets only its serial number and this one type.
    If Not SensorDictionary.ContainsKey(sID) Then
        thisSensor = New Sensor
        With thisSensor
            .serialNumber = sID
            .FunctionType(CType(sChannel, Short)) = CType(sType, Short)
        End With
        SensorDictionary.Add(sID, thisSensor)
        thisSensor = Nothing
    Else
        SensorDictionary(sID).FunctionType(CType(sChannel, Short)) = CType(sType, Short)
    End If

End Sub

' ******************************************************************************************************
Public Function NextSensorIndex(ByRef sSerialNumber As String) As Short
    Dim X As Short
    ' Returns a device unit code (index) not already in use
    ' Also flags the Unit code too as being used by the serial number
    ' (as we have just discovered it). If you suspect that a serial
    ' number may have changed then free the old unitcode first.

    On Error GoTo EH

    ' Slot 0 is never handed out, so 0 can mean that all slots from 1 to 255 are taken. A slot
    ' holding Nothing also counts as free, because Nothing compares equal to "".
    For X = 1 To 255
10:     If gUsedIndex(X) = "" Then
20:         NextSensorIndex = X
            ' Flag as in use by this serial number
30:         gUsedIndex(X) = sSerialNumber
40:         Exit Function
50:     End If
60: Next X
' If you get here them it seems you have used all possible unit codes
70: NextSensorIndex = 0

exit_sub:
80: Exit Function

EH:
90: hsWritelog("xapmcs1Wire", "NextSensorIndex")

100:    Resume exit_sub
End Function

' Poll 9x9x
'   ******************************************************************************************************
'   Module	:	Poll9x9x_Click
'   Action	:	Poll the ports
'   Entry	:
'   Exit	:
'   Date    :   November 2005
'
'   Change history.
'   29-Mar-11   rewrote
'   ******************************************************************************************************
Public Sub Poll9x9x_Click()
    CommPort.PollPorts()
    Exit Sub

End Sub


'   ******************************************************************************************************
'   Module	:	BSCQuery
'   Parameters
'       sTargetIn - Which sensor(s) to query, example
'           xAPBSCquery.output.* (for all output sensors), or
'           xAPBSCquery.output.* (for all sensors) to Source
'           a query with
'           Target
'               9x.*.2:>
'   Action	:   Respond to a query for all outputs sent to -> (all)
'   Entry	:
'   Exit	:
'   Date    :   April 2011
'
'   Change history.
'   02-APR-11	Wrote
'   ******************************************************************************************************
Public Sub BSCQuery(ByRef sTargetIn As String)
    ' Answers with an xAPBSC.info message for every channel that passes the same four-part filter
    ' as BSCCmd. An empty target becomes ">:>", which passes everything. Unlike BSCCmd, this
    ' checks all eight channels even after an unused one, and does not consult Ignore.
    On Error GoTo EH

    Dim arrElements() As String
    Dim arrLocalElements() As String
    Dim arrTarget As String()
    Dim bTest As Boolean
    Dim i As Short
    Dim j As Short
    Dim p As Short
    Dim iFunctionType As Short
    Dim s As String
    Dim sFamily As String
    Dim sChan As String
    Dim sType As String
    Dim sTarget As String

    ReDim arrTarget(3)

10: If sTargetIn = "" Then
20:     sTarget = ">:>"
30: Else
40:     sTarget = sTargetIn
50: End If

60: arrElements = Split("* * * *")

70: p = InStr(sTarget, ":")

80: If p > 0 Then
90:     s = Mid(sTarget, p + 1)
100:    If s <> "" Then
110:        arrLocalElements = Split(s, ".")
120:        If UBound(arrLocalElements) > UBound(arrElements) Then ReDim Preserve arrLocalElements(UBound(arrElements))
            ' Sort into the order class,device,instance
150:        For j = 0 To UBound(arrLocalElements)
160:            If arrLocalElements(j) = ">" Then Exit For
170:            arrElements(j) = LCase(arrLocalElements(j))
180:        Next j
190:    End If
200: Else
210:    Exit Sub
220: End If

' ****************** For each sensor we know about ***********************
  ' 1.0 Look at each sensor
  ' 2.0    look at each function
250: For Each k As KeyValuePair(Of String, Sensor) In SensorDictionary

          ' We know about this sensor so lets look through the array of channels


320:     arrTarget(1) = LCase(k.Value.serialNumber)   ' address
330:     For j = 0 To MAX_CHANNEL    ' 8 levels, for each function on this sensor

340:         StatusASP.ShowTime("BSC Query " & k.Key _
                                    & "(" & CType(j, String) & ") Type=" _
                                    & CType(k.Value.FunctionType(j), String) _
                                    & ", Port=" & k.Value.Port _
                                    & ", SerialNum=" & k.Value.serialNumber _
                                    & ", name=" & k.Value.Name(j))

360:         iFunctionType = k.Value.FunctionType(j)
370:         ' Is this sensor active ?
380:         If iFunctionType >= 0 Then     ' yes
450:             arrTarget(0) = LCase("xapmcs1Wire_") & LCase(k.Value.Name(j))     'class
460:             arrTarget(2) = LCase(DeviceTypeName(iFunctionType))    'device
470:             arrTarget(3) = LCase(CType(j, String)) ' instance number

480:             bTest = True
490:             For i = 0 To 3

500:                 If arrElements(i) <> "*" And arrTarget(i) <> arrElements(i) Then bTest = False : Exit For
510:             Next i

520:             If bTest Then
530:                 sFamily = UCase(Mid(arrTarget(1), 15, 2))
540:                 If j = 0 And (sFamily <> "29" And sFamily <> "1F" And sFamily <> "12") Then
550:                     sChan = ""
560:                 Else
570:                     sChan = "." & CType(j, String)
580:                 End If

600:                 If iFunctionType = jRelay Or iFunctionType = jText Or iFunctionType = jIndex Then
610:                     sType = "output.state"
620:                 Else
630:                     sType = "input.state"
640:                 End If
670:                 s = k.Value.Port
680:                 If s <> "" Then
690:                     hs.SendXap("", "xAPBSC.info", sType, IncludeContent(k.Value, j, True), _
                             "xapmcs1Wire_" & k.Value.Name(j) & "." & k.Value.serialNumber & "." & _
                             Replace(DeviceTypeName(iFunctionType), " ", "") & sChan, uID(ToLongHex(k.Value.Index * (MAX_CHANNEL + 1) + j)))

710:                 End If

720:             End If
740:         End If
760:     Next j
780: Next k

exit_sub:
790:    Exit Sub
EH:
800:    hsWritelog("xapmcs1Wire", "BSCQuery")
810:    Resume exit_sub
End Sub


''''''''''''''''SENSOR Commands !!!!!!
'   ******************************************************************************************************
'   Module	:	IncludeContent()
'   Parameters	:	oSensor	Reference to the sensor of interest (do not dim 'As new Sensor')
'               iChannel - which entry to get on electronic discoveries.
'   Action	:	Returns the name=value,name=value... for this sensor for either a status changed message
'					or a response to a query (see ReadMessage and FormatXXX for use)
'   Entry	:
'   Exit	:
'   Date    :   March 2005
'
'   Change history.
'   02-Jan-06	Ver 1	Wrote
'   29-Mar-11   moved/created for XAP
'   ******************************************************************************************************
Public Function IncludeContent(ByRef oSensor As Sensor, ByRef iChannel As Short, _
        Optional ByRef bQuery As Boolean = False) As String

    ' Builds name/value pairs with Chr(1) between a name and its value and Chr(0) between pairs.
    ' For example, a relay that is on gives "State" Chr(1) "ON". Types 11 and 12 only ever carry
    ' State. Other types add DisplayText when gDisplayKey is set, then either Level as "value/255"
    ' for type 13 (128 gives "128/255") or Text.
    On Error GoTo EH
    Dim arr As FastString = New FastString
    Dim i As Short
    Dim bDiscrete As Boolean
    Dim sValue As String
    Dim sState As String

10: With oSensor
20:     If .IsOn(iChannel) Then
30:         sState = "ON"
40:     Else
50:         sState = "OFF"
60:     End If

70:     bDiscrete = .FunctionType(iChannel) = jRelay Or .FunctionType(iChannel) = jSwitch


80:     sValue = .Value(iChannel)
90: End With

130: With arr
140:    If gStateKey Or bDiscrete Then
150:        .Add("State")
160:        .Add(Chr(1))
170:        .Add(sState)
180:    End If
190:    If Not bDiscrete Then
200:        If gDisplayKey Then
210:            If .Value <> "" Then .Add(Chr(0))
220:            .Add("DisplayText")
230:            .Add(Chr(1))
240:            If IsNumeric(oSensor.Value(iChannel)) Then
250:                If oSensor.FunctionType(iChannel) = jWindDirection And Right(oSensor.serialNumber, 2) <> "29" Then ' wind temp 1
260:                    .Add(WindText(oSensor.Value(iChannel)))
270:                Else
280:                    If gShowIcons Then
290:                        .Add(oSensor.Display(iChannel))
300:                    Else
310:                        .Add(CType(Math.Round(CDbl(oSensor.Value(iChannel)), Significant_Digits(oSensor.FunctionType(iChannel))), String))
320:                    End If
330:                End If
340:            Else
350:                .Add(oSensor.Value(iChannel))
360:            End If
370:        End If
380:        If .Value <> "" Then .Add(Chr(0))

390:        If oSensor.FunctionType(iChannel) = jIndex Then
420:            .Add("Level")
430:            .Add(Chr(1))
440:            .Add(oSensor.Value(iChannel))
450:            .Add("/255")
460:        Else
470:            .Add("Text")
480:            .Add(Chr(1))
490:            i = oSensor.FunctionType(iChannel)
500:            If i >= 0 And i <> jText Then
510:                .Add(CType(Math.Round(CDbl(oSensor.Value(iChannel)), Significant_Digits(oSensor.FunctionType(iChannel))), String))
520:            Else
530:                .Add(oSensor.Value(iChannel))
540:            End If
550:        End If
560:    End If
570:    IncludeContent = .Value
580: End With
590: arr = Nothing
exit_sub:
600:    Exit Function

EH:
610:    hsWritelog("xapmcs1Wire", "IncludeContent")

620:    Resume exit_sub
End Function
'   ******************************************************************************************************
'   Function	:	WindText()
'   Parameters	:	sWindDirection
'   Action	:	Converts compass 0-359 to n, s, nnw, nnw ....
'   Date	:	March 2005
'   Change history.
'   2011-03-23      Wrote
'   04/06/2011  changed iif to if with no else
'   ******************************************************************************************************
Public Function WindText(ByRef sWindDirection As String) As String

    On Error GoTo EH

    ' The compass is split into 22.5-degree sectors, with CShort rounding to the nearest sector.
    ' For example, 10 degrees gives 0.44, sector 0; 12 degrees gives 0.53, sector 1. An index
    ' outside dirTable yields "UNK (value)", and non-numeric input is returned unchanged.
    Dim i As Short
10: If IsNumeric(sWindDirection) Then                               '   Wind direction is in degress 0 to 359
20:     i = CShort(CSng(sWindDirection) / 22.5)
30:     If i < LBound(dirTable) Or i > UBound(dirTable) Then
40:         WindText = "UNK" & " (" & sWindDirection & ")"
50:     Else
60:         WindText = dirTable(i) & " (" & sWindDirection & ")"
70:     End If
80: Else
90:     WindText = sWindDirection
100: End If

exit_sub:
110:    Exit Function
EH:
120:    hsWritelog("xapmcs1Wire", "WindText:")
130:    Resume exit_sub

End Function

'   ******************************************************************************************************
'  Module	:	BSCCmd
'  Parameters:	sID	- Command target to
'                sUID - 1-wire address
'                sState - On/Off
'                sText  -
'                sLevel - intensity (0 100% FF also) (DS2408 and AD523 fader)
'  Action	:	Tests target against the filter to see if applies, if the channel in the filter is supported then
'               switch to the command required.
'  Exit	:	session closed
'  Date	:	July 30, 2005
'  Change history.
'  02-Jan-06	Ver 1	Wrote
'   30-Mar-11    Changed  to Handle BSC
'   04/06/2011  corrected and overhauled
'   03/12/2011  handle no valid sUID correctly
'   ******************************************************************************************************
Private Sub BSCCmd(ByRef sTarget As String, ByRef sUID As String, ByRef sState As String, ByRef sText As String, Optional ByRef sLevel As String = "")
    ' Only the part of sTarget after the colon is used. It is split on dots into class, address,
    ' device and instance, and compared in lower case. A ">" ends the filter and leaves the
    ' remaining slots as "*". Parts beyond the fourth are cut off, and a target with no colon does
    ' nothing.
    Dim arrElements() As String
    Dim arrLocalElements() As String
    Dim arrTarget(3) As String
    Dim bTest As Boolean
    Dim i As Short
    Dim j As Short
    Dim l As Short
    Dim m As Short
    Dim s As String
    Dim sLevelValue As String

    On Error GoTo EH

    ' sUID is a hex unit code that decodes as Index * 8 + channel, the reverse of the encoding in
    ' FormatAnalog. For example, "001A" is 26, which is sensor Index 3, channel 2. "Unknown" gives
    ' i = -1 and j = -1. So does any sUID for which FromHex returns -1 (an empty string or more
    ' than four characters), because Int(-1 / 8) is -1 and -1 Mod 8 is -1. Either way every sensor
    ' and every channel is addressed.
    StatusASP.ShowTime("BSCCmd Target=" & sTarget & ", Text=" & sText & ", UID=" & sUID)

10: arrElements = Split("* * * *")
20: l = InStr(sTarget, ":")

30: If l > 0 Then
40:     s = Mid(sTarget, l + 1)
50:     If s <> "" Then
            ' Sort into the order class,device,instance
90:         arrLocalElements = Split(s, ".")
100:        If UBound(arrLocalElements) > UBound(arrElements) Then ReDim Preserve arrLocalElements(UBound(arrElements))
110:        For j = 0 To UBound(arrLocalElements)
120:            If arrLocalElements(j) = ">" Then Exit For
130:            arrElements(j) = LCase(arrLocalElements(j))
140:        Next j
150:    End If
160: Else
170:    Exit Sub
180: End If
190: If IsNothing(sLevel) Then
200:    sLevelValue = "0"
210: Else
220:    If sLevel = "Unknown" Then
230:        sLevelValue = "0"
240:    Else
250:        sLevelValue = CType(Val(sLevel), String)
260:    End If

270: End If

280: If sUID <> "Unknown" Then
290:     m = FromHex(sUID)
300:     i = Int(m / (MAX_CHANNEL + 1))
310:     j = m Mod (MAX_CHANNEL + 1)
320: Else
330:     i = -1  ' for all sensors
340:     j = -1  ' for all channels
350: End If
     If SensorDictionary Is Nothing Then Exit Sub

     ' Only when the target matches are hardware calls made and values stored.
     For Each k As KeyValuePair(Of String, Sensor) In SensorDictionary

430:    arrTarget(1) = LCase(k.Value.serialNumber)
450:    For l = 0 To MAX_CHANNEL  ' for each function on this sensor
455:        s = CType(True, String)
460:        StatusASP.ShowTime("BSCCmd Search " & k.Key & ", FunctionType(" & CType(l, String) & ")=" & CType(k.Value.FunctionType(l), String) _
                & ", Index=" & CType(k.Value.Index, String))
470:        If k.Value.FunctionType(l) < 0 Then Exit For

480:        If k.Value.Ignore(l) = 0 And _
                ((k.Value.Index = i Or i = -1) And (l = j Or j = -1)) And _
                   (k.Value.FunctionType(l) = jRelay _
                    Or k.Value.FunctionType(l) = jIndex _
                    Or k.Value.FunctionType(l) = jText) Then

500:                arrTarget(0) = LCase("xapmcs1Wire_") & LCase(k.Value.Name(l))
510:                arrTarget(2) = LCase(DeviceTypeName(k.Value.FunctionType(l)))
520:                arrTarget(3) = LCase(CType(l, String))
530:                For m = 0 To 3
540:                    If arrElements(m) <> "*" And arrTarget(m) <> arrElements(m) Then
550:                        s = CType(False, String)
560:                        Exit For
570:                    End If
580:                Next m
590:                StatusASP.ShowTime("BSCCmd Search " & k.Key & ", Match=" & s)

610:                If CType(s, Boolean) Then
620:                        If k.Value.FunctionType(l) = jRelay Then
630:                            bTest = UCase(sState) = "ON"
635:                            Call CommPort.Relay(k.Value.serialNumber, l, bTest)
640:                        Else
650:                            If k.Value.FunctionType(l) = jText Then
                                    ' Text starting with "!" is read as hex byte pairs after the
                                    ' "!", so "!4142" becomes "AB". Any other text is passed
                                    ' through as is.
                                    Dim sDisplayText As String
660:                                sDisplayText = DeMux(sText)
670:                                StatusASP.ShowTime("BSCCmd Text to " & k.Value.serialNumber & ", " & sDisplayText)
720:                                Call CommPort.TextDisplay(k.Value.serialNumber, l, sDisplayText)
740:                                k.Value.Value(l) = sDisplayText

750:                                hs.SendXap("", "xAPBSC.event", "output.state", "State" & Chr(1) & sState, _
                                        "xapmcs1Wire_" & k.Value.Name(l) & "." & k.Value.serialNumber _
                                        & "." & Replace(DeviceTypeName(jText), " ", ""), uID(ToLongHex(k.Value.Index * (MAX_CHANNEL + 1) + l)))
770:                            Else
780:                                If k.Value.FunctionType(l) = jIndex Then
790:                                    Call CommPort.Resistor(k.Value.serialNumber, l, CStr(Val(sLevel)))
810:                                    k.Value.Value(l) = sLevelValue
820:                                End If
830:                            End If
840:                        End If
                        ' The next read of the device reports its new state.
845:                    Call Acknowledge(k.Value)

850:                    If j <> -1 Then Exit For
860:                End If
870:            End If
880:        Next l
890: Next k
exit_sub:
900:    Exit Sub
' When one channel was addressed, stop at the first match on this sensor. A wildcard channel goes
' on to the remaining channels.
EH:
910:    hsWritelog("xapmcs1Wire", "BSCCmd")

920:    Resume exit_sub

End Sub
'   ******************************************************************************************************
'  Module	:	Acknowledge
'  Parameters:	oSensor
'  Action	:	Sends a command to a device, retried in CommProc, acknowledgement received in Read
'  Exit	:
'  Date	:	July 30, 2005
'  Change history.
'  02-Jan-06	Ver 1	Wrote
'   29-Mar-11   moved/created for XAP
'  ******************************************************************************************************
Private Sub Acknowledge(ByRef oSensor As Sensor)
    ' 03/28/2011
    Dim SendSensorData As New SensorQueue
    SendSensorData.Sensor = oSensor
    SendSensorData.RequestType = REQUEST_INPUT
    SendSensorData.Retry = 1
    Call CommPort.GetSensorData(SendSensorData)
    SendSensorData = Nothing
End Sub
'   ******************************************************************************************************
'  Module	:	DeMux
'  Parameters:	Fully formed hex number (4 digits)
'  Action	:	Converts from readable hex to a character string,
'               check for $F
'  Exit	:	char/string of requested value
'  Date	:	July 30, 2005
'  Change history.
'  02-Jan-06	Ver 1	Wrote
'   30-Mar-11   moved/created for XAP message.text $F0F1F2F3..FF
'  ******************************************************************************************************
Private Function DeMux(ByRef sHex As String) As String
    Dim i As Short

10: If Left(sHex, 1) <> "!" Then
20:     DeMux = sHex   ' could be null if none
30:     Exit Function
40: End If

50: DeMux = ""
60: For i = 2 To Len(sHex) Step 2
70:     DeMux = DeMux & Chr(FromHex(Mid(sHex, i, 2)))
80: Next i

End Function
'   ******************************************************************************************************
'  Module	:	FromHex
'  Parameters:	sNumber string to convert to decimal
'  Action	:	Converts from readable hex to decimal
'  Exit	:	-1 = unable to convert
'  Date	:	July 30, 2005
'  Change history.
'  02-Jan-06	Ver 1	Wrote
'   29-Mar-11   moved/created for XAP
'   05-Apr-2011 handle alpha values
'  ******************************************************************************************************
Public Function FromHex(ByRef sNumber As String) As Integer

    ' Pads to four hex digits and sums them, so "1A" becomes "001A" = 26. An empty string or more
    ' than four characters returns -1. Letters are not range-checked, so "G" counts as 16. Results
    ' above 7FFF overflow the Short accumulator; the handler then logs and the function returns 0.
    On Error GoTo EH
    Dim i As Short
    Dim hexDigits(3) As String
    Dim iValue As Short

10: i = Len(sNumber)
20: If i < 1 Or i > 4 Then
30:     FromHex = -1
40:     Exit Function
50: End If

    ' Make sure we have 4 hex digits
60: If i = 1 Then
70:     hexDigits(0) = "0"
80:     hexDigits(1) = "0"
90:     hexDigits(2) = "0"
100:    hexDigits(3) = UCase(sNumber)
110: ElseIf i = 2 Then
120:    hexDigits(0) = "0"
130:    hexDigits(1) = "0"
140:    hexDigits(2) = UCase(Left(sNumber, 1))
150:    hexDigits(3) = UCase(Right(sNumber, 1))
160: ElseIf i = 3 Then
170:    hexDigits(0) = "0"
180:    hexDigits(1) = UCase(Left(sNumber, 1))
190:    hexDigits(2) = UCase(Mid(sNumber, 2, 1))
200:    hexDigits(3) = UCase(Right(sNumber, 1))
210: Else
220:    hexDigits(0) = UCase(Left(sNumber, 1))
230:    hexDigits(1) = UCase(Mid(sNumber, 2, 1))
240:    hexDigits(2) = UCase(Mid(sNumber, 3, 1))
250:    hexDigits(3) = UCase(Right(sNumber, 1))
260: End If

270: iValue = 0
280: For i = 0 To 3
290:    If IsNumeric(hexDigits(i)) Then
300:        iValue = (iValue * 16) + Val(hexDigits(i))
310:    Else    ' assume an alpha character
320:        iValue = (iValue * 16) + Asc(hexDigits(i)) - Asc("A") + 10
330:    End If
340: Next i
345: FromHex = iValue

exit_function:
350:    Exit Function
EH:
360:    hsWritelog("xapmcs1Wire", "FromHex")

370:    Resume exit_function
End Function
'   ******************************************************************************************************
'  Module	:	FormatHTML
'  Parameters:	sensorType - Sensor type
'                   strValue - Sensor Value
'                   Optional strIcon - Gif file name to use rather than default
'  Action	:	Formats a status change into a status update
'  Exit	:	returns the correct html to pass to the web server object for status page
'   Date    :   July 30, 2005
'   Change history.
'   02-Jan-06	Ver 1	Wrote
'   29-Mar-11   moved/created for XAP
'   ******************************************************************************************************
Public Function FormatHTML(ByRef sensorType As Short, ByRef strValue As String, Optional ByRef strIcon As String = "") As String
    ' FormatHTML is only assigned after the Select. A conversion error in any branch, such as CDbl
    ' on text, therefore logs and returns Nothing rather than a partial snippet.
    On Error GoTo EH

    Dim bDefaultIcon As Boolean
    Dim i As Short
    Dim sData As String = MakeNumber(strValue)
    Dim arr As New FastString

    arr.Reset()

    arr.Add("<table><td><img alt='")
    Select Case sensorType

        Case 0, 27   '   Degrees - windchill is either SNS_WindTemp1, HE Link enables both
            bDefaultIcon = False
            arr.Add("Temperature'")

            arr.Add(" src='/images/")
            If IsNothing(strIcon) Then
                bDefaultIcon = True
            Else
                If strIcon = "" Then
                    bDefaultIcon = True
                End If
            End If

            If bDefaultIcon Then
                arr.Add("temperatures/")
                ' The default icon is named after the integer part of the temperature: "72.6" uses
                ' "72" and "-3.5" uses "-4". Readings below -59 use "cold" and readings above 159
                ' use "hot".
                If Val(sData) < -59 Then
                    arr.Add("cold")
                ElseIf Val(sData) > 159 Then
                    arr.Add("hot")
                Else
                    arr.Add(CType(Int(CDbl(sData)), String))
                End If
            Else
                arr.Add(strIcon)
            End If
            arr.Add(iconSize)

            ' This is rounded to the number of decimals that Significant_Digits gives for the
            ' sensor type.
            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add(Degree)

            If MetricTemp Then
                arr.Add("C")
            Else
                arr.Add("F")
            End If
        Case 1
            '   Arrow pointing direction wind is blowing (remember not direction is coming from)
            arr.Add("Wind Dir'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            ' Int truncates, so 20 degrees gives 0.89, which is index 0. WindText uses CShort,
            ' which rounds, so the same 20 degrees is index 1 there. The icon and the text can
            ' therefore name neighbouring sectors. Out-of-range indexes are clamped to the table
            ' here, not reported.
            i = Int(CType(Val(strValue), Single) / 22.5)   '   Wind direction is in degress 0 to 359
            If i < 0 Then
                i = 0
            ElseIf i > UBound(dirTable) Then
                i = UBound(dirTable)
            End If
            arr.Add(dirTable(i))
            arr.Add(iconSize)
            arr.Add(dirTable(i))
            arr.Add(" (")
            arr.Add(strValue)
            arr.Add(Degree)
            arr.Add(")")

        Case 2, 3
            '   Label on wind is set to minutes for reset period
            arr.Add("Wind Gust'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("WindSpeed")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")

            If MetricWind = 1 Then
                arr.Add(" km/h")
            ElseIf MetricWind = 2 Then
                arr.Add(" knots")
            Else
                arr.Add(" mph")
            End If

        Case 6   '   Not supported in Maxitrol OWS-4 or 9741 sensor
            arr.Add("Humidity'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("humidity")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add("%")

        Case 8, 22
            '   Pressure (is always in inches
            arr.Add("Barometer'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            If barometerRate > 0.0# Then
                arr.Add("rising")
            ElseIf barometerRate < 0.0# Then
                arr.Add("falling")
            Else
                arr.Add("steady")
            End If
            arr.Add(iconSize)

            ' The barometer reading is padded or cut to Significant_Digits decimals without
            ' rounding. With 2 digits, "29.9" becomes "29.90", "30" becomes "30.00", and "29.916"
            ' becomes "29.91". At most four zeros are available for padding.
            i = InStrRev(sData, gDecimalCharacter)
            If i = 0 Then
                arr.Add(sData & gDecimalCharacter & Left("0000", Significant_Digits(sensorType)))
            Else
                arr.Add(Left(sData, i) & Left(Mid(sData, i + 1) & "0000", Significant_Digits(sensorType)))
            End If
            arr.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")

            If MetricBaro Then
                arr.Add(" mbar")
            Else
                arr.Add(" inHg")
            End If

        Case 35
            arr.Add("Sunlight'")
            arr.Add(" src='/images/")
            '   Consider removing the Lux support
            arr.Add("sensors/sun")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")

        Case 4
            '   Rain fall - clicks/10 (or .1 inch of rain)
            arr.Add("Rainfall'")
            arr.Add(" src='/images/")
            If sData <> "0" Then
                arr.Add("sensors/rain")
            Else
                arr.Add("sensors/blank3")
            End If

            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")

            If MetricRain Then
                arr.Add(" mm")
            Else
                arr.Add(" in")
            End If

        Case 5
            arr.Add("Rain Rate'")
            arr.Add(" src='/images/")
            If sData <> "0" Then
                arr.Add("sensors/rain")
            Else
                arr.Add("sensors/blank3")
            End If
            arr.Add(iconSize)
            If sData <> "0" Then arr.Add("Raining at ")
            ' CShort rounds to the nearest integer. A value such as "0.3" therefore counts as 0
            ' and is shown unrounded. A value outside the Short range raises, and the handler then
            ' leaves FormatHTML returning Nothing.
            If CShort(sData) <> 0 Then sData = CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String)
            arr.Add(sData)

            arr.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")

            If MetricRain Then
                arr.Add(" mm/day")
            Else
                arr.Add(" in/day")
            End If

        Case 9
            arr.Add("Baro Trend'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            ' Int floors, so a trend of -0.2 shows "falling" while 0.2 shows "steady".
            If Int(CDbl(sData)) > 0 Then
                arr.Add("rising")
            ElseIf Int(CDbl(sData)) < 0 Then
                arr.Add("falling")
            Else
                arr.Add("steady")
            End If
            arr.Add(iconSize)
            If CShort(sData) <> 0 Then sData = CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String)
            arr.Add(sData)

            arr.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")

            If MetricBaro Then
                arr.Add(" mbar/Hr")
            Else
                arr.Add(" inHg/Hr")
            End If

        Case 7
        Case 10
            arr.Add("Lightning'")
            arr.Add(" src='/images/")
            arr.Add("sensors/Lightning")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(strValue), Significant_Digits(sensorType)), String))

        Case 13
            arr.Add("Index'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("Index")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(strValue), Significant_Digits(sensorType)), String))

        Case 14
            arr.Add("Visibility'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("Distance")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(strValue), Significant_Digits(sensorType)), String))

        Case 20
            arr.Add("Voltage'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("voltage")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(strValue), Significant_Digits(sensorType)), String))
            arr.Add(" v")

        Case 21
            arr.Add("pH'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("ph")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(strValue), Significant_Digits(sensorType)), String))

        Case 23
            arr.Add("Moisture'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("humidity")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))

        Case 24
            arr.Add("Minutes'")
            arr.Add(" src='/images/")
            arr.Add("clockW")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(strValue), Significant_Digits(sensorType)), String))

        Case 25
            arr.Add("Status'")
            arr.Add(" src='/images/")
            ' bDefaultIcon is only set in the temperature branch, so here it is always False and
            ' strIcon is always used.
            If Not bDefaultIcon Then
                arr.Add("sensors/")
                arr.Add(strIcon)
            Else
                arr.Add("sensors/blank3")
            End If
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(strValue), Significant_Digits(sensorType)), String))

        Case 26
            arr.Add("Rainfall'")
            arr.Add(" src='/images/")
            If sData <> "0" Then
                arr.Add("sensors/rain")
            Else
                arr.Add("sensors/blank3")
            End If
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")

            If MetricRain Then
                arr.Add(" mm")
            Else
                arr.Add(" in")
            End If

        Case 28
            arr.Add("Text'")
            arr.Add(" src='/images/")
            arr.Add("sensors/blank3")
            arr.Add(iconSize)

            arr.Add(strValue)

        Case 15
            arr.Add(gUser0Label)
            arr.Add("'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("User0")
            arr.Add(iconSize)
            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add(gUser0Units)

        Case 16
            arr.Add(gUser1Label)
            arr.Add("'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("User1")
            arr.Add(iconSize)
            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add(gUser1Units)
        Case 17
            arr.Add(gUser2Label)
            arr.Add("'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("User2")
            arr.Add(iconSize)
            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add(gUser2Units)
        Case 18
            arr.Add(gUser3Label)
            arr.Add("'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("User3")
            arr.Add(iconSize)
            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add(gUser3Units)

        Case 29
            arr.Add("Water Flow'")
            arr.Add(" src='/images/")
            arr.Add("sensors/")
            arr.Add("Water")
            arr.Add(iconSize)

            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            If MetricRain Then
                arr.Add(" liter")
            Else
                arr.Add(" gal")
            End If

        Case 30
            arr.Add("Water Flow Rate'")
            If sData <> "0" Then
                arr.Add(" src='/images/")
                arr.Add("sensors/on")
            Else
                arr.Add(" src='/images/")
                arr.Add("sensors/blank3")
            End If

            arr.Add(iconSize)
            If sData <> "0" Then arr.Add("Running at ")
            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")

            If MetricRain Then
                arr.Add(" liter/hr")
            Else
                arr.Add(" gal/hr")
            End If

        Case 31
            arr.Add("Wattage'")
            arr.Add(" src='/images/")
            arr.Add("sensors/Lightning")
            arr.Add(iconSize)
            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add(" watt")
        Case 32
            arr.Add("Wattage Rate'")
            If sData <> "0" Then
                arr.Add(" src='/images/")
                arr.Add("sensors/on")
            Else
                arr.Add(" src='/images/")
                arr.Add("sensors/blank3")
            End If

            arr.Add(iconSize)
            If sData <> "0" Then arr.Add("Use at ")
            arr.Add(CType(Math.Round(CDbl(sData), Significant_Digits(sensorType)), String))
            arr.Add("<img alt = ' ' src='/images/sensors/blank1.gif'>")
            arr.Add(" watt/hr")

        Case 11, 12
            arr.Add("Discrete'")
            arr.Add(" src='/images/")
            ' Only a value that comes back from MakeNumber as exactly "1" shows ON. Anything else
            ' shows OFF.
            If sData = "1" Then
                arr.Add("sensors/On")
                arr.Add(iconSize)
                arr.Add("ON")
            Else
                arr.Add("sensors/Off")
                arr.Add(iconSize)
                arr.Add("OFF")
            End If

        Case Else
            '   For now relay on 9x7x that has been changed to a text sensor "appears" as idefault or sensortype = "67" (or sensortype = 0)
            '   Because it does not support a reset and give back a confirmation on
            arr.Add("Other'")
            arr.Add(" src='/images/")
            arr.Add("sensors/blank3")
            arr.Add(iconSize)

            arr.Add(strValue)
    End Select

    arr.Add("</td></table>")

    FormatHTML = arr.Value
    arr = Nothing

exit_function:
    Exit Function
EH:
    hsWritelog("xapmcs1Wire", "FormatHTML: ")

    Resume exit_function
End Function
'   ******************************************************************************************************
'  Module	:	uID - create a unique function to use in the UID section of a XAP message
'  Parameters:	sHex - Unit code to use ID we are using for this sensor
'  Action	:	Uses the existing SerialNumber from the xap.ini with the passed unit/instance code (UUUI:00)
'  Exit	:
'  Date	:	03-13-2011
'  Change history.
'  2011-03-18  replace 1wir type with user set serial number
'  2011-03-23  completely rewrote to use True 1-wire unique id (Instance code) as unit code part
'  2011-04-06  rewrote to save space and make easier to handle new 1-wire multichannel devices  UUUI:CC
'  ******************************************************************************************************
Public Function uID(ByRef sHex As String) As String
    ' only have the first 8 chars + 2 sensor identifiers (on/off, temperature, wind speed, )
    uID = Left(gXapUID, Len(gXapUID) - 2) & sHex
End Function
'   ******************************************************************************************************
'  Module	:	ToLongHex - Convert a unique number to a long form 1-wire serial number
'  Parameters:	iIndex - Unit index we are using to uniquely identify
'  Action	:	Converts the index to a four digit hex string
'   Date	:	July 18, 2005
'   Change history.
'   30-Mar-11    Created
'   ******************************************************************************************************
Public Function ToLongHex(ByRef iIndex As Integer) As String
    Dim iHi As Short
    Dim iLo As Short

    ' Builds four hex digits as high byte then low byte. For example, 300 gives "01" & "2C" =
    ' "012C", and 26 gives "00" & "1A".
    If iIndex > 255 Then
        iHi = Int(iIndex / 256)
        ToLongHex = ToHex(iHi)
        iLo = iIndex Mod 256
        ToLongHex = ToLongHex & ToHex(iLo)
    Else
        ToLongHex = "00"
        iLo = iIndex
        ToLongHex = ToLongHex & ToHex(iLo)
    End If

End Function
''' <summary>
''' A UID with no colon is split after its first two characters and given ":00". For example,
''' "AB1234" becomes "AB.1234:00". Characters after the sixth are dropped.
''' </summary>
Public Function NewUID(ByRef sUID As String) As String
    If InStr(sUID, ":") = 0 Then
       NewUID = Left(sUID, 2) & "." & Mid(sUID, 3, 4) & ":" & "00"
    Else
       NewUID = sUID
    End If
End Function
'   ******************************************************************************************************
'  Module	:	BSCTimer_Tick
'  Parameters:	sender -
'                eventarguments -
'  Action	:	Periodically send the BSC info for all sensors
'  Exit	:
'  Date	:	July 30, 2005
'  Change history.
'  02-Jan-06	Ver 1	Wrote
'   30-Mar-11   moved/created for XAP
'  ******************************************************************************************************
Private Sub BSCTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.Timers.ElapsedEventArgs) Handles BSCTimer.Elapsed

    On Error GoTo EH

    ' gSendBSCinfo is the number of timer ticks between broadcasts. For example, 5 sends on every
    ' fifth tick. Zero or a negative value turns the broadcast off.
    If gSendBSCinfo <= 0 Then    ' no BSC polling
        Exit Sub
    End If


    ' The counter runs down on each tick and is reloaded with gSendBSCinfo when it reaches zero.
    gSendBSCinfoCount -= 1

    If gSendBSCinfoCount <= 0 Then ' time for a trigger
        gSendBSCinfoCount = gSendBSCinfo
        ' Send polling plugin infomration back to xap BSC request
        ' Nothing follows the colon except ">", so every known channel is reported.
        BSCQuery("*.*.*:>")
    End If
    Exit Sub
EH:
    hsWritelog("xapmcs1Wire", "BSCTimer")
    ' Resume Next carries on after the failed statement, so a failure after the counter reset
    ' still leaves it reset.
    Resume Next
End Sub

#End Region
End Module
End Namespace
