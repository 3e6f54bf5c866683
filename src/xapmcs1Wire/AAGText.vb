Option Strict Off
Option Explicit On

Namespace xapmcs1Wire
''' <summary>
''' Turns message text into nibble writes for a character LCD driven through a DS2408. The address
''' and output bits are module-wide, so each public entry point sets them before sending.
''' </summary>
Friend Module AAGText
    '********************************************************************************
    '*   Description: AAGText is a software constructor that converts ASCII text to
    '*			the required serial string to transmit to the
    '*                         Hobby Boards Serial LCD
    '********************************************************************************

    Private Const bMapDescenders As Boolean = True

    Private address As String
    ''' <summary>
    ''' Only the top three bits (&amp;HE0) are merged into every nibble write, so text output never
    ''' changes those output bits.
    ''' </summary>
    Private iDiscreteOutput As Byte 'copy of the bit settings on the LCD

    Public Sub ClearDisplay(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter)
        On Error GoTo label_Error2
        If Adapter.beginExclusive(True) Then
            prep2display(Adapter)

            Adapter.endExclusive()
        End If
label_exit2:
        Exit Sub
label_Error2:
        hsWritelog("xapmcs1Wire", "ClearDisplay")
        Resume label_exit2
    End Sub

    Public Sub SendTextMessage(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef sMsg As String)
        On Error GoTo label_Error2
        Dim TotCnt As Short
        Dim Cnt As Short
        Dim LineCount As Short
        Dim Col As Short
        Dim Pos As Short       'cursor position: row * Col + column
        Dim b As Byte
        Dim sCh As String      'char

        prep2display(Adapter)

        ' Collapsing CrLf to Lf makes a Windows line break one newline rather than two line moves.
        Dim sMessage As String = Replace(sMsg, vbCrLf, vbLf)

        TotCnt = Len(sMessage)
        LineCount = 1

        Col = CShort(Val(gLCDCols))

        ' Wrapping uses the cursor position Pos, which counts the characters placed and which a
        ' newline moves to the start of the next row.
        For Cnt = 0 To TotCnt - 1
            sCh = Mid(sMessage, Cnt + 1, 1)
            If sCh = vbLf Or sCh = vbCr Then
                ' A newline jumps to the start of the row after the one the cursor is on. A newline
                ' on the fourth row sends nothing, and the text after it is dropped.
                If Pos < Col Then  'first line
                    Call send_char(Adapter, &HC0, False) '40
                    Pos = Col
                ElseIf Pos < (Col + Col) Then 'second line
                    ' With two rows or fewer, every later line start falls back to the second line
                    ' at &HC0.
                    If gLCDRows > 2 Then
                        Call send_char(Adapter, &H94, False) '20
                    Else
                        Call send_char(Adapter, &HC0, False)
                    End If
                    Pos = Col + Col
                ElseIf Pos < (Col * 3) Then 'third Line
                    If gLCDRows > 3 Then
                        Call send_char(Adapter, &HD4, False) '54
                    Else
                        Call send_char(Adapter, &HC0, False)
                    End If
                    Pos = Col * 3
                Else
                    Pos = Col * 4
                End If

            Else
                ' Automatic wrap when the position reaches exactly Col, 2*Col or 3*Col. With 20
                ' columns on four rows, position 20 goes to &HC0, 40 to &H94 and 60 to &HD4.
                If Pos = Col Then
                    Call send_char(Adapter, &HC0, False)
                ElseIf Pos = (Col + Col) Then
                    If gLCDRows > 2 Then
                        Call send_char(Adapter, &H94, False)
                    Else
                        Call send_char(Adapter, &HC0, False)
                    End If
                ElseIf Pos = (Col * 3) Then
                    If gLCDRows > 3 Then
                        Call send_char(Adapter, &HD4, False)
                    Else
                        Call send_char(Adapter, &HC0, False)
                    End If
                End If

                ' Characters beyond cols*rows are dropped but the loop keeps going. On 16x2,
                ' positions 32 and above are never written.
                If Pos < Val(gLCDCols) * Val(gLCDRows) Then
                    ' A code above 255 overflows the Byte, and the error handler then ends the
                    ' whole message.
                    b = Asc(sCh)
                    '...........................................................
                    'Descenders
                    '...........................................................

                    '------------------------------------------
                    'handle descending characters g j p q y
                    '  descending characters are positioned half way between lines
                    '  while we can't really draw them distinct from line below
                    ' we can map them into special characters
                    '         char  ASCII  Binary Char code   Map To
                    ' (g)      g      "103" = 01100111, = "&HE7"'e7
                    ' (j)      j      "106" = 01101010, = "&HEA"'ea
                    ' (p)      p      "112" = 01110000, = "&HF0"'f0
                    ' (q)      q      "113" = 01110001, = "&HF1"'f1
                    ' (y)      y      "121" = 01111001, = "&HF9"'f9
                    '-------------------------------------------
                    If bMapDescenders = True Then
                        ' Only lowercase letters are remapped, and only while bMapDescenders is
                        ' True.
                        If b = 103 Then   ' g = Ascii 103   requires 2- Special Chars
                            b = &HE7
                        ElseIf b = &H6A Then '  j = Ascii 106
                            b = &HEA
                        ElseIf b = &H70 Then '  p
                            b = &HF0
                        ElseIf b = &H71 Then  '   q
                            b = &HF1
                        ElseIf b = &H79 Then  '   y
                            b = &HF9
                        End If
                    End If
                    Call send2display(Adapter, b)

                End If
                Pos = Pos + 1
            End If
        Next Cnt

        '  Stop the write NULL does it

        Call send_char(Adapter, 0, False)

        Call send_byte(Adapter, 0)
label_exit2:
        Exit Sub
label_Error2:
        hsWritelog("xapmcs1Wire", "SendTextMessage")
        Resume label_exit2
    End Sub

    ''' <summary>
    ''' rs True marks the byte as character data rather than a command.
    ''' </summary>
    Private Sub send2display(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef b As Byte)

        Call send_char(Adapter, b, True)

    End Sub

    ''' <summary>
    ''' Every later Send_8_Bits relies on this command having been sent. It writes a value and its
    ''' complement and waits for &amp;HAA.
    ''' </summary>
    Private Sub set_Cmc(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter)
        'SEND PORT TO OUTPUT POLARITY REGISTER
        On Error GoTo label_Error2
        Call SetupDS2408(Adapter)

        PutByte(Adapter, &H5A)

label_exit2:
        Exit Sub
label_Error2:
        hsWritelog("xapmcs1Wire", "Set_CMC")
        Resume label_exit2
    End Sub
    Private Sub SetupDS2408(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter)


        '
        'write the polarity register
        '
        'Register Map(Hex)
        '0x88 Read PIO Registers
        '0x89 Read Activity Latch State
        '0x8A Read Activity Latch
        '0x8B Read Port Configuration
        '0x8C Read Conditional Search Channel Selection
        '0x8D Read and Reset Conditional Search Channel Selection
        '0x8E Write Port Configuration
        '0x8F Write Conditional Search Channel Selection
        '0x5A Channel Access Read*
        '0xF5 Channel Access Write
        '0xA5 Reset Activity Latches
        '*The read from Chnnel Access is only valid if the underlying
        '  device operates in 'Read back PIO state'=ON and
        '  'Extended Status information in Channel Access Command' = ON (refer to Chapter 5)

        On Error GoTo label_Error2
        With Adapter


            'SEND PORT TO OUTPUT POLARITY REGISTER
            Call .reset()
            If .isPresent(address) = False Then
                If DebugLog Then
                    Call hsWritelog("xapmcs1Wire", "SetCMC Device " + address + " not present to Write Register")
                End If
                GoTo label_exit2
            End If

            Call PutByte(Adapter, &HCC)  'Register address for write of output POLARITY register
            Call PutByte(Adapter, &H8D)  'send register address for write of output polarity register
            Call PutByte(Adapter, 0)  ' use address t setup Polarity
            Call PutByte(Adapter, &H4)  ' setup inverted for HB LCD 
            Call .reset()
            If .isPresent(address) = False Then
                Call hsWritelog("xapmcs1Wire", "SetupDS2408 Device " + address + " not present to Read Register")
                GoTo label_exit2
            End If

            Call PutByte(Adapter, &HF0)  'Register Address for read of output polarity register
            Call PutByte(Adapter, &H8D)  'send register address for read of output polarity register
            Call PutByte(Adapter, 0)  ' use address to setup Polarity

            ' A mismatch is only logged after a bus reset; setup still goes on.
            If GetByte(Adapter) <> &H84 Then
                Call .reset()
                Call hsWritelog("xapmcs1Wire", "SetupDS2408 expecting 84 and not received")

            End If
            '-----------------------------------------------
            'Setup Output Latch Register
            '0x5a  Channel Access Read( AAG specific and conditional)
            '0xF5 Channel Access Write
            '
            Call .reset()

            Call PutByte(Adapter, &HA5)
            Call .reset()


            If .isPresent(address) = False Then
                Call hsWritelog("xapmcs1Wire", "SetupDS2408 Device " + address + " not present to Setup for Output Latches")
                Exit Sub
            End If

        End With
label_exit2:
        Exit Sub
label_Error2:
        hsWritelog("xapmcs1Wire", "SetupDS2408")
        Resume label_exit2
    End Sub

    ''' <summary>
    ''' Packs a nibble (bits 0-3) and rs (bit 4) with the saved output bits. For b=&amp;H15 and
    ''' iDiscreteOutput=&amp;HA0, the plain layout gives &amp;HB5.
    ''' </summary>
    Private Function send_byte(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef b As Byte) As Byte

        'convert the byte with a high bit of the nibble at bit 7
        'the low bit of the nibble is at bit4
        Dim outgoing As Byte
        Dim hbData As Byte
        outgoing = (b And &H1F) Or (iDiscreteOutput And &HE0)

        'Handle HB and isB2 serial LCD
        If gLCDTypeIsHB Then
            ' HB layout: nibble to bits 4-7, rs to bit 3, output bits 5-7 down to bits 0-2. The
            ' same example gives &H50, then &H58, then &H5D.
            hbData = (outgoing And 15) * 16 And 240
            If (b And &H10) <> 0 Then
                hbData = hbData Or 8
            End If
            outgoing = (Int(iDiscreteOutput / 32) And 7) Or hbData
        End If

        Return Send_8_Bits(Adapter, outgoing)

    End Function

    ''' <summary>
    ''' Returns 0 if the write is not confirmed with &amp;HAA or an error occurs. Otherwise it
    ''' returns the byte read after the confirmation.
    ''' </summary>
    Private Function Send_8_Bits(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef b As Byte) As Byte
        On Error GoTo Label_Error
        Dim incoming As Byte
        Dim pioState As Byte
        incoming = b And &HFF

        PutByte(Adapter, incoming)
        ' The chip expects each value followed by its complement; &H3C is sent as &H3C then &HC3.
        PutByte(Adapter, CByte(incoming Xor &HFF))
        incoming = GetByte(Adapter)
        If incoming <> &HAA Then
            Call Adapter.reset()
            If DebugLog Then hsWritelog("xapmcs1Wire", "send_8-bits write error expecting 170 and received " & incoming)
            GoTo label_Exit
        End If

        pioState = GetByte(Adapter)
        If gLCDTypeIsHB Then
            ' Moves HB bits 0-2 back up to bits 5-7, so callers see output bits where
            ' iDiscreteOutput keeps them.
            Send_8_Bits = ((pioState And 7) * 32 And 224)
        Else   '   Original serial LCD
            Send_8_Bits = pioState
        End If
label_Exit:
        Exit Function
Label_Error:
        If DebugLog Then hsWritelog("xapmcs1Wire", "Send_8_Bits")
        Resume label_Exit
    End Function

    ''' <summary>
    ''' Character-LCD start-up in 4-bit mode. The three &amp;H3 and the &amp;H2 must go out as
    ''' single nibbles before any send_char, because full bytes only work once 4-bit mode is set.
    ''' </summary>
    Private Sub prep2display(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter)

        On Error GoTo label_Error2
        Call set_Cmc(Adapter)
        Call send_byte(Adapter, &H3) '/* Fn Set */
        '                        /*** a 4 millisecond delay ***/
        '     /* This following delay is not necessary if  */
        '     /* the board was left on (by itself).        */

        Threading.Thread.Sleep(4)    'this is a 4 milli_seconds wait

        Call send_byte(Adapter, &H3) '/* Fn Set */
        Call send_byte(Adapter, &H3) '/* Fn Set */
        Call send_byte(Adapter, &H2) '/* set to 4-bit interface */;
        '0010 1000 = 28
        '0000 1100=0C
        '0000 0001=01
        '0000 0110=06
        '1000 0000=80
        Call send_char(Adapter, &H28, False) '/* 4-line op. */;
        Call send_char(Adapter, &HC, False) ' /* Display On */;
        Call send_char(Adapter, &H1, False) '/* clear the display */;
        Call send_char(Adapter, &H6, False) '/* 2 byte write auto increment */;
        Call send_char(Adapter, &H80, False) '/* set cursor to char pos.  zero */;
label_exit2:
        Exit Sub
label_Error2:
        hsWritelog("xapmcs1Wire", "Prep2Display")
        Resume label_exit2

    End Sub
    ''' <summary>
    ''' Splits a byte into two nibble writes, high nibble first, with rs on both. &amp;H41 as data
    ''' becomes &amp;H14 then &amp;H11.
    ''' </summary>
    Private Sub send_char(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef b As Byte, ByRef rs As Boolean)
        On Error GoTo label_Error2
        Dim Disp_low As Byte
        Disp_low = (Int(b / 16) And 15)
        If rs Then
            Disp_low = Disp_low Or 16
        End If
        Call send_byte(Adapter, Disp_low)

        '/* Set pio low as low nybble of character to write and rs */
        '/* then write pio bit 6 low and then pio bit 6 high        */

        Disp_low = b And 15
        If rs Then
            Disp_low = Disp_low Or 16
        End If
        Call send_byte(Adapter, Disp_low)
label_exit2:
        Exit Sub
label_Error2:
        hsWritelog("xapmcs1Wire", "SendChar")
        Resume label_exit2
    End Sub

    ''' <summary>
    ''' iBit outside 0-255 fails CByte, and the handler logs it with nothing sent.
    ''' </summary>
    Public Sub SendDS2408String(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef DS2408Address As String, ByRef sText As String, ByRef iBit As Short)
        On Error GoTo label_Error2
        Dim bResult As Boolean

        address = DS2408Address
        iDiscreteOutput = CByte(iBit)  ' copy of the bit patterns

        With Adapter
            Call .reset()

            ' Speed 0 is regular speed in the OneWire API.
            Call .setSpeed(0)

            ' If select fails, nothing is shown and nothing is logged.
            bResult = .select(address)
            If bResult = True Then

                Call SendTextMessage(Adapter, sText)

            End If
        End With

label_exit2:
        Exit Sub
label_Error2:
        hsWritelog("xapmcs1Wire", "SendDS2408String")
        Resume label_exit2
    End Sub

    ''' <summary>
    ''' There is no error handler here, so adapter exceptions reach the caller. HB results are
    ''' shifted the same way as in Send_8_Bits.
    ''' </summary>
    Public Function GetDS2408(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef DS2408Address As String) As Short

        Dim BytesInput As Byte   'comes from chip
        Dim GetIt As Byte  'returns to caller

        address = DS2408Address

        SetupDS2408(Adapter)

        Call PutByte(Adapter, &HF5)
        BytesInput = GetByte(Adapter)

        If gLCDTypeIsHB Then
            GetIt = (BytesInput And 7) * 32 And 224
        Else
            GetIt = BytesInput
        End If

        GetDS2408 = GetIt

    End Function

    ''' <summary>
    ''' Returns 0 when select fails or an error occurs.
    ''' </summary>
    Public Function SetDS2408(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef DS2408Address As String, ByRef iByte As Byte, ByRef bText As Boolean) As Short
        On Error GoTo label_Error2
        Dim bResult As Boolean
        Dim myInt As Short
        Dim Result As Short
        myInt = 0

        address = DS2408Address

        StatusASP.ShowTime("SetDS2408 " + DS2408Address + " Bits= " + CStr(iByte))


        With Adapter
            Call .reset()

            Call .setSpeed(0)

            bResult = .select(address)

            If bResult = True Then

                Call set_Cmc(Adapter)
                If bText Then
                    ' iByte is stored first, so send_byte writes all eight bits of it unchanged.
                    ' The False branch sends the raw byte and leaves iDiscreteOutput as it was.
                    iDiscreteOutput = iByte
                    Result = send_byte(Adapter, iByte)
                Else
                    Result = Send_8_Bits(Adapter, iByte)
                End If
                myInt = Result

            End If
        End With
label_exit2:
        SetDS2408 = myInt
        Exit Function
label_Error2:
        hsWritelog("xapmcs1Wire", "SetDS2408")
        Resume label_exit2
    End Function

    Private Function GetByte(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter) As Byte
        'get a byte from a connected DS2408
        Return Adapter.getByte()

    End Function
    Private Sub PutByte(ByRef Adapter As com.dalsemi.onewire.adapter.DSPortAdapter, ByRef b As Byte)
        'put a byte out to a connected DS2408
        Adapter.putByte(CInt(b))


    End Sub
End Module
End Namespace
