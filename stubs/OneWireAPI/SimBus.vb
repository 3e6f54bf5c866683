' Stand-in for the 1-Wire API for .NET and for the 1-Wire devices, written for this project: the
' simulated bus behind it. The adapters, ports and devices, with their raw readings, come from the
' plain-text device file named by the environment variable ONEWIRE_DEVICE_FILE (format: see the
' comment at the top of sample.devices). No variable or no file means no adapters.
' The bus only stores and returns device state and keeps what is written; every reported value is
' computed by the program's own code.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace OneWireSim

    ''' <summary>
    ''' One reading: a single value, or values separated by "|" that are returned in turn, one
    ''' per read of the device (wrapping round; a DS2423 count drops what it has read, so the last
    ''' one holds). A write replaces it with one fixed value.
    ''' </summary>
    Friend Class SimValue
        Private items() As String
        Private index As Integer

        Public Sub New(ByVal text As String)
            items = text.Split("|"c)
        End Sub

        Public Function Peek() As String
            Return items(index)
        End Function

        Public Function Read() As String
            Dim v As String = items(index)
            index = (index + 1) Mod items.Length
            Return v
        End Function

        Public Function ReadOn() As String
            Dim v As String = items(0)
            If items.Length > 1 Then items = items.Skip(1).ToArray() : SimBus.Dirty = True
            Return v
        End Function

        Public Sub SetValue(ByVal v As String)
            items = New String() {v}
            index = 0
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join("|", items)
        End Function
    End Class

    Friend Class SimAdapterDef
        Public Name As String
        Public Ports As New List(Of String)
    End Class

    ''' <summary>
    ''' One port of an adapter: its devices in file order, the device last selected for byte
    ''' traffic, and the exclusive-use owner.
    ''' </summary>
    Friend Class SimPort
        Public Name As String
        Public Devices As New List(Of SimDevice)
        Public Current As SimDevice
        Public Baro As New SimBaro
        Public Owner As System.Threading.Thread
        Public ReadOnly ExclusiveGate As New Object
    End Class

    Friend Class SimDevice
        Public Address As String
        Public Family As Integer
        Public Port As SimPort
        ''' <summary>Hub address when the device sits on a hub branch, else Nothing.</summary>
        Public HubAddress As String
        ''' <summary>DS2409: 0 main, 1 aux. HB hub (EF): channel 0 to 3.</summary>
        Public HubBranch As Integer
        Public ReadOnly Values As New Dictionary(Of String, SimValue)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Keys As New List(Of String)

        ' Byte-protocol state (see SimProtocol).
        Public Mode As String = ""
        Public Args As New List(Of Integer)
        Public Replies As New Queue(Of Integer)
        Public RegAddress As Integer
        Public Lcd As SimLcd

        Public Function Peek(ByVal key As String, ByVal def As String) As String
            Dim v As SimValue = Nothing
            If Values.TryGetValue(key, v) Then Return v.Peek()
            Return def
        End Function

        Public Function Read(ByVal key As String, ByVal def As String) As String
            Dim v As SimValue = Nothing
            If Values.TryGetValue(key, v) Then Return If(Family = &H1D, v.ReadOn(), v.Read())
            Return def
        End Function

        Public Sub SetValue(ByVal key As String, ByVal value As String)
            Dim v As SimValue = Nothing
            If Values.TryGetValue(key, v) Then
                If v.ToString() = value Then Return
                v.SetValue(value)
            Else
                Values.Add(key, New SimValue(value))
                Keys.Add(key)
            End If
            SimBus.Dirty = True
        End Sub

        Public Sub SetNumber(ByVal key As String, ByVal value As Double)
            SetValue(key, SimBus.NumText(value))
        End Sub

        Public Function PeekNumber(ByVal key As String, ByVal def As Double) As Double
            Return SimBus.ToNumber(Peek(key, Nothing), def)
        End Function

        Public Function ReadNumber(ByVal key As String, ByVal def As Double) As Double
            Return SimBus.ToNumber(Read(key, Nothing), def)
        End Function
    End Class

    ''' <summary>
    ''' The whole simulated bus, loaded once from ONEWIRE_DEVICE_FILE. DeviceValue, SetDeviceValue,
    ''' Reload and SearchFails are for tests; with ONEWIRE_STATE_FILE set, the current state of
    ''' every device (written latches, wiper, LCD text, counts, ...) is also written there, in the
    ''' device-file format, after each change, and a later start loads that file in place of
    ''' ONEWIRE_DEVICE_FILE when it is there.
    ''' </summary>
    Public NotInheritable Class SimBus
        Friend Shared ReadOnly Gate As New Object
        Friend Shared Adapters As New List(Of SimAdapterDef)
        Friend Shared Ports As New Dictionary(Of String, SimPort)(StringComparer.OrdinalIgnoreCase)
        Friend Shared AdapterCache As New Dictionary(Of String, com.dalsemi.onewire.adapter.DSPortAdapter)(StringComparer.OrdinalIgnoreCase)
        Friend Shared Containers As New Dictionary(Of SimDevice, com.dalsemi.onewire.container.OneWireContainer)
        Friend Shared Dirty As Boolean
        ''' <summary>For tests: while True, findNextDevice fails as on a lost bus.</summary>
        Public Shared SearchFails As Boolean
        Private Shared loaded As Boolean

        Private Sub New()
        End Sub

        ''' <summary>Current value of one reading or written setting of a device, or Nothing.</summary>
        Public Shared Function DeviceValue(ByVal address As String, ByVal key As String) As String
            SyncLock Gate
                EnsureLoaded()
                For Each p As SimPort In Ports.Values
                    For Each d As SimDevice In p.Devices
                        If String.Equals(d.Address, address, StringComparison.OrdinalIgnoreCase) Then Return d.Peek(key, Nothing)
                    Next
                Next
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>Sets one reading of a device, as its key in the device file does.</summary>
        Public Shared Sub SetDeviceValue(ByVal address As String, ByVal key As String, ByVal value As String)
            SyncLock Gate
                EnsureLoaded()
                For Each p As SimPort In Ports.Values
                    Dim d As SimDevice = FindDevice(p, address)
                    If d IsNot Nothing Then d.SetValue(key, value)
                Next
            End SyncLock
        End Sub

        ''' <summary>Forgets the bus; the next API call reads ONEWIRE_DEVICE_FILE again.</summary>
        Public Shared Sub Reload()
            SyncLock Gate
                loaded = False
                Adapters = New List(Of SimAdapterDef)
                Ports = New Dictionary(Of String, SimPort)(StringComparer.OrdinalIgnoreCase)
                AdapterCache = New Dictionary(Of String, com.dalsemi.onewire.adapter.DSPortAdapter)(StringComparer.OrdinalIgnoreCase)
                Containers = New Dictionary(Of SimDevice, com.dalsemi.onewire.container.OneWireContainer)
                Dirty = False
            End SyncLock
        End Sub

        Friend Shared Sub EnsureLoaded()
            If loaded Then Return
            loaded = True
            Dim path As String = Environment.GetEnvironmentVariable("ONEWIRE_DEVICE_FILE")
            Dim state As String = Environment.GetEnvironmentVariable("ONEWIRE_STATE_FILE")
            If Not String.IsNullOrEmpty(state) AndAlso File.Exists(state) Then path = state
            If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return
            Dim lineNo As Integer = 0
            For Each raw As String In File.ReadAllLines(path)
                lineNo += 1
                Dim line As String = raw.Trim()
                If line = "" OrElse line.StartsWith("#") Then Continue For
                Dim t As List(Of String) = Tokens(line)
                Select Case t(0).ToLowerInvariant()
                    Case "adapter"
                        If t.Count < 3 Then Throw New FormatException(path & " line " & lineNo & ": adapter NAME PORT...")
                        Dim a As New SimAdapterDef With {.Name = t(1)}
                        For i As Integer = 2 To t.Count - 1
                            a.Ports.Add(t(i))
                            If Not Ports.ContainsKey(t(i)) Then Ports.Add(t(i), New SimPort With {.Name = t(i)})
                        Next
                        Adapters.Add(a)
                    Case "device"
                        If t.Count < 3 OrElse Not Ports.ContainsKey(t(1)) Then Throw New FormatException(path & " line " & lineNo & ": device PORT ADDRESS key=value..., PORT from an adapter line above")
                        Dim d As New SimDevice With {.Port = Ports(t(1)), .Address = t(2).ToUpperInvariant()}
                        If d.Address.Length <> 16 Then Throw New FormatException(path & " line " & lineNo & ": the address needs 16 hex characters")
                        d.Family = Convert.ToInt32(d.Address.Substring(14, 2), 16)
                        For i As Integer = 3 To t.Count - 1
                            Dim eq As Integer = t(i).IndexOf("="c)
                            If eq <= 0 Then Throw New FormatException(path & " line " & lineNo & ": key=value expected: " & t(i))
                            Dim key As String = t(i).Substring(0, eq)
                            Dim value As String = t(i).Substring(eq + 1)
                            If key.Equals("hub", StringComparison.OrdinalIgnoreCase) Then
                                Dim parts() As String = value.Split(":"c)
                                d.HubAddress = parts(0).ToUpperInvariant()
                                Select Case parts(1).ToLowerInvariant()
                                    Case "main" : d.HubBranch = 0
                                    Case "aux" : d.HubBranch = 1
                                    Case Else : d.HubBranch = CInt(parts(1))
                                End Select
                            Else
                                d.Values(key) = New SimValue(value)
                                If Not d.Keys.Contains(key) Then d.Keys.Add(key)
                            End If
                        Next
                        If d.Family = &H29 AndAlso d.Values.ContainsKey("lcd") Then d.Lcd = New SimLcd(d)
                        d.Port.Devices.Add(d)
                    Case Else
                        Throw New FormatException(path & " line " & lineNo & ": line must start with adapter or device")
                End Select
            Next
        End Sub

        ''' <summary>Splits on blanks; "double quotes" keep blanks inside one token.</summary>
        Private Shared Function Tokens(ByVal line As String) As List(Of String)
            Dim result As New List(Of String)
            Dim sb As New StringBuilder
            Dim quoted As Boolean = False
            Dim any As Boolean = False
            For Each ch As Char In line
                If ch = """"c Then
                    quoted = Not quoted : any = True
                ElseIf Char.IsWhiteSpace(ch) AndAlso Not quoted Then
                    If any Then result.Add(sb.ToString()) : sb.Clear() : any = False
                Else
                    sb.Append(ch) : any = True
                End If
            Next
            If any Then result.Add(sb.ToString())
            Return result
        End Function

        Friend Shared Function FindDevice(ByVal port As SimPort, ByVal address As String) As SimDevice
            If port Is Nothing OrElse address Is Nothing Then Return Nothing
            For Each d As SimDevice In port.Devices
                If String.Equals(d.Address, address, StringComparison.OrdinalIgnoreCase) Then Return d
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Trunk devices are always seen; a device on a hub branch only while its hub is seen and
        ''' that branch is on (DS2409 latch bit 0 main / 1 aux, HB hub "active" bit of the channel).
        ''' </summary>
        Friend Shared Function IsVisible(ByVal d As SimDevice) As Boolean
            Dim depth As Integer = 0
            Do While d IsNot Nothing AndAlso d.Port IsNot Nothing
                If d.HubAddress Is Nothing Then Return True
                Dim hub As SimDevice = FindDevice(d.Port, d.HubAddress)
                If hub Is Nothing Then Return False
                Dim bits As Integer
                If hub.Family = &H1F Then
                    bits = CInt(hub.PeekNumber("latch", 0))
                ElseIf hub.Family = &HEF Then
                    bits = CInt(hub.PeekNumber("active", 0))
                Else
                    Return False
                End If
                If (bits And (1 << d.HubBranch)) = 0 Then Return False
                d = hub
                depth += 1
                If depth > 16 Then Return False
            Loop
            Return False
        End Function

        Friend Shared Function ContainerFor(ByVal port As SimPort, ByVal address As String) As com.dalsemi.onewire.container.OneWireContainer
            Dim d As SimDevice = FindDevice(port, address)
            If d Is Nothing Then
                ' An address not on this port: a container whose device is never present.
                d = New SimDevice With {.Address = address.ToUpperInvariant()}
                If d.Address.Length = 16 Then d.Family = Convert.ToInt32(d.Address.Substring(14, 2), 16)
                Return com.dalsemi.onewire.container.OneWireContainer.Create(d)
            End If
            Dim c As com.dalsemi.onewire.container.OneWireContainer = Nothing
            If Not Containers.TryGetValue(d, c) Then
                c = com.dalsemi.onewire.container.OneWireContainer.Create(d)
                Containers.Add(d, c)
            End If
            Return c
        End Function

        Friend Shared Function ToNumber(ByVal s As String, ByVal def As Double) As Double
            If s Is Nothing Then Return def
            s = s.Trim()
            If s = "" Then Return def
            If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToInt64(s.Substring(2), 16)
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0
            Return Double.Parse(s, CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function NumText(ByVal v As Double) As String
            Return v.ToString("R", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Writes ONEWIRE_STATE_FILE when something changed since the last write.</summary>
        Friend Shared Sub Flush()
            If Not Dirty Then Return
            Dirty = False
            Dim path As String = Environment.GetEnvironmentVariable("ONEWIRE_STATE_FILE")
            If String.IsNullOrEmpty(path) Then Return
            Dim sb As New StringBuilder
            sb.AppendLine("# Current state of the simulated 1-Wire bus (stand-in for the 1-Wire API), " & DateTime.Now.ToString("s", CultureInfo.InvariantCulture))
            For Each a As SimAdapterDef In Adapters
                sb.AppendLine("adapter " & a.Name & " " & String.Join(" ", a.Ports))
            Next
            For Each p As SimPort In Ports.Values
                For Each d As SimDevice In p.Devices
                    sb.Append("device " & p.Name & " " & d.Address)
                    If d.HubAddress IsNot Nothing Then
                        Dim branch As String = CStr(d.HubBranch)
                        If d.HubAddress.EndsWith("1F") Then branch = If(d.HubBranch = 0, "main", "aux")
                        sb.Append(" hub=" & d.HubAddress & ":" & branch)
                    End If
                    For Each k As String In d.Keys
                        Dim v As String = d.Values(k).ToString()
                        If v = "" OrElse v.IndexOf(" "c) >= 0 Then v = """" & v.Replace("""", "'") & """"
                        sb.Append(" " & k & "=" & v)
                    Next
                    sb.AppendLine()
                Next
            Next
            Try
                File.WriteAllText(path, sb.ToString())
            Catch ex As IOException
                ' The state file is only a view; a failed write is tried again on the next change.
                Dirty = True
            End Try
        End Sub
    End Class

End Namespace
