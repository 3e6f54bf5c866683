Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program once through its own Load, against the sample bus and settings from stubs/,
''' and keeps every xAP datagram it sends.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    ''' <summary>Ports from TEST_PORT_BASE (default 13600), so that test runs side by side do not meet.</summary>
    Public Shared ReadOnly PortBase As Integer = CInt(Val(If(Environment.GetEnvironmentVariable("TEST_PORT_BASE"), "13600")))
    Public Shared ReadOnly XapListenPort As Integer = PortBase + 39
    Public Shared ReadOnly XapSendPort As Integer = PortBase + 40
    Public Shared ReadOnly HttpPort As Integer = PortBase + 14

    Friend ReadOnly Form As xap1Wire
    ''' <summary>The log as it stood when Load returned.</summary>
    Public ReadOnly StartLog As String
    Public ReadOnly StartedAt As Date = Now
    Private ReadOnly oListener As UdpClient
    Private ReadOnly oReceived As New List(Of String)

    Public Sub New()
        Dim sBase As String = AppDomain.CurrentDomain.BaseDirectory
        For Each sFolder As String In {"Config", "Data"}
            If Directory.Exists(Path.Combine(sBase, sFolder)) Then Directory.Delete(Path.Combine(sBase, sFolder), True)
        Next
        Directory.CreateDirectory(Path.Combine(sBase, "Config"))
        File.WriteAllText(Path.Combine(sBase, "Config", "xapmcs1Wire.ini"),
            File.ReadAllText(Path.Combine(sBase, "xapmcs1Wire.ini")).Replace("HTTPPort=""8014""", "HTTPPort=""" & HttpPort & """"))
        Environment.SetEnvironmentVariable("ONEWIRE_DEVICE_FILE", Path.Combine(sBase, "sample.devices"))
        Environment.SetEnvironmentVariable("XAP_LISTEN_PORT", CStr(XapListenPort))
        Environment.SetEnvironmentVariable("XAP_SEND_PORT", CStr(XapSendPort))
        oListener = New UdpClient(New IPEndPoint(IPAddress.Loopback, XapSendPort))
        Dim t As New Thread(AddressOf Listen)
        t.IsBackground = True
        t.Start()
        Form = New xap1Wire()
        Form.xap1Wire_Load(Form, EventArgs.Empty)
        Dim sLog As String = Path.Combine(sBase, "Data", "syneTec.txt")
        StartLog = If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Sub

    Private Sub Listen()
        Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
        Try
            Do
                Dim b As Byte() = oListener.Receive(oFrom)
                SyncLock oReceived
                    oReceived.Add(Text.Encoding.ASCII.GetString(b))
                End SyncLock
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The datagrams received since message number iFrom that contain every part.</summary>
    Public Function Sent(ByVal iFrom As Integer, ParamArray sParts() As String) As List(Of String)
        Dim oFound As New List(Of String)
        SyncLock oReceived
            For Each sMessage As String In oReceived.Skip(iFrom)
                If sParts.All(Function(p) sMessage.IndexOf(p, StringComparison.OrdinalIgnoreCase) >= 0) Then oFound.Add(sMessage)
            Next
        End SyncLock
        Return oFound
    End Function

    ''' <summary>Waits up to five seconds for a datagram with every part.</summary>
    Public Function WaitSent(ByVal iFrom As Integer, ParamArray sParts() As String) As String
        Dim dEnd As Date = Now.AddSeconds(5)
        Do
            Dim oFound As List(Of String) = Sent(iFrom, sParts)
            If oFound.Count > 0 Then Return oFound(0)
            Thread.Sleep(50)
        Loop While Now < dEnd
        Return Nothing
    End Function

    Public ReadOnly Property Count As Integer
        Get
            SyncLock oReceived
                Return oReceived.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>Hands a received xAP message to the program as the host does.</summary>
    Public Sub Receive(ByVal sMessage As String)
        Form.xAPMessage(New xapHTTPTray.XapMessage(sMessage))
    End Sub

    ''' <summary>A page as the host asks the program for it.</summary>
    Public Function Page(ByVal sPath As String, Optional ByVal sPost As String = "") As String
        Return Form.SendPage(New xapHTTPTray.Request(sPost), sPath)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oListener.Close()
    End Sub
End Class

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
