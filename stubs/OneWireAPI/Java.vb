' Stand-in for the 1-Wire API for .NET (its java.util.Enumeration), written for this project.
' The 1-Wire API and the 1-Wire devices cannot be had here; this folder is a plain stand-in that
' simulates a bus read from a device file (see sample.devices). Only what the program calls.
Namespace java.util

    ''' <summary>
    ''' The enumeration the API hands out for adapters and port names (CommPorts.PollPorts).
    ''' </summary>
    Public Interface Enumeration
        Function hasMoreElements() As Boolean
        Function nextElement() As Object
    End Interface

End Namespace
