' Stand-in for the Support module of Microsoft.VisualBasic.Compatibility.VB6 (the VB6
' compatibility library, which is not on this machine), written for this project. Only what the
' program calls: the twips helpers (CommPort.ScrollEchoWindows) and Format with VB6 meaning
' (Status.aspx.vb ShowDate: "h:mm:ss AMPM"; CommPortClass.vb: "00").
' Being a module in namespace ...Compatibility.VB6, its members are reached as VB6.Format both
' with "Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6" and with
' "Imports Microsoft.VisualBasic.Compatibility".
Imports System.Drawing
Imports System.Globalization
Imports System.Text

Namespace Microsoft.VisualBasic.Compatibility.VB6

    <HideModuleName()>
    Public Module Support

        Private _dpiKnown As Boolean
        Private _dpiX As Single = 96.0F
        Private _dpiY As Single = 96.0F

        ' Screen DPI, read once; 96 when no screen can be asked.
        Private Sub LoadDpi()
            If _dpiKnown Then Return
            _dpiKnown = True
            Try
                Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                    If g.DpiX > 0 Then _dpiX = g.DpiX
                    If g.DpiY > 0 Then _dpiY = g.DpiY
                End Using
            Catch
                ' no display: keep 96 dpi
            End Try
        End Sub

        ''' <summary>Twips (1/1440 inch) per screen pixel across: 15 at 96 dpi.</summary>
        Public Function TwipsPerPixelX() As Single
            LoadDpi()
            Return 1440.0F / _dpiX
        End Function

        ''' <summary>Twips (1/1440 inch) per screen pixel down: 15 at 96 dpi.</summary>
        Public Function TwipsPerPixelY() As Single
            LoadDpi()
            Return 1440.0F / _dpiY
        End Function

        Public Function PixelsToTwipsX(ByVal X As Double) As Double
            Return X * TwipsPerPixelX()
        End Function

        Public Function PixelsToTwipsY(ByVal Y As Double) As Double
            Return Y * TwipsPerPixelY()
        End Function

        Public Function TwipsToPixelsX(ByVal X As Double) As Double
            Return X / TwipsPerPixelX()
        End Function

        Public Function TwipsToPixelsY(ByVal Y As Double) As Double
            Return Y / TwipsPerPixelY()
        End Function

        ''' <summary>VB6 Format. Dates use VB6 date/time codes (h hh n nn m mm s ss d dd ddd
        ''' dddd mmm mmmm yy yyyy, AMPM, AM/PM, am/pm, A/P, a/p, "literal", \c); any other value
        ''' goes to Microsoft.VisualBasic.Strings.Format (numbers: "00" etc. mean the same there).</summary>
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If Expression Is Nothing OrElse TypeOf Expression Is DBNull Then Return ""
            If TypeOf Expression Is Date AndAlso Not String.IsNullOrEmpty(Style) Then
                Return FormatDate(CDate(Expression), Style)
            End If
            Return Strings.Format(Expression, Style)
        End Function

        Private Function FormatDate(ByVal d As Date, ByVal style As String) As String
            Dim dtf As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim twelveHour As Boolean =
                style.IndexOf("AMPM", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                style.IndexOf("AM/PM", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                style.IndexOf("A/P", StringComparison.OrdinalIgnoreCase) >= 0
            Dim isAm As Boolean = d.Hour < 12
            Dim sb As New StringBuilder()
            Dim afterHour As Boolean = False
            Dim i As Integer = 0
            While i < style.Length
                Dim rest As String = style.Substring(i)
                Dim c As Char = style(i)
                If rest.StartsWith("AMPM", StringComparison.OrdinalIgnoreCase) Then
                    sb.Append(If(isAm, "AM", "PM")) : i += 4
                ElseIf rest.StartsWith("AM/PM", StringComparison.OrdinalIgnoreCase) Then
                    Dim s As String = If(isAm, rest.Substring(0, 2), rest.Substring(3, 2))
                    sb.Append(s) : i += 5
                ElseIf rest.StartsWith("A/P", StringComparison.OrdinalIgnoreCase) Then
                    sb.Append(If(isAm, rest(0), rest(2))) : i += 3
                ElseIf c = """"c Then
                    Dim close As Integer = style.IndexOf(""""c, i + 1)
                    If close < 0 Then close = style.Length
                    sb.Append(style, i + 1, close - i - 1) : i = close + 1
                ElseIf c = "\"c AndAlso i + 1 < style.Length Then
                    sb.Append(style(i + 1)) : i += 2
                ElseIf "hHnNmMsSdDyY".IndexOf(c) >= 0 Then
                    Dim lc As Char = Char.ToLowerInvariant(c)
                    Dim n As Integer = 1
                    While i + n < style.Length AndAlso Char.ToLowerInvariant(style(i + n)) = lc
                        n += 1
                    End While
                    i += n
                    Select Case lc
                        Case "h"c
                            Dim h As Integer = d.Hour
                            If twelveHour Then h = If(h Mod 12 = 0, 12, h Mod 12)
                            sb.Append(h.ToString(If(n >= 2, "00", "0"), CultureInfo.InvariantCulture))
                        Case "n"c
                            sb.Append(d.Minute.ToString(If(n >= 2, "00", "0"), CultureInfo.InvariantCulture))
                        Case "m"c
                            If afterHour AndAlso n <= 2 Then
                                sb.Append(d.Minute.ToString(If(n = 2, "00", "0"), CultureInfo.InvariantCulture))
                            ElseIf n <= 2 Then
                                sb.Append(d.Month.ToString(If(n = 2, "00", "0"), CultureInfo.InvariantCulture))
                            ElseIf n = 3 Then
                                sb.Append(dtf.GetAbbreviatedMonthName(d.Month))
                            Else
                                sb.Append(dtf.GetMonthName(d.Month))
                            End If
                        Case "s"c
                            sb.Append(d.Second.ToString(If(n >= 2, "00", "0"), CultureInfo.InvariantCulture))
                        Case "d"c
                            If n <= 2 Then
                                sb.Append(d.Day.ToString(If(n = 2, "00", "0"), CultureInfo.InvariantCulture))
                            ElseIf n = 3 Then
                                sb.Append(dtf.GetAbbreviatedDayName(d.DayOfWeek))
                            Else
                                sb.Append(dtf.GetDayName(d.DayOfWeek))
                            End If
                        Case "y"c
                            If n <= 2 Then
                                sb.Append((d.Year Mod 100).ToString("00", CultureInfo.InvariantCulture))
                            Else
                                sb.Append(d.Year.ToString("0000", CultureInfo.InvariantCulture))
                            End If
                    End Select
                    afterHour = (lc = "h"c)
                Else
                    sb.Append(c) : i += 1
                End If
            End While
            Return sb.ToString()
        End Function

    End Module

End Namespace
