' Stand-in for the 1-Wire API for .NET (namespaces com.dalsemi.onewire and
' com.dalsemi.onewire.adapter) and for the 1-Wire adapters and devices, written for this project.
' The adapters and ports are those of the device file named by ONEWIRE_DEVICE_FILE (see
' sample.devices); with no file there are none. Only the members the program calls.
Imports System.Collections.Generic
Imports OneWireSim

Namespace com.dalsemi.onewire

    Public Class OneWireException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class OneWireAccessProvider

        ''' <summary>
        ''' "onewire.adapter.default": the first adapter's name, "onewire.port.default": its first
        ''' port; "{&lt;NA&gt;}" and "&lt;NA&gt;" when there is none (what the program takes as none).
        ''' </summary>
        Public Shared Function getProperty(ByVal propName As String) As String
            SyncLock SimBus.Gate
                SimBus.EnsureLoaded()
                Dim first As SimAdapterDef = If(SimBus.Adapters.Count > 0, SimBus.Adapters(0), Nothing)
                Select Case propName
                    Case "onewire.adapter.default"
                        Return If(first Is Nothing, "{<NA>}", first.Name)
                    Case "onewire.port.default"
                        Return If(first Is Nothing, "<NA>", first.Ports(0))
                End Select
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>One adapter per adapter line of the device file, in file order.</summary>
        Public Shared Function enumerateAllAdapters() As java.util.Enumeration
            Dim list As New List(Of Object)
            SyncLock SimBus.Gate
                SimBus.EnsureLoaded()
                For Each a As SimAdapterDef In SimBus.Adapters
                    list.Add(AdapterFor(a, a.Ports(0)))
                Next
            End SyncLock
            Return New SimEnumeration(list)
        End Function

        ''' <summary>
        ''' The adapter on that port; names compare without braces and case. Throws for an unknown
        ''' adapter or port. The same port always gives the same adapter object.
        ''' </summary>
        Public Shared Function getAdapter(ByVal adapterName As String, ByVal portName As String) As com.dalsemi.onewire.adapter.DSPortAdapter
            SyncLock SimBus.Gate
                SimBus.EnsureLoaded()
                Dim wanted As String = Bare(adapterName)
                For Each a As SimAdapterDef In SimBus.Adapters
                    If String.Equals(Bare(a.Name), wanted, StringComparison.OrdinalIgnoreCase) Then
                        For Each p As String In a.Ports
                            If String.Equals(p, portName, StringComparison.OrdinalIgnoreCase) Then Return AdapterFor(a, p)
                        Next
                    End If
                Next
            End SyncLock
            Throw New OneWireException("No adapter " & adapterName & " on port " & portName)
        End Function

        ''' <summary>The first adapter on its first port; throws when the file names none.</summary>
        Public Shared Function getDefaultAdapter() As com.dalsemi.onewire.adapter.DSPortAdapter
            SyncLock SimBus.Gate
                SimBus.EnsureLoaded()
                If SimBus.Adapters.Count > 0 Then Return AdapterFor(SimBus.Adapters(0), SimBus.Adapters(0).Ports(0))
            End SyncLock
            Throw New OneWireException("No default adapter")
        End Function

        Private Shared Function Bare(ByVal name As String) As String
            Return If(name, "").Replace("{", "").Replace("}", "").Trim()
        End Function

        Private Shared Function AdapterFor(ByVal a As SimAdapterDef, ByVal port As String) As com.dalsemi.onewire.adapter.DSPortAdapter
            Dim key As String = a.Name & "|" & port
            Dim result As com.dalsemi.onewire.adapter.DSPortAdapter = Nothing
            If Not SimBus.AdapterCache.TryGetValue(key, result) Then
                result = New com.dalsemi.onewire.adapter.DSPortAdapter(a, SimBus.Ports(port))
                SimBus.AdapterCache.Add(key, result)
            End If
            Return result
        End Function
    End Class

End Namespace

Namespace com.dalsemi.onewire.adapter

    ''' <summary>
    ''' One adapter on one port. The search state (families, alarming-only, position) belongs to
    ''' this object; devices, selection and exclusive use belong to the port.
    ''' </summary>
    Public Class DSPortAdapter
        Private ReadOnly def As SimAdapterDef
        Private ReadOnly port As SimPort
        Private ReadOnly includeFamilies As New List(Of Integer)
        Private ReadOnly excludeFamilies As New List(Of Integer)
        Private onlyAlarming As Boolean
        Private found As New List(Of SimDevice)
        Private foundIndex As Integer = -1

        Friend Sub New(ByVal adapterDef As SimAdapterDef, ByVal adapterPort As SimPort)
            def = adapterDef
            port = adapterPort
        End Sub

        Public Function getAdapterName() As String
            Return def.Name
        End Function

        Public Function getPortNames() As java.util.Enumeration
            Return New SimEnumeration(New List(Of Object)(def.Ports))
        End Function

        ''' <summary>
        ''' Takes the port for this thread (again if it already has it). A port held by another
        ''' thread is waited for, 10 seconds at most when blocking, after which False is returned.
        ''' </summary>
        Public Function beginExclusive(ByVal blocking As Boolean) As Boolean
            Dim me_ As System.Threading.Thread = System.Threading.Thread.CurrentThread
            Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(10)
            SyncLock port.ExclusiveGate
                Do
                    If port.Owner Is Nothing OrElse port.Owner Is me_ Then
                        port.Owner = me_
                        Return True
                    End If
                    Dim left As TimeSpan = deadline - DateTime.UtcNow
                    If Not blocking OrElse left <= TimeSpan.Zero Then Return False
                    System.Threading.Monitor.Wait(port.ExclusiveGate, left)
                Loop
            End SyncLock
        End Function

        Public Sub endExclusive()
            SyncLock port.ExclusiveGate
                If port.Owner Is System.Threading.Thread.CurrentThread Then
                    port.Owner = Nothing
                    System.Threading.Monitor.PulseAll(port.ExclusiveGate)
                End If
            End SyncLock
            SyncLock SimBus.Gate
                SimBus.Flush()
            End SyncLock
        End Sub

        ''' <summary>A simulated port is never held open, so there is nothing to free.</summary>
        Public Sub freePort()
        End Sub

        Public Sub setSearchAllDevices()
            onlyAlarming = False
        End Sub

        ''' <summary>The search then finds only devices whose key alarm reads 1.</summary>
        Public Sub setSearchOnlyAlarmingDevices()
            onlyAlarming = True
        End Sub

        Public Sub targetAllFamilies()
            includeFamilies.Clear()
            excludeFamilies.Clear()
        End Sub

        Public Sub targetFamily(ByVal family As Integer)
            If Not includeFamilies.Contains(family) Then includeFamilies.Add(family)
        End Sub

        Public Sub excludeFamily(ByVal family As Integer)
            If Not excludeFamilies.Contains(family) Then excludeFamilies.Add(family)
        End Sub

        ''' <summary>Devices seen now (trunk, and branches switched on), in file order.</summary>
        Public Function findFirstDevice() As Boolean
            SyncLock SimBus.Gate
                found = New List(Of SimDevice)
                For Each d As SimDevice In port.Devices
                    If Not SimBus.IsVisible(d) Then Continue For
                    If includeFamilies.Count > 0 AndAlso Not includeFamilies.Contains(d.Family) Then Continue For
                    If excludeFamilies.Contains(d.Family) Then Continue For
                    If onlyAlarming AndAlso d.PeekNumber("alarm", 0) = 0 Then Continue For
                    found.Add(d)
                Next
                foundIndex = 0
                Return found.Count > 0
            End SyncLock
        End Function

        Public Function findNextDevice() As Boolean
            If SimBus.SearchFails Then Throw New com.dalsemi.onewire.OneWireException("Search failed")
            If foundIndex < 0 OrElse foundIndex >= found.Count Then Return False
            foundIndex += 1
            Return foundIndex < found.Count
        End Function

        Public Function getAddressAsString() As String
            If foundIndex < 0 OrElse foundIndex >= found.Count Then Return Nothing
            Return found(foundIndex).Address
        End Function

        ''' <summary>The container of the address's family (one per device).</summary>
        Public Function getDeviceContainer(ByVal address As String) As com.dalsemi.onewire.container.OneWireContainer
            SyncLock SimBus.Gate
                Return SimBus.ContainerFor(port, address)
            End SyncLock
        End Function

        ''' <summary>True when the device is seen now; it is then also selected for byte traffic.</summary>
        Public Function isPresent(ByVal address As String) As Boolean
            Return [select](address)
        End Function

        ''' <summary>Reads (and steps) the device's key alarm.</summary>
        Public Function isAlarming(ByVal address As String) As Boolean
            SyncLock SimBus.Gate
                Dim d As SimDevice = SimBus.FindDevice(port, address)
                If d Is Nothing OrElse Not SimBus.IsVisible(d) Then Return False
                Return d.ReadNumber("alarm", 0) <> 0
            End SyncLock
        End Function

        Public Function [select](ByVal address As String) As Boolean
            SyncLock SimBus.Gate
                Dim d As SimDevice = SimBus.FindDevice(port, address)
                If d Is Nothing OrElse Not SimBus.IsVisible(d) Then Return False
                SimProtocol.SelectDevice(port, d)
                Return True
            End SyncLock
        End Function

        ''' <summary>Ends the command under way; the selected device stays selected.</summary>
        Public Function reset() As Integer
            SyncLock SimBus.Gate
                SimProtocol.ResetCommand(port.Current)
                SimBus.Flush()
                Return 1
            End SyncLock
        End Function

        Public Sub setSpeed(ByVal speed As Integer)
        End Sub

        Public Sub putByte(ByVal b As Integer)
            SyncLock SimBus.Gate
                SimProtocol.PutByte(port, b)
            End SyncLock
        End Sub

        Public Function getByte() As Integer
            SyncLock SimBus.Gate
                Return SimProtocol.GetByte(port)
            End SyncLock
        End Function

        Public Sub putBit(ByVal bitValue As Boolean)
            SyncLock SimBus.Gate
                SimProtocol.PutBit(port, bitValue)
            End SyncLock
        End Sub

        Public Function getBit() As Boolean
            SyncLock SimBus.Gate
                Return SimProtocol.GetBit(port)
            End SyncLock
        End Function
    End Class

End Namespace

Namespace OneWireSim

    Friend Class SimEnumeration
        Implements java.util.Enumeration
        Private ReadOnly items As List(Of Object)
        Private index As Integer

        Public Sub New(ByVal list As List(Of Object))
            items = list
        End Sub

        Public Function hasMoreElements() As Boolean Implements java.util.Enumeration.hasMoreElements
            Return index < items.Count
        End Function

        Public Function nextElement() As Object Implements java.util.Enumeration.nextElement
            If index >= items.Count Then Throw New InvalidOperationException("No more elements")
            index += 1
            Return items(index - 1)
        End Function
    End Class

End Namespace
