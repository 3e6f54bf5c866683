' Reads pressure and temperature from a serial barometric sensor by driving its lines bit by bit
' through two DS2406 switch devices on a 1-Wire bus. BaroInit must run first: it tells the two
' devices apart by which one reports power supplied and gives them the write and read roles.
' readBarometerAAG is the entry point. It reads the six calibration constants once. On each call
' it then sends reset and conversion commands bit by bit, waits for end of conversion, reads
' 16-bit results and converts them into the public mbar, inHg, Celsius and Fahrenheit fields. Most
' routines trap errors with On Error, log the routine name through hsWritelog and report failure
' as False, 0 or a short bit string, so callers check results instead of catching exceptions.
Namespace xapmcs1Wire
Module AAGBaro
    '
    ' Based on a Bosch Baro Altimeter BMPxxx Arduino example sketch.
    '

    '////////////////////////////////////////////////////////////////////////////////////////
    '//  DEFINICION DE CONSTANTES 
    '////////////////////////////////////////////////////////////////////////////////////////

    Private Const SEC_RESET As String = "101010101010101000000"     '/*** Secuencia de Reset para el bmp***/
    ''' <summary>
    ''' Each character of these sequences is one bit, sent left to right by WritePressureSensor,
    ''' which appends a trailing 0 and sends any character other than "0" as a 1. SEC_RESET's 21
    ''' characters thus go out as 22 bits.
    ''' </summary>
    Private Const SEC_READW1 As String = "111010101000"             '/*** Secuencia de Lectura Word 1 Temp Calibration constants C1-C4***/
    Private Const SEC_READW2 As String = "111010110000"             '/*** Secuencia de Lectura Word 2 Temp Calibration constants C1-C4***/
    Private Const SEC_READW3 As String = "111011001000"             '/*** Secuencia de Lectura Word 3 Temp & pressure Calibration constants C5 & C6***/
    Private Const SEC_READW4 As String = "111011010000"             '/*** Secuencia de Lectura Word 4 Temp & pressure Calibration constants C5 & C6***/
    Private Const SEC_READD1 As String = "11110100000"              '/*** Secuencia de Lectura Digital Pressure***/
    Private Const SEC_READD2 As String = "11110010000"              '/*** Secuencia de Lectura Digital Temperature***/

    ''' <summary>
    ''' In each Config function, one of the three mode bytes follows CHANNEL_ACCESS, then a 0xFF
    ''' byte is sent and one byte is read back and discarded.
    ''' </summary>
    Private Const CHANNEL_ACCESS As Byte = &HF5                  '/*** Seleccion de Canal***/
    Private Const CFG_LECTURA As Byte = &HEC                     '/*** Configuracion del Modo Lectura***/
    Private Const CFG_ESCRITURA As Byte = &H8C                   '/*** Configuracion del Modo Escritura***/
    Private Const CFG_LECPULSO As Byte = &HC8                    '/*** Configuracion del Modo de Lectura de Pulso ***/


    ''' <summary>
    ''' These hold the results of the last successful ReadSensor_Values; a failed read leaves them
    ''' unchanged, and they stay 0 until the first success.
    ''' </summary>
    Public Baro_Pressure_mbar As Single
    Public Baro_Pressure_inHG As Single
    Public Baro_Temp_C As Single
    Public Baro_Temp_F As Single

    Private pto As com.dalsemi.onewire.adapter.DSPortAdapter
    ''' <summary>
    ''' owc1 and owc2 must be assigned before BaroInit, which calls readDevice on both and decides
    ''' which one becomes IDWrite and which IDRead.
    ''' </summary>
    Public owc1 As com.dalsemi.onewire.container.OneWireContainer12
    Public owc2 As com.dalsemi.onewire.container.OneWireContainer12
    Private IDWrite As com.dalsemi.onewire.container.OneWireContainer12
    Private IDRead As com.dalsemi.onewire.container.OneWireContainer12

    'variables para guardar las constates de calibracion C1 a C6
    Private C1 As Integer
    ''' <summary>
    ''' ReadSensor_Calibration unpacks these from four 16-bit words: C1 has 15 bits, C2 12, C5 11,
    ''' C3 and C4 10 each, and C6 6.
    ''' </summary>
    Private C2 As Integer
    Private C3 As Integer
    Private C4 As Integer
    Private C5 As Integer
    Private C6 As Integer

    'calibration constants
    Private validCFG As Boolean

    'variables para calculos
    Private height_meters As Integer
    Private Pressure_mbar As Integer
    Private Temp_C As Double

    ''' <summary>
    ''' Clearing validCFG makes the next readBarometerAAG reread calibration. If both devices report
    ''' the same power state, both roles stay Nothing, and the later calls on them raise errors that
    ''' the handlers log, so every read returns failure.
    ''' </summary>
    Public Sub BaroInit()
        On Error GoTo localerror
        validCFG = False
        height_meters = 0
        Pressure_mbar = 0
        Temp_C = 0.0

        Dim state1 As SByte()
        state1 = owc1.readDevice()

        Dim state2 As SByte()
        state2 = owc2.readDevice()

        If owc1.isPowerSupplied(state1) = owc2.isPowerSupplied(state2) Then
            hsWritelog("xapmcs1Wire", "AAG_BaroInit shows power applied to both DS2406's, Cannot distinguish read from write devices")
            IDWrite = Nothing
            IDRead = Nothing
        Else
            If owc1.isPowerSupplied(state1) Then
                IDWrite = owc1
                IDRead = owc2
            Else
                IDWrite = owc2
                IDRead = owc1
            End If
        End If

Salir:
        Exit Sub
localerror:
        hsWritelog("xapmcs1Wire", "BaroInit")
        Resume Salir
    End Sub

    '***************************************************************
    'PrepPIOS2Write set PIO B to be 1 (ie Open)
    'This port enables the power to the sensor, all latches 
    'can be 1 since this device drives all other outputs to 0
    '***************************************************************
    Private Sub PrepPIOS2Write()

        On Error GoTo localerror
        Dim state1 As Boolean

        state1 = False

        Dim desired As SByte()

        ' Each device is updated read-modify-write: readDevice fetches the full state,
        ' setLatchState edits one channel in that buffer, and writeDevice commits it. Only channel
        ' 0 of IDWrite is turned on here; the other three latches are turned off.
        desired = IDWrite.readDevice
        IDWrite.setLatchState(0, True, False, desired)
        IDWrite.setLatchState(1, False, False, desired)
        IDWrite.writeDevice(desired)

        desired = IDRead.readDevice
        IDRead.setLatchState(0, False, False, desired)
        IDRead.setLatchState(1, False, False, desired)
        IDRead.writeDevice(desired)

Salir:
        Exit Sub
localerror:
        hsWritelog("xapmcs1Wire", "PrepPIOS2Write")
        Resume Salir
    End Sub


    '***************************************************************
    'PrepPIOS2Read set PIO allow the pressure to be visable
    '
    '***************************************************************
    Private Sub PrepPIOS2Read()

        On Error GoTo localerror
        Dim state1 As Boolean

        state1 = False

        Dim desired As SByte()

        ' All four latches are turned off, the read device first, so this differs from
        ' PrepPIOS2Write only in also turning off channel 0 of IDWrite.
        desired = IDRead.readDevice
        IDRead.setLatchState(0, False, False, desired)
        IDRead.setLatchState(1, False, False, desired)
        IDRead.writeDevice(desired)

        desired = IDWrite.readDevice
        IDWrite.setLatchState(0, False, False, desired)
        IDWrite.setLatchState(1, False, False, desired)
        IDWrite.writeDevice(desired)

Salir:
        Exit Sub
localerror:
        hsWritelog("xapmcs1Wire", "PrepPIOS2Read")
        Resume Salir
    End Sub

    '***************************************************************
    'Assert Sense is Open
    '***************************************************************
    Private Function OpenPIOS(ByRef Pio As Short) As Boolean

        On Error GoTo localerror
        Dim result As Boolean

        result = False

        Dim StateWrite As SByte()
        Dim StateRead As SByte()

        ' The Pio latch is turned off on both devices and written, and the same sequence runs once
        ' more. The result is True only when the sensed level of that channel is high on both
        ' devices after the second write. Pio 0 is used by OpenPIOS_A and 1 by OpenPIOS_B.
        StateWrite = IDWrite.readDevice
        StateRead = IDRead.readDevice

        IDWrite.setLatchState(Pio, False, False, StateWrite)
        IDRead.setLatchState(Pio, False, False, StateRead)

        IDWrite.writeDevice(StateWrite)
        IDRead.writeDevice(StateRead)
        StateWrite = IDWrite.readDevice
        StateRead = IDRead.readDevice

        StateWrite = IDWrite.readDevice
        StateRead = IDRead.readDevice
        IDWrite.setLatchState(Pio, False, False, StateWrite)
        IDRead.setLatchState(Pio, False, False, StateRead)
        IDWrite.writeDevice(StateWrite)
        IDRead.writeDevice(StateRead)
        StateWrite = IDWrite.readDevice
        StateRead = IDRead.readDevice

        result = (IDWrite.getLevel(Pio, StateWrite) And IDRead.getLevel(Pio, StateRead))

Salir:
        OpenPIOS = result
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "OpenPIOS")
        Resume Salir
    End Function
    Private Function OpenPIOS_B() As Boolean
        Return OpenPIOS(1)
    End Function
    Private Function OpenPIOS_A() As Boolean
        Return OpenPIOS(0)
    End Function
    ' ***************************************************************
    ' ConfigEscritura Configura el dispositivo para operar en modo Escritura
    ' ***************************************************************
    Private Function ConfigEscritura() As Boolean

        On Error GoTo localerror
        Dim result As Boolean
        Dim R_Value As Byte

        result = False

        ' If the write device answers on the bus, the channel access and CFG_ESCRITURA bytes are
        ' sent and the readback byte is read but not checked. True means only that the device was
        ' present and no error was trapped; the putBit calls that follow go through this
        ' configured channel.
        PrepPIOS2Write()

        If adapter.isPresent(IDWrite.getAddressAsString) Then
            adapter.putByte(CHANNEL_ACCESS)
            adapter.putByte(CFG_ESCRITURA)
            adapter.putByte(&HFF)          ' Readback byte
            R_Value = CByte(adapter.getByte())
            result = True
        End If

Salir:
        ConfigEscritura = result
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "ConfigEscritura")
        Resume Salir
    End Function

    ' ***************************************************************
    ' ConfigLeea Configura el dispositivo para operar en modo Lectura
    ' ***************************************************************
    Private Function ConfigLectura() As Boolean
        On Error GoTo localerror
        Dim result As Boolean
        Dim R_Value As Byte

        result = False

        ' This mirrors ConfigEscritura, but it turns off all latches, addresses the read device
        ' and sends CFG_LECTURA.
        PrepPIOS2Read()

        If adapter.isPresent(IDRead.getAddressAsString) Then
            adapter.putByte(CHANNEL_ACCESS)
            adapter.putByte(CFG_LECTURA)
            adapter.putByte(&HFF)          ' Readback byte
            R_Value = CByte(adapter.getByte())
            result = True
        End If

Salir:
        ConfigLectura = result
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "ConfigLectura")
        Resume Salir
    End Function

    ' ***************************************************************
    ' ConfigLecturaPulso Configura el dispositivo para operar en modo Lectura de Pulso 
    ' ***************************************************************
    Private Function ConfigLecturaPulso() As Boolean

        On Error GoTo localerror
        Dim R_Value As Short
        ' The write-side latch setup is used here, while presence is checked on the read device,
        ' which is then configured with CFG_LECPULSO. False comes back if that device is absent or
        ' an error is trapped.
        PrepPIOS2Write()

        If Not (adapter.isPresent(IDRead.getAddressAsString)) Then Return False

        adapter.putByte(CHANNEL_ACCESS)
        adapter.putByte(CFG_LECPULSO)
        adapter.putByte(&HFF)          ' Readback byte
        R_Value = CShort(adapter.getByte())
        ConfigLecturaPulso = True

Salir:
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "ConfigLecturaPulso")
        ConfigLecturaPulso = False
        Resume Salir
    End Function

    '''''////////////////////////////////////////////////////////////////////////////////////////
    ''/*** Funcion para la escritura de las secuencia de comunicacion que se pasan como parametro hacia el sensor ***/
    '''////////////////////////////////////////////////////////////////////////////////////////
    Private Function WritePressureSensor(ByRef Cmd1 As String) As Boolean

        On Error GoTo localerror
        Dim ByteNum, CmdLen As Short

        Dim Cmd As String

        WritePressureSensor = False

        ' For SEC_READD1, 11 characters become 12 bits and so 72 channel bits through
        ' SendPressureBit. If ConfigEscritura fails, nothing is sent and False is returned.
        Cmd = Cmd1 & "0" ' una secuencia de Time Slot termina en 0
        CmdLen = CShort(Len(Cmd))


        If (ConfigEscritura()) Then

            For ByteNum = 0 To (CmdLen - 1)  ' manda toda la secuencia bit por bit
                If (Mid(Cmd, ByteNum + 1, 1) = "0") Then
                    SendPressureBit(False)
                Else
                    SendPressureBit(True)
                End If
            Next

            WritePressureSensor = True
        End If


Salir:
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "WritePressureSensor")
        Resume Salir
    End Function

    '''''''////////////////////////////////////////////////////////////////////////////////////////
    '''''''/*** Funcion para enviar un bit al sensor ***/
    '''''///////////////////////////////////////////////////////////////////////////////////////
    Private Sub SendPressureBit(ByRef I As Boolean)

        On Error GoTo localerror

        ' Each data bit becomes six channel bits: a 1 is 0,1,1,1,0,0 and a 0 is 0,0,1,0,0,0. The
        ' two patterns differ only in the second and fourth positions.
        If I Then
            adapter.putBit(False)
            adapter.putBit(True)
            adapter.putBit(True)
            adapter.putBit(True)
            adapter.putBit(False)
            adapter.putBit(False)
        Else
            adapter.putBit(False)
            adapter.putBit(False)
            adapter.putBit(True)
            adapter.putBit(False)
            adapter.putBit(False)
            adapter.putBit(False)
        End If

Salir:
        Exit Sub
localerror:
        hsWritelog("xapmcs1Wire", "SendPressureBit")
        Resume Salir
    End Sub

    ' ***************************************************************
    ' ReadPressureBit reads a bit from the pressure sensor
    ' ***************************************************************
    Private Function ReadPressureBit() As Boolean
        Dim inBit As Boolean, dummyBit As Boolean

        On Error GoTo localerror

        ReadPressureBit = False

        ' Eight channel bits are read and only the eighth is kept as the sensor bit, then a fixed
        ' eight-bit pattern is written before the next bit. On a trapped error the result is
        ' False, which the caller records as a 0 bit.
        dummyBit = adapter.getBit
        dummyBit = adapter.getBit
        dummyBit = adapter.getBit
        dummyBit = adapter.getBit
        dummyBit = adapter.getBit
        dummyBit = adapter.getBit
        dummyBit = adapter.getBit
        inBit = adapter.getBit
        adapter.putBit(False)
        adapter.putBit(True)
        adapter.putBit(False)
        adapter.putBit(True)
        adapter.putBit(True)
        adapter.putBit(True)
        adapter.putBit(True)
        adapter.putBit(True)
        ReadPressureBit = inBit

Salir:
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "ReadPressureBit")
        Resume Salir
    End Function

    ' ***************************************************************
    ' ReadPressureSensor reads a 16 bit word from the pressure sensor
    ' ***************************************************************
    Private Function ReadPressureSensor(ByRef CountBit As Byte) As String
        Dim ByteNum As Short
        Dim readWord As New FastString()

        On Error GoTo localerror

        ' Bits are appended in arrival order, so the string is most significant bit first. If
        ' ConfigLectura fails, no bits are added. If an error is trapped mid-read, the function
        ' returns without assigning a string. In both cases the callers' 16-character checks
        ' reject the result.
        If (ConfigLectura()) Then

            For ByteNum = 0 To (CountBit - 1)
                If (ReadPressureBit) Then   ' lee bit a bit
                    readWord.Add("1")
                Else
                    readWord.Add("0")
                End If
            Next
        End If

        ReadPressureSensor = readWord.Value
        readWord = Nothing
Salir:
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "ReadPressureSensor")
        Resume Salir
    End Function

    ' ***************************************************************
    ' PressureReset sends the reset sequence to the sensor
    ' ***************************************************************

    Private Function PressureReset() As Boolean

        ' The reset is SEC_RESET sent through WritePressureSensor, and its success flag is
        ' returned.
        PressureReset = False

        PressureReset = WritePressureSensor(SEC_RESET)
    End Function
    ''' <summary>
    ''' Sends the command without a reset. The caller must have reset the sensor first. If the
    ''' command cannot be written, an empty string is returned, which callers' length checks reject.
    ''' </summary>
    Private Function ReadSensorValueStr(ByRef cmd As String) As String
        Dim result As String = ""

        ' Unlike ReadSensorValue, this neither waits for end of conversion nor calls OpenPIOS_A
        ' before reading, and the OpenPIOS_B result is ignored.
        If WritePressureSensor(cmd) Then
            result = ReadPressureSensor(16)
            Dim r1 As Boolean = OpenPIOS_B()
        End If

        Return result
    End Function
    Private Function ReadSensorValue(ByRef cmd As String) As Integer

        On Error GoTo localerror
        Dim Datas As String
        Dim ByteNum As Short
        Dim Rawi As Integer

        ' Each reading runs the full sequence: reset, command, wait for conversion, open PIO A,
        ' read 16 bits, open PIO B. Any failing step returns 0, so a real raw value of 0 cannot be
        ' told apart from a failure.
        If Not PressureReset() Then
            ReadSensorValue = 0
            Exit Function
        End If

        If Not WritePressureSensor(cmd) Then
            ReadSensorValue = 0
            Exit Function
        End If

        If Not CheckConversion() Then
            ReadSensorValue = 0
            Exit Function
        End If

        If Not OpenPIOS_A() Then
            ReadSensorValue = 0
            Exit Function
        End If

        Datas = ReadPressureSensor(16)  ' Lee una secuencia de 16 bits

        If Not OpenPIOS_B() Then
            ReadSensorValue = 0
            Exit Function
        End If

        If (Len(Datas) <> 16) Then
            ReadSensorValue = 0
            Exit Function
        End If

        ' The value is built most significant bit first by doubling and adding each bit;
        ' "0000000000000101" ends at 5. The result stays within 0 to 65535, so Integer cannot
        ' overflow.
        Rawi = 0
        For ByteNum = 0 To 15 ' Arma la palabra de 16 bit

            Rawi = Rawi + Rawi
            If (Mid(Datas, ByteNum + 1, 1) = "1") Then
                Rawi = Rawi + 1
            End If
        Next

        ReadSensorValue = Rawi

Salir:
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "ReadSensorValue")
        Resume Salir
    End Function

    ' ***************************************************************
    ' CheckConversion checks for the end of conversion bit on the pressure 
    ' sensor.
    ' ***************************************************************
    Private Function CheckConversion() As Boolean

        ' After pulse-read configuration, up to 100 bits are polled and the first 0 bit counts as
        ' end of conversion; if all 100 read 1, the result is False.
        If Not ConfigLecturaPulso() Then
            CheckConversion = False
            Exit Function
        End If
        For rangeCounter As Short = 0 To 99

            If Not adapter.getBit Then
                CheckConversion = True
                Exit Function
            End If

        Next

        CheckConversion = False

Salir:
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "CheckConversion")
        Resume Salir
    End Function

    Private Function ReadSensor_Calibration() As Boolean

        On Error GoTo localerror
        Dim ByteNum As Short
        Dim cmdW1, cmdW2, cmdW3, cmdW4 As String

        ' One reset comes before all four word reads; no reset is sent between them.
        If Not PressureReset() Then
            ReadSensor_Calibration = False
            Exit Function
        End If

        cmdW1 = ReadSensorValueStr(SEC_READW1)
        If Len(cmdW1) <> 16 Then
            ReadSensor_Calibration = False
            Exit Function
        End If

        cmdW2 = ReadSensorValueStr(SEC_READW2)
        If Len(cmdW2) <> 16 Then
            ReadSensor_Calibration = False
            Exit Function
        End If

        cmdW3 = ReadSensorValueStr(SEC_READW3)
        If Len(cmdW3) <> 16 Then
            ReadSensor_Calibration = False
            Exit Function
        End If

        cmdW4 = ReadSensorValueStr(SEC_READW4)
        If Len(cmdW4) <> 16 Then
            ReadSensor_Calibration = False
            Exit Function
        End If

        'initialise
        C1 = 0 : C2 = 0 : C3 = 0 : C4 = 0 : C5 = 0 : C6 = 0
        ' The constants are cleared only after all four words pass the length check, so a failed
        ' read leaves earlier values in place. C1 takes the first 15 bits of word 1. Word 1's last
        ' bit becomes the top bit of C5, and the first 10 bits of word 2 follow it. For example,
        ' word 1 ending in 1 and word 2 starting 0000000001 give C5 = 1025.
        For ByteNum = 0 To 14
            C1 = C1 + C1
            If (Mid(cmdW1, ByteNum + 1, 1) = "1") Then
                C1 = C1 + 1
            End If
        Next
        If (Mid(cmdW1, 16, 1) = "1") Then C5 = 1
        For ByteNum = 0 To 9
            C5 = C5 + C5
            If (Mid(cmdW2, ByteNum + 1, 1) = "1") Then
                C5 = C5 + 1
            End If
        Next

        ' C6 is the last 6 bits of word 2, so it ranges from 0 to 63.
        For ByteNum = 10 To 15
            C6 = C6 + C6
            If (Mid(cmdW2, ByteNum + 1, 1) = "1") Then
                C6 = C6 + 1
            End If
        Next

        ' C4 is the first 10 bits of word 3.
        For ByteNum = 0 To 9
            C4 = C4 + C4
            If (Mid(cmdW3, ByteNum + 1, 1) = "1") Then
                C4 = C4 + 1
            End If
        Next
        ' C2 takes the last 6 bits of word 3, and the next loop continues with the last 6 bits of
        ' word 4, so word 3 gives the high half of its 12 bits. For example, 000001 followed by
        ' 000000 gives 64.
        For ByteNum = 10 To 15
            C2 = C2 + C2
            If (Mid(cmdW3, ByteNum + 1, 1) = "1") Then
                C2 = C2 + 1
            End If
        Next

        For ByteNum = 10 To 15
            C2 = C2 + C2
            If (Mid(cmdW4, ByteNum + 1, 1) = "1") Then
                C2 = C2 + 1
            End If
        Next

        ' C3 is the first 10 bits of word 4.
        For ByteNum = 0 To 9
            C3 = C3 + C3
            If (Mid(cmdW4, ByteNum + 1, 1) = "1") Then
                C3 = C3 + 1
            End If
        Next

        ReadSensor_Calibration = True

Salir:
        Exit Function
localerror:
        hsWritelog("xapmcs1Wire", "ReadSensor_Calibration")
        Resume Salir
    End Function

    Private Function ReadSensor_Values() As Boolean

        On Error GoTo localerror
        Dim SensorTemp, SensorPresion As Double
        Dim Diff_temp, OFF, SENS As Double

        ReadSensor_Values = False

        ' Pressure (D1) is read before temperature (D2). Each read does its own reset. A failed
        ' read gives 0; then the outputs keep their previous values and False is returned.
        SensorPresion = ReadSensorValue(SEC_READD1)
        SensorTemp = ReadSensorValue(SEC_READD2)
        If SensorPresion = 0 Or SensorTemp = 0 Then GoTo Salir

        ' Diff_temp is the raw temperature minus a reference of 8*C5 + 20224. With C5 = 1000 the
        ' reference is 28224, so a D2 of 28224 gives Diff_temp 0 and therefore 20.0 C and 68 F.
        Diff_temp = SensorTemp - ((8 * C5) + 20224.0)
        OFF = C2 * 4 + ((C4 - 512) * Diff_temp) / 4096.0
        SENS = (24576 + C1) + (C3 * Diff_temp) / 1024.0

        Dim P As Double
        ' With C1 = 0, C2 = 0 and Diff_temp 0, SENS is 24576 and OFF is 0. A D1 of 23552 then
        ' gives P = 24576*16384/16384 = 24576, so 250 + 768 = 1018 mbar, about 30.07 inHg.
        P = (SENS * (SensorPresion - 7168) / 16384.0) - OFF
        Baro_Pressure_mbar = CSng(250 + (P / 32.0))
        Baro_Pressure_inHG = CSng(Baro_Pressure_mbar * 0.02954)
        Baro_Temp_C = CSng(20.0 + Diff_temp * (C6 + 50) / 10240.0)
        Baro_Temp_F = CSng(Baro_Temp_C * 1.8 + 32)

        ReadSensor_Values = True

Salir:
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "ReadSensor_Values")
        Resume Salir
    End Function

    Public Function readBarometerAAG() As Boolean

        On Error GoTo localerror

        ' This needs BaroInit to have run first, and it returns True only when fresh values were
        ' stored in the public fields.
        ShowTime("Baro Start")

        readBarometerAAG = False

        ' Calibration is read only until it succeeds once, then cached through validCFG. If it
        ' fails, no values are read and False is returned.
        If Not validCFG Then
            If Not ReadSensor_Calibration() Then
                hsWritelog("xapmcs1Wire", "Error reading calibration constants")
                GoTo Salir
            Else
                validCFG = True
            End If
        End If

        If Not ReadSensor_Values() Then
            hsWritelog("xapmcs1Wire", "Error reading Pressure and Temperature values")
        Else
            readBarometerAAG = True
        End If
        ' Fahrenheit and inHg are recomputed from the public fields for the log; after a failed
        ' value read these reflect the previous values.
        ShowTime("Baro " & Baro_Temp_C * 1.8 + 32 & ", " & (0.02954 * Baro_Pressure_mbar))

Salir:
        Exit Function

localerror:
        hsWritelog("xapmcs1Wire", "readBarometerAAG")
        Resume Salir
    End Function
End Module
End Namespace
