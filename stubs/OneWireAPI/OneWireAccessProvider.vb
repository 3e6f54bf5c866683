' Stand-in for the 1-Wire API for .NET and the 1-Wire devices, written for this project (skeleton).
Namespace com.dalsemi.onewire
    Public Class OneWireException
        Inherits System.Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
    Public Class OneWireAccessProvider
        Public Shared Function getProperty(ByVal name As String) As String
            Return Nothing
        End Function
        Public Shared Function enumerateAllAdapters() As java.util.Enumeration
            Throw New System.NotImplementedException()
        End Function
        Public Shared Function getAdapter(ByVal adapterName As String, ByVal portName As String) As com.dalsemi.onewire.adapter.DSPortAdapter
            Throw New System.NotImplementedException()
        End Function
        Public Shared Function getDefaultAdapter() As com.dalsemi.onewire.adapter.DSPortAdapter
            Throw New System.NotImplementedException()
        End Function
    End Class
End Namespace
Namespace com.dalsemi.onewire.adapter
    Public Class DSPortAdapter
        Public Function getAdapterName() As String
            Throw New System.NotImplementedException()
        End Function
        Public Function getPortNames() As java.util.Enumeration
            Throw New System.NotImplementedException()
        End Function
        Public Function beginExclusive(ByVal blocking As Boolean) As Boolean
            Throw New System.NotImplementedException()
        End Function
        Public Sub endExclusive()
        End Sub
        Public Sub setSearchAllDevices()
        End Sub
        Public Sub setSearchOnlyAlarmingDevices()
        End Sub
        Public Sub targetAllFamilies()
        End Sub
        Public Sub targetFamily(ByVal family As Integer)
        End Sub
        Public Sub excludeFamily(ByVal family As Integer)
        End Sub
        Public Function findFirstDevice() As Boolean
            Throw New System.NotImplementedException()
        End Function
        Public Function findNextDevice() As Boolean
            Throw New System.NotImplementedException()
        End Function
        Public Function getAddressAsString() As String
            Throw New System.NotImplementedException()
        End Function
        Public Function getDeviceContainer(ByVal address As String) As com.dalsemi.onewire.container.OneWireContainer
            Throw New System.NotImplementedException()
        End Function
        Public Function isPresent(ByVal address As String) As Boolean
            Throw New System.NotImplementedException()
        End Function
        Public Function isAlarming(ByVal address As String) As Boolean
            Throw New System.NotImplementedException()
        End Function
        Public Function [select](ByVal address As String) As Boolean
            Throw New System.NotImplementedException()
        End Function
        Public Function reset() As Integer
            Throw New System.NotImplementedException()
        End Function
        Public Sub setSpeed(ByVal speed As Integer)
        End Sub
        Public Sub putByte(ByVal b As Integer)
        End Sub
        Public Function getByte() As Integer
            Throw New System.NotImplementedException()
        End Function
        Public Sub putBit(ByVal bit As Boolean)
        End Sub
        Public Function getBit() As Boolean
            Throw New System.NotImplementedException()
        End Function
    End Class
End Namespace
