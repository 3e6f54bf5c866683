' A hidden form that hosts the plugin. Load creates the shared application object hs and builds
' the xAP source. It copies an older INI file to the new name when needed, reads the UID, starts
' the host with this form, runs InitIO and hides the form. Afterwards the host drives it through
' GetProperty for settings and TraySelection for tray clicks. SendPage serves HTTP pages, and
' xAPMessage passes incoming messages to ReadMessage. Exit saves sensors and flushes the INI cache
' before releasing hs and ending the process.
Option Strict On
Option Explicit On
Imports xapHTTPTray
Imports System.io
Imports System.Math
Imports System.Threading
Imports System.IO.Ports
Imports System.Web
Imports System.Reflection

Namespace xapmcs1Wire
Friend Class xap1Wire
    Inherits System.Windows.Forms.Form
    Public bStatus As Boolean 'Reports if the form is visible or not.

    Private bBusyWithReceivedMessage As Boolean

    ''' <summary>
    ''' On Error sends any failure to Main_Load_Error, which logs it and resumes at 370. A failing
    ''' step therefore skips the rest of the load instead of raising.
    ''' </summary>
    Sub xap1Wire_Load(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

10:     On Error GoTo Main_Load_Error

80:     bBusyWithReceivedMessage = False

90:     gShutdown = False
100:
250:    hs = New xapHTTPTray.Application
        ' hs must exist before these calls. The computer name feeds PLUGIN_XAP_SOURCE.
        gThisComputer = hs.GetThisComputer
        gHomeseerPath = hs.GetAppPath
        ' For a computer named PC1 this gives "branelor.OneWire.PC1".
        PLUGIN_XAP_SOURCE = PLUGIN_XAP_SOURCE_BASE & "." & gThisComputer


        'Copy the new xapmcs1Wire.ini from the previous branelorXap1Wire.ini file, if the new one not exists.
        If Not File.Exists(Path.Combine(gHomeseerPath, "Config", XAP_INI_FILE)) Then
            ' Copies only when the new INI file is missing and the old one exists. Once the new
            ' file exists, the old one is ignored.
            If File.Exists(Path.Combine(gHomeseerPath, "Config", "branelorXap1Wire.ini")) Then
                File.Copy(Path.Combine(gHomeseerPath, "Config", "branelorXap1Wire.ini"), Path.Combine(gHomeseerPath, "Config", XAP_INI_FILE))
            End If
        End If
        'End of Copy.


290:    gXapUID = Replace(hs.GetIniSetting("ONEWIRE", "UID", PLUGIN_XAP_UID, XAP_INI_FILE), """", "")

        hs.Startup((Me))


291:    Call InitIO(0)

300:    Me.Visible = False

        'Tray need not show, otherwise we have two trays.

        hs.DeActivateTray("xapmcs1Wire Startup")

370:    Exit Sub
Main_Load_Error:
380:    hsWritelogFile(PLUGIN_NAME, "Main Load")
390:    Resume 370
    End Sub

    ''' <summary>
    ''' Names are compared in lower case, so "HTTPPort" matches "httpport". INI values have double
    ''' quotes removed. Unknown names return "".
    ''' </summary>
    Function GetProperty(ByVal sName As String) As Object
        GetProperty = Nothing
        Select Case LCase(sName)
            Case LCase("PluginName")
                GetProperty = PLUGIN_NAME

            Case LCase("TrayList")
                Dim MyList() As String = {PLUGIN_NAME, PLUGIN_NAME & " Comm", PLUGIN_NAME & " Messages", "Exit"}
                GetProperty = MyList

            Case LCase("xapSource") 'Optional
                ' Returns the base only, without the computer suffix held in PLUGIN_XAP_SOURCE.
                GetProperty = PLUGIN_XAP_SOURCE_BASE

            Case LCase("instance") 'Optional
                GetProperty = ""

            Case LCase("xapuid") 'Mandatory
                ' Same lookup as the UID read during load, because GENERAL_GROUP is "ONEWIRE".
                GetProperty = Replace(hs.GetIniSetting(GENERAL_GROUP, "UID", PLUGIN_XAP_UID, XAP_INI_FILE), """", "")

            Case LCase("httpport") 'mandatory
                GetProperty = Replace(hs.GetIniSetting(GENERAL_GROUP, "HTTPPort", "8014", XAP_INI_FILE), """", "")

            Case LCase("headerlinks")
                GetProperty = Replace(hs.GetIniSetting(GENERAL_GROUP, "HeaderLinks", PLUGIN_NAME & "\Links.htm", XAP_INI_FILE), """", "")

            Case LCase("debug")
                GetProperty = Replace(hs.GetIniSetting(GENERAL_GROUP, "DebugLog", "0", XAP_INI_FILE), """", "")

            Case LCase("role")
                GetProperty = "Application"
            Case LCase("roleform")
                GetProperty = "xap1wire"

            Case LCase("trayicon")
                ' Two-element array: the xap1wire icon at index 0, then xap1wireActive at index 1.
                Dim A(1) As Object
                A(0) = GetEmbeddedIcon((PLUGIN_NAME & ".xap1wire.ico"))
                A(1) = GetEmbeddedIcon((PLUGIN_NAME & ".xap1wireActive.ico"))
                GetProperty = A

            Case Else
                GetProperty = ""
        End Select

    End Function

    Function GetEmbeddedIcon(ByVal strName As String) As System.Drawing.Icon
        ' Returns the specified image

        Dim thisExe As System.Reflection.Assembly
        thisExe = System.Reflection.Assembly.GetExecutingAssembly()

        ' The name must match a manifest resource name exactly. GetListOfEmbeddedResources lists
        ' the names available.
        Return New System.Drawing.Icon(thisExe.GetManifestResourceStream(strName))

    End Function


    Function GetListOfEmbeddedResources() As Array
        'For Debug purposes
        Dim thisExe As System.Reflection.Assembly
        thisExe = System.Reflection.Assembly.GetExecutingAssembly()

        Return thisExe.GetManifestResourceNames()

    End Function

    ''' <summary>
    ''' Forwards a setting only for this plugin's INI file and GENERAL_GROUP, comparing
    ''' case-insensitively. Any other file or section is ignored.
    ''' </summary>
    Sub SetInternalValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFile As String)
        If LCase(sFile) = LCase(XAP_INI_FILE) And LCase(sSection) = LCase(GENERAL_GROUP) Then
            SetIniValue(sKey, sValue)
        End If
    End Sub

    Public Sub SetText(ByVal text As String)

        ' Appends the new text, then passes the whole buffer through RightPart before storing and
        ' scrolling.
        oEchoWindow.CommData.Text = RightPart(oEchoWindow.CommData.Text & text)
        ScrollEchoWindows()
    End Sub

    Public Sub EchoClose()
        oEchoWindow.Close()

    End Sub
    Public Sub ToggleEcho()
        If oEchoWindow.Visible Then
            oEchoWindow.Hide()
        Else
            oEchoWindow.Show()
        End If
    End Sub

    Sub xAPMessage(ByVal oXapMessage As XapMessage)
        ReadMessage(oXapMessage)
    End Sub

    Sub TraySelection(ByVal iLine As Short)

        Select Case iLine
            Case 0
                ' Cases 0 and 1 both open the status page on the port in gHTTPPort.
                Call ShellExecute(0, Nothing, "Iexplore", "http://localhost:" & gHTTPPort & "\stat", Nothing, SW_SHOWNORMAL)
            Case 1
                Call ShellExecute(0, Nothing, "Iexplore", "http://localhost:" & gHTTPPort & "\stat", Nothing, SW_SHOWNORMAL)
            Case 2
                ' UseComm is a local set to False, so the echo-window branch is not taken and the
                ' comm page opens in the browser.
                Dim UseComm As Boolean = False
                If UseComm Then
                    ' Off the UI thread, Invoke runs ToggleEcho on the form's own thread.
                    If oEchoWindow.InvokeRequired Then
                        Dim d As New ToggleCallback(AddressOf ToggleEcho)
                        Me.Invoke(d, New Object() {})
                    Else
                        If oEchoWindow.Visible Then
                            oEchoWindow.Hide()
                        Else
                            oEchoWindow.Show()
                        End If
                    End If
                Else
                    Call ShellExecute(0, Nothing, "Iexplore", "http://localhost:" & gHTTPPort & "\comm", Nothing, SW_SHOWNORMAL)
                End If

            Case 3
                Call ShellExecute(0, Nothing, "Iexplore", "http://localhost:" & gHTTPPort & "\mess", Nothing, SW_SHOWNORMAL)
            ' Exit order matters. gShutdown is set, sensors are saved and the INI cache is flushed
            ' while hs still exists, and only then is hs released. End terminates the whole
            ' process.
            Case 4
                hs.HideTray()
                gShutdown = True


                SaveSensors()
                hs.FlushIniCache()


                Dim UseComm As Boolean = False
                If UseComm Then
                    If oEchoWindow.InvokeRequired Then
                        Dim d As New EchoCloseCallback(AddressOf EchoClose)
                        Me.Invoke(d, New Object() {})
                    Else
                        oEchoWindow.Close()
                    End If
                End If

                hs = Nothing
                AdapterDictionary = Nothing
                End

        End Select

    End Sub

    Function SendPage(ByVal oRequest As Request, ByRef sPage As String) As String
        'This routine handles any request send to this plugin's HTTP server

        Dim sReply As String = ""

        ' Only the first five characters are matched, so "\stat?x=1" selects the status page.
        ' \tray, \help, shorter paths and unmatched paths return "".
        Select Case Microsoft.VisualBasic.Left(sPage, 5)
            Case "\stat"
                sReply = StatusPage(oRequest)
            Case "\tray"
                'No Link to tray icon
            Case "\comm"
                sReply = CommPage(oRequest)
            Case "\mess"
                sReply = MessagePage(oRequest)
            Case "\help"
                'No Link to tray icon

        End Select

        SendPage = sReply


    End Function


    'Note that the methods EchoClose(), SetText() and ToggleEcho() are needed for another thread to be able to access the main plugin thread.
    Delegate Sub SetTextCallback(ByVal [text] As String)
    Delegate Sub ToggleCallback()
    Delegate Sub EchoCloseCallback()
End Class
End Namespace
