' Stand-in for the host library xapHTTPTray, written for this project (the original cannot be had).
' Ini files, logs, a small HTTP server on 127.0.0.1, xAP over UDP, the HTML helpers and StringItem.
' The tray calls are plain stand-ins: there is no tray here; a number typed on standard input
' stands in for a click on the tray menu (ReadTray). No member throws.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading

Namespace xapHTTPTray
    ''' <summary>
    ''' Startup calls Shutdown, keeps the host form, starts one standard-input reader per object, a
    ''' loopback HTTP listener on the form's httpport (8014 when not positive) and a loopback UDP
    ''' listener on XAP_LISTEN_PORT. Each HTTP connection runs on the thread pool: its head (at most
    ''' 65536 bytes) and Content-Length body become a Request passed, with the unescaped path using
    ''' backslashes, to the form's SendPage under oHttpLock, and the result goes back as HTTP/1.0
    ''' 200. Each datagram becomes an XapMessage for the form's xAPMessage under oXapLock. The form
    ''' is reached only by reflection through CallForm. Shutdown flushes ini settings and closes
    ''' both sockets, which ends both receive loops.
    ''' </summary>
    Public Class Application
        ''' <summary>The log that the /mess page shows, under AppPath.</summary>
        Private Const LOG_FILE As String = "syneTec.txt"
        ''' <summary>The page drops the first five characters of each log line: this is what it drops.</summary>
        Private Const LOG_PREFIX As String = "LOG: "

        Private Shared ReadOnly oLogLock As New Object

        Private oForm As Object
        Private oHttp As TcpListener
        Private oUdp As UdpClient
        Private oTray As Thread
        ''' <summary>HTTP requests go to the form one at a time, and so do xAP messages.</summary>
        Private ReadOnly oHttpLock As New Object
        Private ReadOnly oXapLock As New Object

        ' The constructor does no work.
        Public Sub New()
        End Sub

#Region "Environment"
        Public Function GetThisComputer() As String
            Try
                Return Environment.MachineName
            Catch ex As Exception
                Return "localhost"
            End Try
        End Function

        ''' <summary>The program's folder: the folder that holds the program.</summary>
        Public Function GetAppPath() As String
            Try
                Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar)
            Catch ex As Exception
                Return "."
            End Try
        End Function
#End Region

#Region "Ini files"
        ''' <summary>The value as written; sDefault only when the file, section or key is missing.</summary>
        Public Function GetIniSetting(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String, ByVal sFile As String) As String
            Try
                Return IniCache.GetValue(sSection, sKey, sDefault, sFile)
            Catch ex As Exception
                Return sDefault
            End Try
        End Function

        ''' <summary>oValue may be a number; it is stored as CStr gives it. Written to disk at once.</summary>
        Public Sub SaveINISetting(ByVal sSection As String, ByVal sKey As String, ByVal oValue As Object, ByVal sFile As String)
            Try
                Dim sValue As String = ""
                If oValue IsNot Nothing AndAlso Not IsDBNull(oValue) Then sValue = CStr(oValue)
                IniCache.SetValue(sSection, sKey, sValue, sFile)
            Catch ex As Exception
                Writelog("xapHTTPTray", "SaveINISetting " & ex.Message)
            End Try
        End Sub

        ''' <summary>The section's "key=value" entries joined by vbNullChar; "" when missing or empty.</summary>
        Public Function GetINISection(ByVal sSection As String, ByVal sFile As String) As String
            Try
                Return IniCache.GetSection(sSection, sFile)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Sub ClearIniSection(ByVal sSection As String, ByVal sFile As String)
            Try
                IniCache.ClearSection(sSection, sFile)
            Catch ex As Exception
                Writelog("xapHTTPTray", "ClearIniSection " & ex.Message)
            End Try
        End Sub

        Public Sub FlushIniCache()
            Try
                IniCache.Flush()
            Catch ex As Exception
            End Try
        End Sub
#End Region

#Region "Logs"
        ''' <summary>
        ''' Appends "LOG: yyyy-MM-dd HH:mm:ss | source | message" and CRLF to AppPath/Data/syneTec.txt.
        ''' </summary>
        Public Sub Writelog(ByVal sSource As String, ByVal sMessage As String)
            AppendLine(LOG_FILE, LOG_PREFIX & Stamp() & " | " & OneLine(sSource) & " | " & OneLine(sMessage))
        End Sub

        ''' <summary>Appends "yyyy-MM-dd HH:mm:ss | text" and CRLF to AppPath/Data/&lt;name&gt;.log.</summary>
        Public Sub WritelogFile(ByVal sName As String, Optional ByVal sText As String = "")
            Dim sFile As String = OneLine(sName)
            For Each c As Char In Path.GetInvalidFileNameChars()
                sFile = sFile.Replace(c, "_"c)
            Next
            AppendLine(sFile & ".log", Stamp() & " | " & OneLine(sText))
        End Sub

        Private Shared Function Stamp() As String
            Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function OneLine(ByVal s As String) As String
            If s Is Nothing Then Return ""
            Return s.Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        Private Sub AppendLine(ByVal sFile As String, ByVal sLine As String)
            Try
                SyncLock oLogLock
                    Dim sFolder As String = Path.Combine(GetAppPath(), "Data")
                    Directory.CreateDirectory(sFolder)
                    ' ASCII, as the /mess page reads it.
                    Dim data As Byte() = Encoding.ASCII.GetBytes(sLine & vbCrLf)
                    Using fs As New FileStream(Path.Combine(sFolder, sFile), FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                        fs.Write(data, 0, data.Length)
                    End Using
                End SyncLock
            Catch ex As Exception
            End Try
        End Sub
#End Region

#Region "xAP"
        ''' <summary>
        ''' Sends one xAP v1.2 message by UDP to XAP_SEND_ADDRESS (default localhost) : XAP_SEND_PORT
        ''' (default 3639). sBody holds name Chr(1) value pairs separated by Chr(0). The source is the
        ''' form's "xapSource" . computer name, then ":" sSubAddress when one is given.
        ''' </summary>
        Public Sub SendXap(ByVal sTarget As String, ByVal sClass As String, ByVal sBlock As String, ByVal sBody As String, Optional ByVal sSubAddress As String = "", Optional ByVal sUID As String = "")
            Try
                Dim sSource As String = CStr(FormProperty("xapSource"))
                If sSource <> "" Then sSource = sSource & "."
                sSource = sSource & GetThisComputer()
                If sSubAddress <> "" Then sSource = sSource & ":" & sSubAddress

                Dim sb As New StringBuilder
                sb.Append("xap-header" & vbLf & "{" & vbLf)
                sb.Append("v=12" & vbLf)
                sb.Append("hop=1" & vbLf)
                sb.Append("uid=" & OneLine(sUID) & vbLf)
                sb.Append("class=" & OneLine(sClass) & vbLf)
                sb.Append("source=" & OneLine(sSource) & vbLf)
                If sTarget <> "" Then sb.Append("target=" & OneLine(sTarget) & vbLf)
                sb.Append("}" & vbLf)
                sb.Append(OneLine(sBlock) & vbLf & "{" & vbLf)
                For Each sPair As String In Split(sBody & "", Chr(0))
                    If sPair = "" Then Continue For
                    Dim p As Integer = sPair.IndexOf(Chr(1))
                    If p < 0 Then
                        sb.Append(OneLine(sPair) & "=" & vbLf)
                    Else
                        sb.Append(OneLine(sPair.Substring(0, p)) & "=" & OneLine(sPair.Substring(p + 1)) & vbLf)
                    End If
                Next
                sb.Append("}" & vbLf)

                Dim sHost As String = Setting("XAP_SEND_ADDRESS", "localhost")
                Dim iPort As Integer = CInt(Val(Setting("XAP_SEND_PORT", "3639")))
                Dim oAddress As IPAddress = Nothing
                For Each a As IPAddress In Dns.GetHostAddresses(sHost)
                    If oAddress Is Nothing OrElse (a.AddressFamily = AddressFamily.InterNetwork And oAddress.AddressFamily <> AddressFamily.InterNetwork) Then oAddress = a
                Next
                If oAddress Is Nothing Then Exit Sub
                Dim data As Byte() = Encoding.UTF8.GetBytes(sb.ToString())
                Using oClient As New UdpClient(oAddress.AddressFamily)
                    oClient.EnableBroadcast = True
                    oClient.Send(data, data.Length, New IPEndPoint(oAddress, iPort))
                End Using
            Catch ex As Exception
                Writelog("xapHTTPTray", "SendXap " & ex.Message)
            End Try
        End Sub

        Private Shared Function Setting(ByVal sName As String, ByVal sDefault As String) As String
            Dim s As String = Environment.GetEnvironmentVariable(sName)
            If s Is Nothing OrElse s.Trim() = "" Then Return sDefault
            Return s.Trim()
        End Function

        Private Sub ListenXap(ByVal oClient As UdpClient)
            Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
            Do
                Dim data As Byte()
                Try
                    data = oClient.Receive(oFrom)
                Catch ex As ObjectDisposedException
                    Exit Do
                Catch ex As SocketException
                    If oUdp IsNot oClient Then Exit Do
                    Thread.Sleep(100)
                    Continue Do
                Catch ex As Exception
                    Exit Do
                End Try
                Try
                    Dim oMessage As New XapMessage(Encoding.UTF8.GetString(data))
                    SyncLock oXapLock
                        CallForm("xAPMessage", oMessage)
                    End SyncLock
                Catch ex As Exception
                    Writelog("xapHTTPTray", "xAPMessage " & ex.Message)
                End Try
            Loop
        End Sub
#End Region

#Region "HTML helpers"
        ''' <summary>One table cell; sContent is raw HTML. oColSpan may be a number or a string.</summary>
        Public Function FormatCell(ByVal sContent As Object, Optional ByVal sClass As String = "", Optional ByVal oColSpan As Object = 1, Optional ByVal sAlign As String = "") As String
            Try
                Dim sb As New StringBuilder("<td")
                If sClass <> "" Then sb.Append(" class=""" & sClass & """")
                Dim iSpan As Integer = 1
                If oColSpan IsNot Nothing AndAlso Not IsDBNull(oColSpan) Then iSpan = CInt(Val(CStr(oColSpan)))
                If iSpan > 1 Then sb.Append(" colspan=""" & iSpan & """")
                If sAlign <> "" Then sb.Append(" align=""" & LCase(sAlign) & """")
                sb.Append(">")
                If sContent IsNot Nothing AndAlso Not IsDBNull(sContent) Then sb.Append(CStr(sContent))
                sb.Append("</td>")
                Return sb.ToString()
            Catch ex As Exception
                Return "<td></td>"
            End Try
        End Function

        ''' <summary>
        ''' Ends the head the caller opened (with the stylesheet link), opens the body with the
        ''' background colour, shows the title, a banner unless sLogo is "NO_LOGO", then the links
        ''' (closing any &lt;center&gt; they leave open).
        ''' </summary>
        Public Function CustomHeader(ByVal oRequest As Request, ByVal sTitle As String, ByVal s3 As String, ByVal sBackground As String, ByVal s5 As String, ByVal sStyleSheet As String, ByVal sLinks As String, ByVal s8 As String, ByVal s9 As String, ByVal sLogo As String, ByVal s11 As String, ByVal s12 As String) As String
            Try
                Dim sb As New StringBuilder
                If sStyleSheet <> "" Then
                    Dim sHref As String = sStyleSheet.Replace("\"c, "/"c)
                    If Not sHref.StartsWith("/") Then sHref = "/" & sHref
                    sb.Append("<link rel=""stylesheet"" type=""text/css"" href=""" & sHref & """>" & vbCrLf)
                End If
                Dim sPlainTitle As String = Text.RegularExpressions.Regex.Replace(sTitle & "", "<[^>]*>", "").Replace("&nbsp;", " ").Trim()
                If sPlainTitle <> "" Then sb.Append("<title>" & sPlainTitle & "</title>" & vbCrLf)
                sb.Append("</head>" & vbCrLf)
                Dim sColour As String = Trim(sBackground & "")
                If sColour <> "" Then
                    If Text.RegularExpressions.Regex.IsMatch(sColour, "^[0-9A-Fa-f]{6}$") Then sColour = "#" & sColour
                    sb.Append("<body bgcolor=""" & sColour & """>" & vbCrLf)
                Else
                    sb.Append("<body>" & vbCrLf)
                End If
                If Not String.Equals(Trim(sLogo & ""), "NO_LOGO", StringComparison.OrdinalIgnoreCase) Then
                    Dim sName As String = CStr(FormProperty("PluginName"))
                    If sName = "" Then sName = "xAP"
                    sb.Append("<div class=""banner""><center><h1>" & sName & "</h1></center></div>" & vbCrLf)
                End If
                If sTitle <> "" Then sb.Append("<center><h2>" & sTitle & "</h2></center>" & vbCrLf)
                If sLinks <> "" Then
                    sb.Append(sLinks)
                    Dim iOpen As Integer = Text.RegularExpressions.Regex.Matches(sLinks, "<center", Text.RegularExpressions.RegexOptions.IgnoreCase).Count
                    Dim iClose As Integer = Text.RegularExpressions.Regex.Matches(sLinks, "</center", Text.RegularExpressions.RegexOptions.IgnoreCase).Count
                    For i As Integer = iClose + 1 To iOpen
                        sb.Append("</center>")
                    Next
                    sb.Append(vbCrLf)
                End If
                Return sb.ToString()
            Catch ex As Exception
                Return "</head><body>"
            End Try
        End Function

        ''' <summary>Shows sText (if any) and ends the page.</summary>
        Public Function CustomFooter(ByVal sText As String) As String
            Try
                Dim s As String = ""
                If sText <> "" Then s = "<center>" & sText & "</center>" & vbCrLf
                Return s & "</body></html>" & vbCrLf
            Catch ex As Exception
                Return "</body></html>"
            End Try
        End Function
#End Region

        ''' <summary>The n-th item (1-based) of s split by sSeparator; "" past the end.</summary>
        Public Function StringItem(ByVal s As String, ByVal n As Integer, ByVal sSeparator As String) As String
            Try
                If s Is Nothing Or n < 1 Then Return ""
                Dim sItems() As String = Split(s, sSeparator)
                If n > sItems.Length Then Return ""
                Return sItems(n - 1)
            Catch ex As Exception
                Return ""
            End Try
        End Function

#Region "Tray (no tray here)"
        Public Sub ActivateTray(ByVal sText As String)
        End Sub

        Public Sub DeActivateTray(ByVal sText As String)
        End Sub

        Public Sub HideTray()
        End Sub

        ''' <summary>
        ''' The tray menu's stand-in: each line of standard input that is a number is a click on that
        ''' tray item and goes to the form's TraySelection (4 = Exit).
        ''' </summary>
        Private Sub ReadTray()
            Try
                Do
                    Dim s As String = Console.In.ReadLine()
                    If s Is Nothing Then Exit Do
                    If IsNumeric(s) Then CallForm("TraySelection", CShort(s))
                Loop
            Catch ex As Exception
            End Try
        End Sub
#End Region

#Region "Startup and Shutdown"
        ''' <summary>
        ''' Keeps the form, starts the HTTP server on 127.0.0.1:&lt;form's httpport&gt; and the xAP
        ''' listener on loopback:XAP_LISTEN_PORT (default 3639); returns at once.
        ''' </summary>
        Public Sub Startup(ByVal oHostForm As Object)
            Try
                Shutdown()
                oForm = oHostForm
                If oTray Is Nothing Then
                    oTray = New Thread(AddressOf ReadTray)
                    oTray.IsBackground = True
                    oTray.Start()
                End If

                Dim iHttpPort As Integer = CInt(Val(CStr(FormProperty("httpport"))))
                If iHttpPort <= 0 Then iHttpPort = 8014
                Try
                    Dim oListener As New TcpListener(IPAddress.Loopback, iHttpPort)
                    ' A restart may bind the port again at once.
                    oListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                    oListener.Start()
                    oHttp = oListener
                    Dim t As New Thread(Sub() ServeHttp(oListener))
                    t.IsBackground = True
                    t.Name = "xapHTTPTray HTTP"
                    t.Start()
                Catch ex As Exception
                    Writelog("xapHTTPTray", "HTTP server on port " & iHttpPort & ": " & ex.Message)
                End Try

                Dim iXapPort As Integer = CInt(Val(Setting("XAP_LISTEN_PORT", "3639")))
                Try
                    Dim oClient As New UdpClient(AddressFamily.InterNetwork)
                    oClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                    oClient.Client.Bind(New IPEndPoint(IPAddress.Loopback, iXapPort))
                    oUdp = oClient
                    Dim t As New Thread(Sub() ListenXap(oClient))
                    t.IsBackground = True
                    t.Name = "xapHTTPTray xAP"
                    t.Start()
                Catch ex As Exception
                    Writelog("xapHTTPTray", "xAP listener on port " & iXapPort & ": " & ex.Message)
                End Try
            Catch ex As Exception
                Writelog("xapHTTPTray", "Startup " & ex.Message)
            End Try
        End Sub

        ''' <summary>Flushes the ini cache, then stops the HTTP server and the xAP listener.</summary>
        Public Sub Shutdown()
            FlushIniCache()
            Try
                Dim oListener As TcpListener = oHttp
                oHttp = Nothing
                If oListener IsNot Nothing Then oListener.Stop()
            Catch ex As Exception
            End Try
            Try
                Dim oClient As UdpClient = oUdp
                oUdp = Nothing
                If oClient IsNot Nothing Then oClient.Close()
            Catch ex As Exception
            End Try
        End Sub
#End Region

#Region "Form (late bound: the form class is Friend)"
        Private Function CallForm(ByVal sMethod As String, ByVal ParamArray args() As Object) As Object
            If oForm Is Nothing Then Return Nothing
            Dim mi As MethodInfo = oForm.GetType().GetMethod(sMethod, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
            If mi Is Nothing Then Return Nothing
            Try
                Return mi.Invoke(oForm, args)
            Catch ex As TargetInvocationException
                Dim oInner As Exception = If(ex.InnerException, ex)
                Writelog("xapHTTPTray", sMethod & " " & oInner.Message)
                Return Nothing
            End Try
        End Function

        ''' <summary>The form's GetProperty(sName) made a String; "" without a form or such a method.</summary>
        Private Function FormProperty(ByVal sName As String) As Object
            Try
                Dim o As Object = CallForm("GetProperty", sName)
                If o Is Nothing Then Return ""
                Return CStr(o)
            Catch ex As Exception
                Return ""
            End Try
        End Function
#End Region

#Region "HTTP"
        Private Sub ServeHttp(ByVal oListener As TcpListener)
            Do
                Dim oClient As TcpClient
                Try
                    oClient = oListener.AcceptTcpClient()
                Catch ex As Exception
                    ' Stopped by Shutdown (or broken): end this server.
                    Exit Do
                End Try
                ThreadPool.QueueUserWorkItem(Sub(state) HandleHttp(oClient))
            Loop
        End Sub

        ''' <summary>Reads one HTTP/1.x request, hands it to the form's SendPage and sends the page back.</summary>
        Private Sub HandleHttp(ByVal oClient As TcpClient)
            Try
                Using oClient
                    oClient.ReceiveTimeout = 10000
                    oClient.SendTimeout = 10000
                    Dim oStream As NetworkStream = oClient.GetStream()

                    ' Head: up to the empty line.
                    Dim oHead As New MemoryStream
                    Do
                        Dim b As Integer = oStream.ReadByte()
                        If b < 0 Then Exit Do
                        oHead.WriteByte(CByte(b))
                        If oHead.Length > 65536 Then Exit Sub
                        Dim n As Integer = CInt(oHead.Length)
                        Dim buf As Byte() = oHead.GetBuffer()
                        If b = 10 AndAlso ((n >= 2 AndAlso buf(n - 2) = 10) OrElse (n >= 4 AndAlso buf(n - 2) = 13 AndAlso buf(n - 3) = 10 AndAlso buf(n - 4) = 13)) Then Exit Do
                    Loop
                    Dim sLines() As String = Split(Encoding.ASCII.GetString(oHead.ToArray()).Replace(vbCr, ""), vbLf)
                    Dim sRequestLine() As String = Split(sLines(0), " ")
                    If sRequestLine.Length < 2 Then Exit Sub

                    Dim iLength As Integer = 0
                    For i As Integer = 1 To sLines.Length - 1
                        Dim p As Integer = sLines(i).IndexOf(":"c)
                        If p > 0 AndAlso String.Equals(sLines(i).Substring(0, p).Trim(), "Content-Length", StringComparison.OrdinalIgnoreCase) Then
                            iLength = CInt(Val(sLines(i).Substring(p + 1)))
                        End If
                    Next

                    ' Body: Content-Length bytes.
                    Dim body(Math.Max(iLength, 0) - 1) As Byte
                    Dim iRead As Integer = 0
                    Do While iRead < iLength
                        Dim n As Integer = oStream.Read(body, iRead, iLength - iRead)
                        If n <= 0 Then Exit Do
                        iRead += n
                    Loop

                    Dim sUrl As String = sRequestLine(1)
                    Dim sQuery As String = ""
                    Dim q As Integer = sUrl.IndexOf("?"c)
                    If q >= 0 Then
                        sQuery = sUrl.Substring(q + 1)
                        sUrl = sUrl.Substring(0, q)
                    End If
                    ' An absolute URL ("http://host:port/stat") keeps only its path.
                    If sUrl.Contains("://") Then
                        Dim s As Integer = sUrl.IndexOf("/"c, sUrl.IndexOf("://") + 3)
                        If s < 0 Then sUrl = "/" Else sUrl = sUrl.Substring(s)
                    End If
                    Dim sPage As String = Uri.UnescapeDataString(sUrl).Replace("/"c, "\"c)

                    Dim oRequest As New Request(Encoding.UTF8.GetString(body, 0, iRead), sQuery)
                    Dim oReply As Object
                    SyncLock oHttpLock
                        oReply = CallForm("SendPage", oRequest, sPage)
                    End SyncLock
                    Dim sReply As String = ""
                    If oReply IsNot Nothing Then sReply = CStr(oReply)

                    Dim page As Byte() = Encoding.UTF8.GetBytes(sReply)
                    Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & _
                        "Content-Type: text/html; charset=utf-8" & vbCrLf & _
                        "Content-Length: " & page.Length & vbCrLf & _
                        "Connection: close" & vbCrLf & vbCrLf)
                    oStream.Write(head, 0, head.Length)
                    If Not String.Equals(sRequestLine(0), "HEAD", StringComparison.OrdinalIgnoreCase) Then oStream.Write(page, 0, page.Length)
                    oStream.Flush()
                End Using
            Catch ex As Exception
                Writelog("xapHTTPTray", "HTTP " & ex.Message)
            End Try
        End Sub
#End Region
    End Class
End Namespace
