' Keeps the communication echo window sized and scrolled, holds the rolling echo text, and turns
' raw sensor readings into calibrated, rounded channel values for barometers, temperatures,
' counters and wind direction. ComputeBarometer and ComputeBarometerAAG both update the shared
' slow and fast pressure averages, whose difference gives the hourly rate in channel 7. Calibrate
' finds the sensor in SensorDictionary and uses its per-channel History as smoothing state or as a
' hold-off counter, so successive calls for one channel depend on each other. Results go into
' Sensor.Value, and FormatAnalog is called only when a value changes. Errors are logged through
' hsWritelog and the routine exits.
Option Strict Off
Option Explicit On

Imports com.dalsemi.onewire.container
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Namespace xapmcs1Wire
Partial Module CommPort

#Region "member variables"
    Private WithEvents SwitchTimer As System.Timers.Timer
    Private WithEvents MonitorTimer As System.Timers.Timer

#End Region
    ''' <summary>
    ''' Seconds in 24 hours (24 × 3600).
    ''' </summary>
    Private Const SecondsPerDay As Integer = 86400
    ''' <summary>
    ''' Field order must match the Win32 RECT layout (left, top, right, bottom) so GetWindowRect can
    ''' fill it by reference.
    ''' </summary>
    Private Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    Private Declare Function GetWindowRect Lib "user32" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    ''' <summary>
    ''' Message numbers and wParam are declared Short; the values passed here (186, 201, 182 and -1)
    ''' all fit.
    ''' </summary>
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Short, ByVal wParam As Short, ByVal lParam As Integer) As Integer
    Private Declare Function GetTimeZoneInformation Lib "kernel32" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer

    ''' <summary>
    ''' Skips everything while frozen; otherwise enforces a minimum window size so the text box and
    ''' Freeze button fit, stretches the text box to fill the window, then scrolls it by a computed
    ''' number of lines.
    ''' </summary>
    Sub ScrollEchoWindows()

        ' Restore last size after wild resizing

        On Error GoTo ErrHandler

        If EchoWindowFrozen() = True Then
            Exit Sub
        End If

        'make sure echowindow not off the screen

        ' Use Windows API to determine if height of echowindow can be made bigger

        Dim rectParent As RECT
        ' The return value is ignored; if the call fails the rectangle stays zero and the height
        ' below is raised to the minimum.
        GetWindowRect(oEchoWindow.Handle.ToInt32, rectParent)

        Dim ParentHeightInPixels As Integer
        ' GetWindowRect reports pixels, so this holds the outer window height in pixels.
        ParentHeightInPixels = rectParent.Bottom - rectParent.Top

        Dim iEffectiveHeight As Integer 'Number of lines that can be displayed on the screen.  Used with iDeltaLines
        With oEchoWindow
            ' Converting CommData.Top to twips and dividing by TwipsPerPixelY gives pixels again,
            ' so the window must be at least 5 pixels taller than the text box top.
            If ParentHeightInPixels < VB6.PixelsToTwipsY(.CommData.Top) / VB6.TwipsPerPixelY() + 5 Then
                ParentHeightInPixels = VB6.PixelsToTwipsY(.CommData.Top) / VB6.TwipsPerPixelY() + 5
                .Height = VB6.TwipsToPixelsY(ParentHeightInPixels * VB6.TwipsPerPixelY())
            End If
            Dim ParentWidthInPixels As Integer
            ParentWidthInPixels = rectParent.Right - rectParent.Left
            ' When the window is narrower than the right edge of the Freeze button, its width is
            ' set to that edge plus 5 pixels.
            If ParentWidthInPixels < (VB6.PixelsToTwipsX(.Freeze.Left) + VB6.PixelsToTwipsX(.Freeze.Width)) / VB6.TwipsPerPixelX() Then
                ParentWidthInPixels = (VB6.PixelsToTwipsX(.Freeze.Left) + VB6.PixelsToTwipsX(.Freeze.Width)) / VB6.TwipsPerPixelX() + 5
                .Width = VB6.TwipsToPixelsX(ParentWidthInPixels * VB6.TwipsPerPixelX())
            End If
            ' Leaves margins of 400 twips below and 300 twips to the right; at 15 twips per pixel
            ' that is about 27 and 20 pixels.
            .CommData.Height = VB6.TwipsToPixelsY(ParentHeightInPixels * VB6.TwipsPerPixelY() - VB6.PixelsToTwipsY(.CommData.Top) - 400)
            .CommData.Width = VB6.TwipsToPixelsX(ParentWidthInPixels * VB6.TwipsPerPixelX() - VB6.PixelsToTwipsX(.CommData.Left) - 300)

            ' Visible lines are estimated at 193 twips each after 870 twips of allowance; a
            ' 300-pixel box at 15 twips per pixel gives (4500 − 870) / 193 ≈ 18.8, stored as 19.
            iEffectiveHeight = (VB6.PixelsToTwipsY(.CommData.Height) - 870) / 193
        End With

        Dim iTotalLines, iDeltalines As Integer
        With oEchoWindow.CommData
            iTotalLines = SendMessage(.Handle.ToInt32, 186, 0, 0) 'EM_GETLINECOUNT: Get the total number of lines
            ' A wParam of -1 asks for the caret line; adding 1 turns the zero-based index into a
            ' count.
            iDeltalines = SendMessage(.Handle.ToInt32, 201, -1, 0) + 1 'EM_LINEFROMCHAR: Get the line that holds the caret

            'Only scroll if we have written more lines than will fit on the screen
            If iTotalLines > iEffectiveHeight Then
                ' EM_LINESCROLL scrolls by a relative line count; with 50 lines, the caret on the
                ' last line (iDeltalines 50) and 19 visible lines, the amount is 50 − 50 − 19 − 1
                ' = −20.
                SendMessage(.Handle.ToInt32, 182, 0, iTotalLines - iDeltalines - iEffectiveHeight - 1) 'EM_LINESCROLL
            End If
        End With

ExitHere:
        Exit Sub
ErrHandler:
        hsWritelog("xapmcs1Wire", " ScrollEchoWindows: ")

        ' Resume clears the error state before leaving.
        Resume ExitHere
    End Sub

    ''' <summary>
    ''' Keeps only the last 25000 characters; shorter strings come back unchanged.
    ''' </summary>
    Public Function RightPart(ByVal s As String) As String
        RightPart = Right(s, 25000)
    End Function

    ''' <summary>
    ''' Adds one line to the communication echo shown on the /comm page, keeping its last part.
    ''' </summary>
    Public Sub Echo(ByVal sPrefix As String, ByVal sTime As String, ByVal sText As String, ByVal sSuffix As String)
        ' Each entry ends in CRLF, and the oldest text drops off once the buffer passes 25000
        ' characters.
        gEchoText = RightPart(gEchoText & sPrefix & sTime & " " & sText & sSuffix & vbCrLf)
    End Sub

#Region "Barometer Computation"

    Public Sub ComputeBarometer(ByRef oSensor As Sensor, ByRef xvalue As Single, ByRef iChannel As Short, ByRef iIndex As Short)
        On Error GoTo ErrHandler
        Dim strVal As String
        Dim newValue As Single = xvalue


        ' Multiplies inches of mercury by 33.8638 to get hectopascals; 30.00 becomes 1015.914.
        If MetricBaro Then
            newValue = newValue * 33.8638
        End If

        With oSensor
            ' A zero first calibration coefficient skips Calibrate and uses the converted reading
            ' directly.
            If .Calibration(iChannel, 0) <> 0 Then
                strVal = Calibrate(.serialNumber, CStr(newValue), iChannel)
            Else
                strVal = newValue
            End If

            strVal = System.Math.Round(CDbl(strVal), 2)

            ' Comparing before assigning keeps FormatAnalog from running when the rounded value is
            ' unchanged.
            If .Value(iChannel) <> strVal Then
                .Value(iChannel) = strVal
                FormatAnalog(oSensor, iChannel, iIndex)
            End If

            ' Exponential moving averages fed with the uncalibrated reading; with SlowWeight 9, an
            ' average of 1000 and a reading of 1010 give (9000 + 1010) / 10 = 1001.
            SlowBaroAccumulation = ((SlowBaroAccumulation * SlowWeight) + newValue) / (SlowWeight + 1)
            FastBaroAccumulation = ((FastBaroAccumulation * FastWeight) + newValue) / (FastWeight + 1)
            If .FunctionType(7) = HubDS2436FunctionType.eRateHplus Then
                'Computes the rate of change per hour HPascal/hr
                barometerRate = CStr(System.Math.Round(CDbl(CStr(FastBaroAccumulation - SlowBaroAccumulation)) / .Poll * 1000 * 60 * 60, 2))

                If .Value(7) <> barometerRate Then
                    .Value(7) = barometerRate
                    ' Each sensor owns eight display slots starting at Index × 8, and channel 7
                    ' holds the rate.
                    FormatAnalog(oSensor, 7, .Index * 8 + 7, "7")
                End If
            End If
        End With

ExitHere:
        Exit Sub

ErrHandler:
        hsWritelog("xapmcs1Wire", " ComputeBarometer: ")

        Resume ExitHere
    End Sub

    ''' <summary>
    ''' Returns MakeNumber(strValue) unchanged when the text is not numeric or the key is unknown.
    ''' An error before the final assignment makes the function return Nothing.
    ''' </summary>
    Public Function Calibrate(ByRef sensorKey As String, ByRef strValue As String, ByRef iChannel As Short) As String
        On Error GoTo ErrHandler
        Dim retVal As String
        retVal = MakeNumber(strValue)

        Dim xhistory As Single
        If IsNumeric(strValue) Then

            If SensorDictionary.ContainsKey(sensorKey) = True Then

                With SensorDictionary.Item(sensorKey)

                    ' Temperatures take the coefficient as an additive offset: 21.3 with −0.5
                    ' gives 20.8.
                    If .FunctionType(iChannel) = HubDS2438FunctionType.eTemperature Or .FunctionType(iChannel) = HubDS18B20FunctionType.eTemperature Then
                        retVal = CStr(CSng(strValue) + .Calibration(iChannel, 0))

                    ElseIf .FunctionType(iChannel) = HubDS2423FunctionType.eRain Or .FunctionType(iChannel) = HubDS2423FunctionType.eWind Then

                        ' For rain and wind the coefficient is a hold-off count. An accepted or
                        ' unchanged reading reloads History with it; a differing reading counts it
                        ' down and the stored value is returned. With a count of 2, a new reading
                        ' is accepted on its third consecutive call.
                        If .Calibration(iChannel, 0) = 0 Or strValue = .Value(iChannel) Then
                            retVal = strValue
                            .History(iChannel) = .Calibration(iChannel, 0)
                        Else
                            xhistory = .History(iChannel)
                            If xhistory <= 0 Then
                                retVal = strValue
                            Else
                                xhistory -= 1
                                .History(iChannel) = xhistory
                                retVal = .Value(iChannel)
                            End If
                        End If

                    Else
                        If .FunctionType(iChannel) = HubDS2438FunctionType.eWindDirection Then

                            Dim fDirection As Single
                            fDirection = CSng(strValue)

                            ' Used to wrap-around adjust the before and after values
                            If (.History(iChannel) <= 90) And (fDirection > 270) Then
                                fDirection = fDirection - 360
                            ElseIf ((.History(iChannel) >= 270) And (fDirection < 90)) Then
                                fDirection = fDirection + 360
                            End If

                            ' The coefficient is the weight kept from the previous value; weight
                            ' 0.8, history 10 and reading −10 give 8 − 2 = 6, and the result is
                            ' folded back into 0–360.
                            .History(iChannel) = (.History(iChannel) * .Calibration(iChannel, 0)) + ((1 - .Calibration(iChannel, 0)) * fDirection)
                            If .History(iChannel) > 360 Then
                                .History(iChannel) = .History(iChannel) - 360
                            ElseIf .History(iChannel) < 0 Then
                                .History(iChannel) = .History(iChannel) + 360
                            End If

                        Else
                            ' Apply digital smoothing
                            .History(iChannel) = (.History(iChannel) * .Calibration(iChannel, 0)) + ((1 - .Calibration(iChannel, 0)) * CSng(strValue))
                        End If

                        ' Non-negative function types index Significant_Digits for rounding;
                        ' negative ones return the smoothed value unrounded.
                        If .FunctionType(iChannel) >= 0 Then
                            retVal = System.Math.Round(CDbl(CStr(.History(iChannel))), Significant_Digits(.FunctionType(iChannel)))
                        Else
                            retVal = .History(iChannel)
                        End If
                    End If
                End With
            End If
        End If

        Calibrate = retVal
ExitHere:
        Exit Function

ErrHandler:
        hsWritelog("xapmcs1Wire", " Calibrate: " & sensorKey & "," & strValue & "," & iChannel)
        Resume ExitHere
    End Function

    ''' <summary>
    ''' Needs at least two barometer containers and pairs the first two keys in the dictionary's
    ''' enumeration order. Both sensors receive the same pressure and rate, while each gets its own
    ''' calibrated temperature.
    ''' </summary>
    Private Sub ComputeBarometerAAG(ByRef sPort As String)
        On Error GoTo ErrHandler
        If BarometerDictionary.Count < 2 Then
            Exit Sub
        End If

        Dim value As Single
        Dim temperature As Single
        Dim OneId As String = ""
        Dim TwoId As String = ""

        ' Because of AAG's design, they did not include the serial numbers in each reading.
        ' The same serial number are swapped by chance however.
        ' If you have multiple AAG pairs you will need to implement a better scheme.
        ' you would match pairs with an help of an ini file.
        For Each currentKV As KeyValuePair(Of String, OneWireContainer12) In BarometerDictionary

            If OneId = "" Then
                OneId = currentKV.Key
            Else
                TwoId = currentKV.Key
                Exit For
            End If
        Next

        Dim OneSensor As Sensor
        Dim TwoSensor As Sensor
        If SensorDictionary.ContainsKey(OneId) And SensorDictionary.ContainsKey(TwoId) Then

            OneSensor = SensorDictionary.Item(OneId)
            TwoSensor = SensorDictionary.Item(TwoId)


            With OneSensor
                ' From here on, errors skip to the next statement instead of reaching ErrHandler.
                On Error Resume Next
                ' A negative hub channel is left as it is.
                If .HubChannel >= 0 Then
                    .HubChannel = gHubChannel
                End If
                .HubDevice = gHubDevice
                .Port = sPort
                .Present = True
                ' For any other function type the value stays 0 before the calibration line.
                If .FunctionType(0) = AAGFunctionType.eBarometer Then
                    If MetricBaro Then
                        value = AAGBaro.Baro_Pressure_mbar 'millibar Metric (Default)
                    Else
                        value = AAGBaro.Baro_Pressure_inHG 'inches of mercury
                    End If
                End If

                ' Linear calibration: slope 1 and offset 0.5 turn 1013.2 into 1013.7.
                value = (value * nBaroCalibrationSlope) + nBaroCalibrationOffset
                If .Value(0) <> System.Math.Round(CDbl(CStr(value)), 2) Then
                    .Value(0) = System.Math.Round(CDbl(CStr(value)), 2)
                    TwoSensor.Value(0) = .Value(0)
                    ' Both display calls use OneSensor's Index, so the pair shares the same slots.
                    FormatAnalog(OneSensor, 0, .Index * 8)
                    FormatAnalog(TwoSensor, 0, .Index * 8)
                End If

                SlowBaroAccumulation = ((SlowBaroAccumulation * SlowWeight) + value) / (SlowWeight + 1)
                FastBaroAccumulation = ((FastBaroAccumulation * FastWeight) + value) / (FastWeight + 1)

                ' The same 3,600,000 factor as ComputeBarometer, but here the averages are fed
                ' with the calibrated value.
                barometerRate = CStr(System.Math.Round(CDbl(CStr(FastBaroAccumulation - SlowBaroAccumulation)) / .Poll * 60000 * 60, 2))

                If .Value(7) <> barometerRate Then
                    .Value(7) = barometerRate
                    TwoSensor.Value(7) = .Value(7)
                    FormatAnalog(OneSensor, 7, .Index * 8 + 7, "7")
                    FormatAnalog(TwoSensor, 7, .Index * 8 + 7, "7")
                End If

                If MetricTemp Then
                    temperature = AAGBaro.Baro_Temp_C
                Else
                    temperature = AAGBaro.Baro_Temp_F
                End If

                ' Apply calibration to Temp
                Dim strVal As String = Calibrate(OneId, CStr(temperature), 1)
                If .Value(1) <> strVal Then
                    .Value(1) = strVal
                    FormatAnalog(OneSensor, 1, .Index * 8 + 1, "1")
                End If

                strVal = Calibrate(TwoId, CStr(temperature), 1)
                If TwoSensor.Value(1) <> strVal Then
                    TwoSensor.Value(1) = strVal
                    FormatAnalog(TwoSensor, 1, .Index * 8 + 1, "1")
                End If
            End With

        End If
        OneSensor = Nothing
        TwoSensor = Nothing
ExitHere:
        Exit Sub

ErrHandler:
        hsWritelog("xapmcs1Wire_Debug", "ComputeBarometerAAG")

        Resume ExitHere
    End Sub

#End Region

#Region "Computation for GP Counters"

    ''' <summary>
    ''' Each wrapper forwards its arguments unchanged to ComputeWaterCount, adding only the counter
    ''' type for that measurement.
    ''' </summary>
    Sub ComputeLightningCount(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef iIndex As Short, ByRef sPort As String)
        ComputeWaterCount(HubDS2423CounterType.eLightning, AbsoluteCount, oSensor, SampleInterval, iIndex, sPort)
    End Sub
    Sub ComputeGallonCount(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef iIndex As Short, ByRef sPort As String)
        ComputeWaterCount(HubDS2423CounterType.eGallon, AbsoluteCount, oSensor, SampleInterval, iIndex, sPort)
    End Sub
    Sub ComputeRainCount(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef iIndex As Short, ByRef sPort As String)
        ComputeWaterCount(HubDS2423CounterType.eRain, AbsoluteCount, oSensor, SampleInterval, iIndex, sPort)
    End Sub
    Sub ComputeWattCount(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef iIndex As Short, ByRef sPort As String)
        ComputeWaterCount(HubDS2423CounterType.eWatt, AbsoluteCount, oSensor, SampleInterval, iIndex, sPort)
    End Sub
    Sub ComputeUser0Count(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef iIndex As Short, ByRef sPort As String)
        ComputeWaterCount(HubDS2423CounterType.eUser0, AbsoluteCount, oSensor, SampleInterval, iIndex, sPort)
    End Sub
    Sub ComputeUser2Count(ByRef AbsoluteCount As String, ByRef oSensor As Sensor, ByRef SampleInterval As Short, ByRef iIndex As Short, ByRef sPort As String)
        ComputeWaterCount(HubDS2423CounterType.eUser2, AbsoluteCount, oSensor, SampleInterval, iIndex, sPort)
    End Sub

#End Region

End Module
End Namespace
