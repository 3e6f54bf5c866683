' Stand-in for the 1-Wire API for .NET (namespace com.dalsemi.onewire.utils) and the simulated
' 1-Wire devices behind it, written for this project. CommPort.Output.vb and
' CommPort.AlarmsAndCommands.vb import this namespace but call nothing in it; this one type is here
' only so that the namespace exists.
Namespace com.dalsemi.onewire.utils

    Public NotInheritable Class Address
        Private Sub New()
        End Sub
    End Class

End Namespace
