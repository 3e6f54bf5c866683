' Stand-in for the 1-Wire API for .NET and for the 1-Wire devices, written for this project: the
' byte and bit traffic of the simulated devices. Traffic goes to the device last selected
' (DSPortAdapter.select or isPresent); reset() ends the command under way but keeps the selection.
' Only the sequences the program sends are answered:
'   DS2408 (29): CC TA1 TA2 data.. writes registers 8B-8D; F0 TA1 TA2 reads registers 88-8D
'     (8D reads back with bit 7 set when powered, e.g. 04 -> 84); 5A then pairs byte, complement
'     -> AA, byte (the byte becomes the output latch, and with lcd=aag|hb it drives the LCD);
'     F5 -> the PIO levels; C3 clears the activity latches.
'   HB hub (EF): 21 b sets (b has 10 set) or clears the channel bits b&0F (one channel only in
'     single-channel mode, config bit 02); 22 -> active bits; 23 -> shorted bits; 60 b -> config;
'     61 -> config; 11 -> version low, high; 12 -> type.
'   DS2890 (2C): 55 c -> c, then 96 -> 0 stores the control byte; 0F p -> p, then 96 -> 0 stores
'     the wiper. Any other command byte makes it ignore the bus until the next reset or select.
'   DS2406 (12): F5 c1 c2 -> info byte starts a channel access; on a bus with an AAG barometer
'     (a DS2406 line with keys w1..w4, d1, d2) c1=8C sends bits to its pressure sensor, EC reads
'     the sensor's 16-bit word and C8 reports the end of conversion (see SimBaro).
Imports System.Collections.Generic
Imports System.Text

Namespace OneWireSim

    Friend Module SimProtocol

        Public Sub SelectDevice(ByVal port As SimPort, ByVal d As SimDevice)
            port.Current = d
            ResetCommand(d)
        End Sub

        Public Sub ResetCommand(ByVal d As SimDevice)
            If d Is Nothing Then Return
            d.Mode = ""
            d.Args.Clear()
            d.Replies.Clear()
        End Sub

        Public Sub PutByte(ByVal port As SimPort, ByVal b As Integer)
            Dim d As SimDevice = port.Current
            If d Is Nothing OrElse Not SimBus.IsVisible(d) Then Return
            b = b And &HFF
            Select Case d.Family
                Case &H29 : DS2408Byte(d, b)
                Case &HEF : HubByte(d, b)
                Case &H2C : DS2890Byte(d, b)
                Case &H12 : DS2406Byte(port, d, b)
            End Select
        End Sub

        Public Function GetByte(ByVal port As SimPort) As Integer
            Dim d As SimDevice = port.Current
            If d Is Nothing OrElse Not SimBus.IsVisible(d) Then Return &HFF
            If d.Replies.Count > 0 Then Return d.Replies.Dequeue()
            If d.Family = &H29 Then
                If d.Mode = "F0" AndAlso d.Args.Count >= 2 Then
                    Dim v As Integer = DS2408Register(d, d.RegAddress)
                    d.RegAddress += 1
                    Return v
                ElseIf d.Mode = "F5" Then
                    Return CInt(d.PeekNumber("level", 0)) And &HFF
                End If
            End If
            Return &HFF
        End Function

        Public Sub PutBit(ByVal port As SimPort, ByVal bit As Boolean)
            Dim d As SimDevice = port.Current
            If d Is Nothing OrElse d.Family <> &H12 OrElse d.Mode <> "access" OrElse Not SimBus.IsVisible(d) Then Return
            port.Baro.PutBit(bit)
        End Sub

        Public Function GetBit(ByVal port As SimPort) As Boolean
            Dim d As SimDevice = port.Current
            If d Is Nothing OrElse d.Family <> &H12 OrElse d.Mode <> "access" OrElse Not SimBus.IsVisible(d) Then Return True
            Return port.Baro.GetBit()
        End Function

        ' ---- DS2408 ----

        Private Sub DS2408Byte(ByVal d As SimDevice, ByVal b As Integer)
            Select Case d.Mode
                Case ""
                    Select Case b
                        Case &HCC, &HF0, &H5A, &HF5
                            d.Mode = Hex(b)
                            d.Args.Clear()
                        Case &HC3
                            d.SetValue("activity", "0")
                            d.Replies.Enqueue(&HAA)
                    End Select
                Case "CC"
                    d.Args.Add(b)
                    If d.Args.Count = 2 Then
                        d.RegAddress = d.Args(0) Or (d.Args(1) << 8)
                    ElseIf d.Args.Count > 2 Then
                        Select Case d.RegAddress
                            Case &H8B : d.SetNumber("mask", b)
                            Case &H8C : d.SetNumber("polarity", b)
                            Case &H8D : d.SetNumber("control", b)
                        End Select
                        d.RegAddress += 1
                    End If
                Case "F0"
                    d.Args.Add(b)
                    If d.Args.Count = 2 Then d.RegAddress = d.Args(0) Or (d.Args(1) << 8)
                Case "5A"
                    d.Args.Add(b)
                    If d.Args.Count = 2 Then
                        Dim value As Integer = d.Args(0)
                        d.Args.Clear()
                        If (value Xor &HFF) <> b Then
                            d.Replies.Enqueue(&HFF)
                            d.Replies.Enqueue(&HFF)
                        Else
                            d.SetNumber("latch", value)
                            If d.Lcd IsNot Nothing Then d.Lcd.Write(value)
                            d.Replies.Enqueue(&HAA)
                            d.Replies.Enqueue(value)
                        End If
                    End If
            End Select
        End Sub

        Private Function DS2408Register(ByVal d As SimDevice, ByVal address As Integer) As Integer
            Select Case address
                Case &H88 : Return CInt(d.PeekNumber("level", 0)) And &HFF
                Case &H89 : Return CInt(d.PeekNumber("latch", 255)) And &HFF
                Case &H8A : Return CInt(d.PeekNumber("activity", 0)) And &HFF
                Case &H8B : Return CInt(d.PeekNumber("mask", 0)) And &HFF
                Case &H8C : Return CInt(d.PeekNumber("polarity", 0)) And &HFF
                Case &H8D
                    Dim v As Integer = CInt(d.PeekNumber("control", 0)) And &H7F
                    If d.PeekNumber("power", 1) <> 0 Then v = v Or &H80
                    Return v
            End Select
            Return &HFF
        End Function

        ' ---- HB hub (EF) ----

        Private Sub HubByte(ByVal d As SimDevice, ByVal b As Integer)
            Select Case d.Mode
                Case ""
                    Select Case b
                        Case &H21, &H60 : d.Mode = Hex(b)
                        Case &H22 : d.Replies.Enqueue(CInt(d.PeekNumber("active", 0)) And &HFF)
                        Case &H23 : d.Replies.Enqueue(CInt(d.PeekNumber("shorted", 0)) And &HFF)
                        Case &H61 : d.Replies.Enqueue(CInt(d.PeekNumber("config", 0)) And &HFF)
                        Case &H11
                            Dim v As Integer = CInt(d.PeekNumber("version", &H201))
                            d.Replies.Enqueue(v And &HFF)
                            d.Replies.Enqueue((v >> 8) And &HFF)
                        Case &H12 : d.Replies.Enqueue(CInt(d.PeekNumber("type", 5)) And &HFF)
                    End Select
                Case "21"
                    Dim channels As Integer = b And &HF
                    Dim active As Integer = CInt(d.PeekNumber("active", 0))
                    If (b And &H10) <> 0 Then
                        If (CInt(d.PeekNumber("config", 0)) And 2) <> 0 Then
                            active = channels And -channels ' single-channel mode: the lowest one only
                        Else
                            active = active Or channels
                        End If
                    Else
                        active = active And Not channels
                    End If
                    d.SetNumber("active", active)
                    d.Mode = ""
                Case "60"
                    d.SetNumber("config", b)
                    d.Mode = ""
            End Select
        End Sub

        ' ---- DS2890 ----

        Private Sub DS2890Byte(ByVal d As SimDevice, ByVal b As Integer)
            Select Case d.Mode
                Case ""
                    If b = &H55 OrElse b = &HF Then d.Mode = Hex(b) Else d.Mode = "idle"
                Case "55", "F"
                    d.Args.Clear()
                    d.Args.Add(b)
                    d.Replies.Enqueue(b)
                    d.Mode = "release" & d.Mode
                Case "release55", "releaseF"
                    If b = &H96 Then
                        d.SetNumber(If(d.Mode = "release55", "control", "wiper"), d.Args(0))
                        d.Replies.Enqueue(0)
                    Else
                        d.Replies.Enqueue(&HFF)
                    End If
                    d.Mode = ""
            End Select
        End Sub

        ' ---- DS2406 channel access (AAG barometer) ----

        Private Sub DS2406Byte(ByVal port As SimPort, ByVal d As SimDevice, ByVal b As Integer)
            Select Case d.Mode
                Case ""
                    If b = &HF5 Then d.Mode = "cc1" : d.Args.Clear()
                Case "cc1"
                    d.Args.Add(b)
                    d.Mode = "cc2"
                Case "cc2"
                    d.Args.Add(b)
                    d.Mode = "access"
                    port.Baro.StartSession(port, d.Args(0))
                    d.Replies.Enqueue(CInt(d.PeekNumber("level", 0)) And 3)
            End Select
        End Sub

    End Module

    ''' <summary>
    ''' The pressure sensor of an AAG barometer, behind its two DS2406. Its raw data are the keys
    ''' w1, w2, w3, w4 (calibration words) and d1, d2 (pressure and temperature counts) of the
    ''' first DS2406 line of the port that has a d1 key. A write session (channel control 8C)
    ''' takes six bus bits per command bit, the second of each six being the data bit; the command
    ''' is decoded when the next session starts: 1010101010101010... resets, 111010101000 /
    ''' 111010110000 / 111011001000 / 111011010000 select w1 / w2 / w3 / w4, 11110100000 / 11110010000
    ''' select d1 / d2 (each read of d1 or d2 advances it). A read session (EC) returns the
    ''' selected word, most significant bit first, each bit for eight getBit calls; a pulse session
    ''' (C8) reports the conversion finished (getBit False).
    ''' </summary>
    Friend Class SimBaro
        Private session As Integer
        Private ReadOnly written As New StringBuilder
        Private putCount As Integer
        Private getCount As Integer
        Private word As Integer

        Public Sub StartSession(ByVal port As SimPort, ByVal control As Integer)
            If session = &H8C Then Decode(port)
            session = control
            written.Clear()
            putCount = 0
            getCount = 0
        End Sub

        Public Sub PutBit(ByVal bit As Boolean)
            If session <> &H8C Then Return
            If putCount Mod 6 = 1 Then written.Append(If(bit, "1", "0"))
            putCount += 1
        End Sub

        Public Function GetBit() As Boolean
            If session = &HC8 Then Return False
            If session <> &HEC Then Return True
            Dim index As Integer = getCount \ 8
            getCount += 1
            If index > 15 Then Return False
            Return ((word >> (15 - index)) And 1) <> 0
        End Function

        Private Sub Decode(ByVal port As SimPort)
            Dim sensor As SimDevice = Nothing
            For Each d As SimDevice In port.Devices
                If d.Family = &H12 AndAlso d.Values.ContainsKey("d1") Then sensor = d : Exit For
            Next
            If sensor Is Nothing Then Return
            Dim cmd As String = written.ToString()
            If cmd.StartsWith("1010101010101010") Then
                word = 0
            ElseIf cmd.StartsWith("111010101000") Then
                word = CInt(sensor.PeekNumber("w1", 0))
            ElseIf cmd.StartsWith("111010110000") Then
                word = CInt(sensor.PeekNumber("w2", 0))
            ElseIf cmd.StartsWith("111011001000") Then
                word = CInt(sensor.PeekNumber("w3", 0))
            ElseIf cmd.StartsWith("111011010000") Then
                word = CInt(sensor.PeekNumber("w4", 0))
            ElseIf cmd.StartsWith("11110100000") Then
                word = CInt(sensor.ReadNumber("d1", 0))
            ElseIf cmd.StartsWith("11110010000") Then
                word = CInt(sensor.ReadNumber("d2", 0))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A character LCD (HD44780 kind, 4-bit bus) on a DS2408 with key lcd=aag or lcd=hb. Each
    ''' byte written to the DS2408 is one nibble write: lcd=aag takes the nibble from bits 0-3 and
    ''' RS from bit 4, lcd=hb the nibble from bits 4-7 and RS from bit 3. It starts in 8-bit mode
    ''' (function set 3x / 2 switches to 4-bit). Instructions used: 01 clear, 02/03 home, 80+a
    ''' cursor to a, 2x/3x function set; data writes put a character at the cursor. The text is
    ''' kept in the device keys lcd1..lcd4 (rows at addresses 00, 40, 14, 54, 20 characters,
    ''' trailing blanks cut).
    ''' </summary>
    Friend Class SimLcd
        Private ReadOnly device As SimDevice
        Private ReadOnly ddram(127) As Char
        Private address As Integer
        Private eightBit As Boolean = True
        Private high As Integer = -1

        Public Sub New(ByVal d As SimDevice)
            device = d
            For i As Integer = 0 To 127 : ddram(i) = " "c : Next
        End Sub

        Public Sub Write(ByVal value As Integer)
            Dim nibble As Integer
            Dim rs As Boolean
            If String.Equals(device.Peek("lcd", "aag"), "hb", StringComparison.OrdinalIgnoreCase) Then
                nibble = (value >> 4) And &HF
                rs = (value And 8) <> 0
            Else
                nibble = value And &HF
                rs = (value And &H10) <> 0
            End If
            If eightBit Then
                If Not rs Then Instruction(nibble << 4)
            ElseIf high < 0 Then
                high = nibble
            Else
                Dim b As Integer = (high << 4) Or nibble
                high = -1
                If rs Then
                    ddram(address) = Glyph(b)
                    address = (address + 1) And &H7F
                Else
                    Instruction(b)
                End If
            End If
            Render()
        End Sub

        Private Sub Instruction(ByVal b As Integer)
            If (b And &H80) <> 0 Then
                address = b And &H7F
            ElseIf (b And &HE0) = &H20 Then
                eightBit = (b And &H10) <> 0
                high = -1
            ElseIf (b And &HFE) = 2 Then
                address = 0
            ElseIf b = 1 Then
                For i As Integer = 0 To 127 : ddram(i) = " "c : Next
                address = 0
            End If
        End Sub

        ''' <summary>The display's own glyphs for the descender codes the program sends.</summary>
        Private Shared Function Glyph(ByVal b As Integer) As Char
            Select Case b
                Case &HE7 : Return "g"c
                Case &HEA : Return "j"c
                Case &HF0 : Return "p"c
                Case &HF1 : Return "q"c
                Case &HF9 : Return "y"c
            End Select
            Return ChrW(b)
        End Function

        Private Sub Render()
            Dim starts() As Integer = {&H0, &H40, &H14, &H54}
            For row As Integer = 0 To 3
                device.SetValue("lcd" & (row + 1), New String(ddram, starts(row), 20).TrimEnd())
            Next
        End Sub
    End Class

End Namespace
