' Reads, registers and reports 1-Wire devices found on an adapter port, keeping each device in the
' shared SensorDictionary keyed by its address string. Each device handler adds an unknown address
' through AddSensor and then updates the stored Sensor. The hub handlers also record the hub in
' the port's HubDictionary, clear gFlatTopology and rebuild that port's hub array. The presence
' handlers compare the current presence with the stored Present flag and only reformat the device
' when it changes. Progress text builds up in the shared sFeedback string, and errors are logged
' before the routine exits.
Option Strict Off
Option Explicit On

Imports System.io.Ports
Imports Microsoft.Win32.SafeHandles
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Imports com.dalsemi.onewire.adapter


Namespace xapmcs1Wire
Partial Module CommPort

    ''' <summary>
    ''' Packs the eight channel levels found in state into one byte, bit 7 first: with only channels
    ''' 7 and 0 high, D becomes 10000001, which is 129 and shows as 81. The result is built from the
    ''' state passed in, not from the readDevice call that follows, and an error returns -1.
    ''' </summary>
    Public Function DS2408Hex(ByRef oSensor As Sensor, ByRef state() As SByte) As Short

10:     On Error GoTo Err_Handler

        Dim D As Short

20:     With oSensor
30:         Dim DS2408 As com.dalsemi.onewire.container.OneWireContainer29 = .OWC

40:         sFeedback = sFeedback & " Bits="
50:         D = 0
            ' Each pass doubles D (a left shift) before adding the next bit, so after eight passes
            ' D stays within 0 to 255.
            Dim I As Short
60:         For I = 7 To 0 Step -1
70:             D = CShort(D + D)
80:             If DS2408.getLevel(I, state) Then
90:                 D = CShort(D + 1)
100:            End If
110:        Next

120:        DS2408.clearActivity()
130:        DS2408.readDevice()
140:        sFeedback = sFeedback & ToHex(D)

150:    End With

Exit_Here:

160:    OWC = Nothing

170:    DS2408Hex = D

180:    Exit Function

Err_Handler:
190:    ShowTime(" DS2408Hex")

220:    D = -1
230:    Resume Exit_Here

    End Function


    ''' <summary>
    ''' Registers a hub whose three function slots (Dig_Input, Input and Digital) all report as Hub;
    ''' a hub already known only has its port reassigned.
    ''' </summary>
    Public Function HB_Hub4(ByVal Adapter As DSPortAdapter, ByVal address As String, ByVal sPort As String) As Boolean
10:     On Error GoTo Err_Handler

20:     HB_Hub4 = False

30:     If Not (SensorDictionary.ContainsKey(address)) Then
40:         AddSensor(Adapter.getDeviceContainer(address), address, DeviceTypes.Hub, sPort)
50:         SensorDictionary.Item(address).FunctionType(DeviceFunctions.Dig_Input) = DeviceTypes.Hub
51:         SensorDictionary.Item(address).FunctionType(DeviceFunctions.Input) = DeviceTypes.Hub
52:         SensorDictionary.Item(address).FunctionType(DeviceFunctions.Digital) = DeviceTypes.Hub

        Else
            SensorDictionary.Item(address).Port = sPort
60:     End If
        ' Runs for new and known hubs alike, so every call leaves a trace.
        ShowTime("HB_Hub4 " & address & ", Port=" & sPort)

        ' A port that is not in AdapterDictionary raises an error here, and Err_Handler logs it.
        With AdapterDictionary.Item(sPort)
            ShowTime("HB_Hub4 DictionaryCount=" & .HubDictionary.Count)

70:         If Not .HubDictionary.ContainsKey(address) Then
80:             .HubDictionary.Add(address, sPort)
                ' Only a newly seen hub clears gFlatTopology and triggers BuildHubArray, so
                ' repeated calls for the same hub do not rebuild the array.
                gFlatTopology = False
                .BuildHubArray()
90:         End If
        End With

Exit_Here:

100:    Exit Function

Err_Handler:
        ' Erl returns the numbered label where the fault happened, so the text reads as the
        ' description followed by, for example, "at 70".
        Dim sText As String
120:    sText = Err.Description & " at " & Erl()
130:    FormatError(address, sText)

140:    ShowTime(" HB_Hub4(2): ")

170:    Resume Exit_Here

    End Function

    ''' <summary>
    ''' Works like HB_Hub4 except that only the Dig_Input function slot is marked as Hub.
    ''' </summary>
    Public Function DS2409(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String) As Boolean
10:     On Error GoTo Err_Handler

20:     DS2409 = False


30:     If Not (SensorDictionary.ContainsKey(address)) Then
40:         AddSensor(Adapter.getDeviceContainer(address), address, DeviceTypes.Hub, sPort)
50:         SensorDictionary.Item(address).FunctionType(DeviceFunctions.Dig_Input) = DeviceTypes.Hub
        Else
            SensorDictionary.Item(address).Port = sPort
60:     End If

        ShowTime("DS2409 " & address & ", Port=" & sPort)

        With AdapterDictionary.Item(sPort)
            ShowTime("DS2409 DictionaryCount=" & .HubDictionary.Count)
70:         If Not .HubDictionary.ContainsKey(address) Then
80:             .HubDictionary.Add(address, sPort)
                gFlatTopology = False
                .BuildHubArray()
90:         End If
        End With

Exit_Here:

100:    Exit Function

Err_Handler:
        Dim sText As String
120:    sText = Err.Description & " at " & Erl()
130:    FormatError(address, sText)

140:    ShowTime(" DS2409(2): ")

170:    Resume Exit_Here

    End Function

    ''' <summary>
    ''' Handles device types with no specific reader by marking them present and sending an xAP
    ''' input.state ON message, but only when a port name is given.
    ''' </summary>
    Private Sub DSOther(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String)

10:     On Error GoTo Err_Handler
        Dim oSensor As Sensor

20:     If Not (SensorDictionary.ContainsKey(address)) Then
30:         AddSensor(Adapter.getDeviceContainer(address), address, DeviceTypes.Other, sPort)
40:     End If

50:     oSensor = SensorDictionary.Item(address)

60:     With oSensor
70:         If .HubChannel < 0 Then
            Else
80:             .HubChannel = gHubChannel
90:         End If
100:        .HubDevice = gHubDevice

110:        .Present = True

120:        FormatAnalog(oSensor, 0, .Index * 8, "")

130:        If sPort <> "" Then

140:            hs.SendXap("", "xAPBSC.info", "input.state", "State" & Chr(1) & "ON", "xapmcs1Wire_" & oSensor(0) & "." & .serialNumber & "." & Replace(DeviceTypeName(DeviceTypes.Other), " ", ""), uID(ToLongHex(.Index * 8)))
150:        End If


160:    End With

' An error anywhere in the routine resumes here, so the sensor reference is released on both
' paths.
Exit_Here:

170:    oSensor = Nothing
180:    Exit Sub

Err_Handler:
190:    hsWritelog("xapmcs1Wire_Debug", " DSOther")
200:    Resume Exit_Here
    End Sub

    ''' <summary>
    ''' Tracks presence for this device type, fetching a fresh container on every call and storing
    ''' it on the sensor as .OWC.
    ''' </summary>
    Private Sub DS1982(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String)

10:     On Error GoTo Err_Handler
        Dim oSensor As Sensor
        Dim OWC As com.dalsemi.onewire.container.OneWireContainer

        Dim oDS1982 As com.dalsemi.onewire.container.OneWireContainer09

20:     If Not (SensorDictionary.ContainsKey(address)) Then
30:         OWC = Adapter.getDeviceContainer(address)
            AddSensor(OWC, address, DeviceTypes.Switch, sPort)
40:     End If

50:     oSensor = SensorDictionary.Item(address)
60:     With oSensor

            'Retrieve chip containers
70:         On Error Resume Next

80:         If .HubChannel < 0 Then
            Else
90:             .HubChannel = gHubChannel
100:        End If
110:        .HubDevice = gHubDevice

120:        OWC = Adapter.getDeviceContainer(address)
130:        .OWC = OWC

            ' Assigning the generic container to the typed variable relies on Option Strict Off; a
            ' failed conversion is absorbed by Resume Next and shows up in the Err.Number check
            ' below.
            oDS1982 = OWC

            'Read the device ID
            Dim Present As Boolean
140:        Present = oDS1982.isPresent

            '/* Check Errors */
150:        If (Err.Number <> 0) Or Not Present Then
160:            If .Present Then
170:                .IsOn(0) = False
180:                .Value(0) = "0"
190:                .Present = False
200:                FormatDiscrete(oSensor, 0, .Index * 8, "")
210:            End If
220:            sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
230:            Err.Clear()
240:        Else
250:            If Not (.Present) Then
260:                .IsOn(0) = True
270:                .Value(0) = "1"
280:                .Present = Present
290:                FormatDiscrete(oSensor, 0, .Index * 8, "")

300:            End If
310:            sFeedback = sFeedback & " Present"
320:        End If
330:    End With

340:    oSensor = Nothing
        OWC = Nothing
        oDS1982 = Nothing
' An error raised before Resume Next takes effect (labels 10 to 60) resumes here, skipping the
' reference releases above.
Exit_Here:
350:    Exit Sub

Err_Handler:
360:    hsWritelog("xapmcs1Wire_Debug", "DS1892")
370:    Resume Exit_Here

    End Sub

    ''' <summary>
    ''' Same flow as DS1982 for this container type. A negative HubChannel is left as it is, while
    ''' any other value is replaced by gHubChannel. IsOn, Value and FormatDiscrete change only when
    ''' presence flips, for example present to absent writes "0" once; a steady state only appends
    ''' to sFeedback.
    ''' </summary>
    Private Sub DS1990A(ByRef Adapter As DSPortAdapter, ByRef address As String, ByRef sPort As String)

10:     On Error GoTo Err_Handler
        Dim oSensor As Sensor
        Dim OWC As com.dalsemi.onewire.container.OneWireContainer

        Dim oDS1990A As com.dalsemi.onewire.container.OneWireContainer01

20:     If Not (SensorDictionary.ContainsKey(address)) Then
30:         OWC = Adapter.getDeviceContainer(address)
            AddSensor(OWC, address, DeviceTypes.Switch, sPort)
40:     End If

50:     oSensor = SensorDictionary.Item(address)
60:     With oSensor

            'Retrieve chip containers
70:         On Error Resume Next

80:         If .HubChannel < 0 Then
            Else
90:             .HubChannel = gHubChannel
100:        End If
110:        .HubDevice = gHubDevice

120:        OWC = Adapter.getDeviceContainer(address)
130:        .OWC = OWC

            ' Under Resume Next, a failure in getDeviceContainer, this conversion or isPresent
            ' leaves the local Present at False, so the device is handled as absent and
            ' Err.Description is appended to sFeedback.
            oDS1990A = OWC

            'Read the device ID
            Dim Present As Boolean
140:        Present = oDS1990A.isPresent

            '/* Check Errors */
150:        If (Err.Number <> 0) Or Not Present Then
160:            If .Present Then
170:                .IsOn(0) = False
180:                .Value(0) = "0"
190:                .Present = False
200:                FormatDiscrete(oSensor, 0, .Index * 8, "")
210:            End If
220:            sFeedback = sFeedback & " " & address & " Not Present / " & Err.Description
230:            Err.Clear()
240:        Else
250:            If Not (.Present) Then
260:                .IsOn(0) = True
270:                .Value(0) = "1"
280:                .Present = Present
290:                FormatDiscrete(oSensor, 0, .Index * 8, "")
300:            End If
310:            sFeedback = sFeedback & " Present"
320:        End If
330:    End With

340:    oSensor = Nothing
        OWC = Nothing
        oDS1990A = Nothing
Exit_Here:
350:    Exit Sub

Err_Handler:
360:    hsWritelog("xapmcs1Wire_Debug", "DS1990A")
370:    Resume Exit_Here
    End Sub


    ''' <summary>
    ''' Dumps every memory bank of a container as hex lines, numbering banks from 1 and pages from
    ''' 00. A page longer than 16 bytes is split in half: a 32-byte page gives readLen 16, with
    ''' PageA showing bytes 0 to 15 and PageB bytes 16 to 31. Banks that have extra info add an
    ''' Extra line after each page.
    ''' </summary>
    Public Function GetMemory(ByRef OWC As Object) As String
        Dim str As String
        ' readLen is a Short, so the halved page length is rounded by CShort.
        Dim readLen, i As Short
        Dim bank As Short


        ' Passed as the second readPage argument: False for a bank's first page and True for the
        ' rest of that bank.
        Dim bValid As Boolean
        Dim memBanks As Object
        Dim currentBank As Object
        ' These are declared as Object and re-created for each bank, sized from that bank's page
        ' length and extra-info length.
        Dim pageBuf, extraBuf As Object

10:     On Error GoTo ErrorHandler

20:     bank = 0
30:     str = ""

40:     memBanks = OWC.getMemoryBanks()

50:     pageBuf = CSByte(0)
60:     extraBuf = CSByte(0)

70:     Do While memBanks.hasMoreElements()
80:         bank = bank + 1

            '    // grab the next memory bank
90:         currentBank = memBanks.nextElement()

            '// set the buffers to the correct size
100:        pageBuf = New SByte(currentBank.getPageLength() - 1) {}
110:        extraBuf = New SByte(currentBank.getExtraInfoLength() - 1) {}

            '    // read current bank
120:        bValid = False
130:        For i = 0 To currentBank.getNumberPages() - 1
                '        // this memory bank has EPROM status bytes address it
140:            If currentBank.haveExtraInfo() Then
150:                currentBank.readPage(i, bValid, pageBuf, 0, extraBuf)
                Else
                    '          // read page without extra information
170:                currentBank.readPage(i, bValid, pageBuf, 0)
180:            End If

                '// print out the dump


190:            If currentBank.getPageLength() > 16 Then
200:                readLen = CShort(currentBank.getPageLength() / 2)

210:                str = str & vbCrLf & "Bank " & CStr(bank) & " PageA " & VB6.Format(i, "00") & ": " & ToHexStr(pageBuf, 0, readLen)
220:                str = str & vbCrLf & "Bank " & CStr(bank) & " PageB          " & ToHexStr(pageBuf, readLen, currentBank.getPageLength() - readLen)
                Else
240:                str = str & vbCrLf & "Bank " & CStr(bank) & " Page " & VB6.Format(i, "00") & ": " & ToHexStr(pageBuf, 0, currentBank.getPageLength())
250:            End If


260:            If currentBank.haveExtraInfo() Then
270:                str = str & vbCrLf & "Bank " & CStr(bank) & "           Extra: " & ToHexStr(extraBuf, 0, currentBank.getExtraInfoLength())
280:            End If

290:            bValid = True
300:        Next
310:    Loop

' Reached after an error as well, so a failed read returns the lines built up to that point rather
' than an empty string.
ExitNow:
320:    GetMemory = str
        '  // free allocated resources
330:    memBanks = Nothing
340:    pageBuf = Nothing
350:    extraBuf = Nothing
360:    currentBank = Nothing

370:    Exit Function

ErrorHandler:
380:    hsWritelog("xapmcs1Wire_Debug", " GetMemory: ")
390:    Resume ExitNow
    End Function


    ''' <summary>
    ''' Writes two hex digits per byte. The &amp;HFF mask maps signed bytes to 0 to 255, so -1
    ''' becomes FF and 10 becomes 0A. A length of 0 returns an empty string. Errors from reading buf
    ''' reach the caller.
    ''' </summary>
    Public Function ToHexStr(ByRef buf As Object, ByVal offset As Short, ByVal length As Short) As String

        ' Reads buf(offset) through buf(offset + length - 1); for example, offset 16 with length
        ' 16 covers indices 16 to 31.
        Dim i As Short

10:     ToHexStr = ""

20:     For i = 0 To length - 1

30:         If (buf(i + offset) And &HFF) < &H10 Then
40:             ToHexStr = ToHexStr & "0"
50:         End If

60:         ToHexStr = ToHexStr & Hex(buf(i + offset) And &HFF)
70:     Next i

Exit_Here:
80:     Exit Function

Err_Handler:
100:    hsWritelog("xapmcs1Wire_Debug", "To Hex: " & CStr(offset) & "," & CStr(length))
110:    Resume Exit_Here
    End Function

End Module
End Namespace
