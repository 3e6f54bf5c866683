' Stand-in for the 1-Wire API for .NET and for the 1-Wire devices, written for this project: the
' state arrays (SByte()) that readDevice hands out and writeDevice takes back. The layout is this
' stand-in's own: per family a list of fields (the device-file keys below), each an 8-byte double,
' first as edited by the setters, then as read. writeDevice stores the fields that differ from
' what was read (a latch, a resolution, A/D settings, mission settings); a DS2409 write follows
' the part's rule instead: switching a channel on turns the other off, switching one off turns
' both off.
Imports System.Collections.Generic

Namespace OneWireSim

    Friend Module SimState

        Public Function Fields(ByVal family As Integer) As String()
            Select Case family
                Case &H5, &H12, &H3A : Return {"level", "latch", "activity", "power"}
                Case &H29 : Return {"level", "latch", "activity", "power", "control"}
                Case &H1F : Return {"latch", "cmd"}
                Case &H10, &H22, &H28 : Return {"temp", "res"}
                Case &H1D : Return {"countA", "countB"}
                Case &H20 : Return {"ad0", "ad1", "ad2", "ad3", "res0", "res1", "res2", "res3", "range0", "range1", "range2", "range3"}
                Case &H21 : Return {"temp", "mission", "rate", "control", "alarmhigh", "alarmlow", "alarmhour", "alarmminute",
                                    "alarmsecond", "alarmday", "alarmfreq", "clockalarm", "clock", "clockrun", "startdelay"}
                Case &H26 : Return {"temp", "hum", "vdd", "vad", "vsens"}
                Case &H2C : Return {"wiper", "control"}
                Case &H30 : Return {"temp", "current"}
                Case &H41 : Return {"temp", "hum"}
            End Select
            Return New String() {}
        End Function

        Public Function DefaultValue(ByVal family As Integer, ByVal key As String) As Double
            Select Case key.ToLowerInvariant()
                Case "latch" : Return If(family = &H29, 255, 0)
                Case "power" : Return If(family = &H29 OrElse family = &H3A, 1, 0)
                Case "res" : Return If(family = &H10, 0.5, 0.0625)
                Case "res0", "res1", "res2", "res3" : Return 8
                Case "range0", "range1", "range2", "range3" : Return 5.12
                Case "rate" : Return 1
            End Select
            Return 0
        End Function

        ''' <summary>A snapshot of the device; every stepped reading advances by one.</summary>
        Public Function Read(ByVal d As SimDevice) As SByte()
            RequirePresent(d)
            If d.ReadNumber("readerror", 0) <> 0 Then Throw New com.dalsemi.onewire.OneWireException("CRC error reading " & d.Address)
            Dim f() As String = Fields(d.Family)
            Dim state(f.Length * 16 - 1) As SByte
            For i As Integer = 0 To f.Length - 1
                Dim v As Double = d.ReadNumber(f(i), DefaultValue(d.Family, f(i)))
                Put(state, i, v)
                Put(state, f.Length + i, v)
            Next
            Return state
        End Function

        Public Sub Write(ByVal d As SimDevice, ByVal state() As SByte)
            RequirePresent(d)
            Dim f() As String = Fields(d.Family)
            If state Is Nothing OrElse state.Length <> f.Length * 16 Then Throw New ArgumentException("state is not a state array of " & d.Address)
            If d.Family = &H1F Then
                Dim cmd As Integer = CInt(Take(state, 1))
                If cmd > 0 Then
                    d.SetNumber("latch", 1 << (cmd - 1))
                ElseIf cmd < 0 Then
                    d.SetNumber("latch", 0)
                End If
            Else
                For i As Integer = 0 To f.Length - 1
                    Dim v As Double = Take(state, i)
                    If v <> Take(state, f.Length + i) Then d.SetNumber(f(i), v)
                Next
            End If
            For i As Integer = 0 To f.Length - 1
                Put(state, f.Length + i, Take(state, i))
            Next
            SimBus.Flush()
        End Sub

        Public Function GetField(ByVal d As SimDevice, ByVal state() As SByte, ByVal key As String) As Double
            Return Take(state, IndexOf(d, state, key))
        End Function

        Public Sub SetField(ByVal d As SimDevice, ByVal state() As SByte, ByVal key As String, ByVal value As Double)
            Put(state, IndexOf(d, state, key), value)
        End Sub

        Public Sub RequirePresent(ByVal d As SimDevice)
            If Not SimBus.IsVisible(d) Then Throw New com.dalsemi.onewire.OneWireException("Device not present: " & d.Address)
        End Sub

        Private Function IndexOf(ByVal d As SimDevice, ByVal state() As SByte, ByVal key As String) As Integer
            Dim f() As String = Fields(d.Family)
            If state Is Nothing OrElse state.Length <> f.Length * 16 Then Throw New ArgumentException("state is not a state array of " & d.Address)
            Dim i As Integer = Array.FindIndex(f, Function(s) String.Equals(s, key, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New ArgumentException(key & " is not in the state of " & d.Address)
            Return i
        End Function

        Private Sub Put(ByVal state() As SByte, ByVal index As Integer, ByVal v As Double)
            Dim b() As Byte = BitConverter.GetBytes(v)
            For j As Integer = 0 To 7
                state(index * 8 + j) = CSByte(If(b(j) > 127, CInt(b(j)) - 256, CInt(b(j))))
            Next
        End Sub

        Private Function Take(ByVal state() As SByte, ByVal index As Integer) As Double
            Dim b(7) As Byte
            For j As Integer = 0 To 7
                b(j) = CByte(CInt(state(index * 8 + j)) And &HFF)
            Next
            Return BitConverter.ToDouble(b, 0)
        End Function

    End Module

End Namespace
