Imports Microsoft.VisualBasic.Compatibility

Namespace xapmcs1Wire
Partial Module StatusASP
    Public gLatitude As Double
    Public gLongitude As Double
    ''' <summary>
    ''' Page buffer shared by Status_ASP, FormatScreen and the Add* section writers. Status_ASP
    ''' creates it, the others append to it, and Status_ASP then reads it and releases it, so
    ''' FormatScreen needs a buffer created before it runs.
    ''' </summary>
    Public fsg As FastString


    ''' <summary>
    ''' Sort column for the sensor table. Status_ASP reads it from the ini and upper-cases it, and
    ''' ClientRequest replaces it when a column header button is pressed. It goes straight into the
    ''' DataView Sort expression, so it has to name a table column.
    ''' </summary>
    Private sSort As String
    ''' <summary>
    ''' Sort column of the previous header click. ClientRequest compares a new click against it to
    ''' decide whether to flip the direction or start ascending. It is written only there and when
    ''' Status_ASP falls back to SERIAL, so it carries over between requests.
    ''' </summary>
    Private pSort As String
    ''' <summary>
    ''' Either "" for ascending or "DESC"; Status_ASP resets any other ini value to "".
    ''' </summary>
    Private sDirection As String
    ''' <summary>
    ''' Midnight today and midnight yesterday, set by Status_ASP before each render. ShowDate
    ''' compares against them to choose between a full date and a Today or Yesterday label.
    ''' </summary>
    Private dToday As Date
    Private dYesterday As Date

    ''' <summary>
    ''' Rebuilt from scratch on every FormatScreen call, but oRS outlives the page. ClientRequest
    ''' reads a posted form back through the table of the last render, matching each row's Key
    ''' column to the field-name suffixes that render wrote.
    ''' </summary>
    Private oDS As DataSet
    Private oRS As DataTable
    ''' <summary>
    ''' Shared by FormatScreen and ClientRequest. FormatScreen makes a new view over oRS with the
    ''' chosen sort and Accept filter. ClientRequest points it at oRS.DefaultView and sets its own
    ''' filter and sort before use.
    ''' </summary>
    Private oDataView As DataView
    ''' <summary>
    ''' Loop variable for every DataView walk in this module. It is module-level so that both
    ''' FormatScreen and ClientRequest can use it; the shown code reads it only inside those loops.
    ''' </summary>
    Private oSortedRow As DataRowView

    Const SEASONAL_SHUTDOWN_ON = "Seasonal or Emergency Shutdown"
    Const SEASONAL_SHUTDOWN_OFF = "Activate For Season"
    Const MANUAL_OFF = "Exit Manual Mode"
    Const MANUAL_ON = "Enter Manual Mode"


    ''' <summary>
    ''' Public entry point for the status page. Status_ASP traps its own errors and returns whatever
    ''' it has built, so this handler only logs anything that still escapes.
    ''' </summary>
    Public Function StatusPage(ByRef oRequest As xapHTTPTray.Request) As String
        On Error GoTo ErrorHandler
        Const THIS_PROC As String = "StatusPage: "
        Const THIS_MODULE As String = "xapmcs1Wire"

        StatusPage = Status_ASP(oRequest)

ExitHandler:
        Err.Clear()
        Exit Function
ErrorHandler:
        Call hsWritelog(THIS_MODULE, THIS_PROC)
        Resume ExitHandler
    End Function
    ''' <summary>
    ''' Handles one request in a fixed order. A posted form is acted on first (save, search, row
    ''' button or sort change); then the sort settings are read back from the ini, the date
    ''' boundaries are set and the page is rendered. Because the sort is read after ClientRequest
    ''' has stored a new one, a header click already shows on the page returned for that click. A
    ''' False result from ClientRequest skips rendering and returns "".
    ''' </summary>
    Private Function Status_ASP(ByRef oRequest As xapHTTPTray.Request) As String
        On Error GoTo ErrorHandler
        Const THIS_PROC As String = "Status_ASP: "
        Const THIS_MODULE As String = "xapmcs1Wire"

        ' Makes the return value "" rather than Nothing on every early exit.
        Status_ASP = ""

        ' The main form carries a clientvalue field, preset to 'yes' or overwritten by ClearSubmit
        ' with the pressed button's value. A non-empty value therefore marks a post from this
        ' page; a request without it only renders.
        If Not (oRequest.Form("clientvalue") = "") Then
            ' ClientRequest reads the form's rows from the table that showing the page builds. A
            ' form posted before any page was shown since the start builds it first.
            If oRS Is Nothing Then
                ' FormatScreen appends to fsg, so a buffer must exist. The markup written during
                ' this seeding render is thrown away when the buffer is replaced below.
                fsg = New FastString
                FormatScreen(oRequest)
            End If
            If Not (ClientRequest(oRequest)) Then
                GoTo ExitHandler
            End If
        End If

        ' Starts the real page on an empty buffer, dropping anything written while seeding the
        ' table.
        fsg = New FastString

        ' Quotes are stripped and the case is folded. Example: a stored "desc" becomes DESC and is
        ' kept, while "down" becomes "" and the table sorts ascending.
        sDirection = UCase(Replace(GetIniSetting("ONEWIRE", "StatusSortDirection", "", "xapmcs1Wire.ini"), """", ""))
        If Not ((sDirection = "") Or (sDirection = "DESC")) Then
            sDirection = ""
        End If
        ' A key outside the accepted list, such as "Colour", falls back to SERIAL, and pSort is
        ' set to the same value. Header captions such as "Serial" are saved by ClientRequest in
        ' mixed case and upper-cased here on the next read.
        sSort = UCase(Replace(GetIniSetting("ONEWIRE", "StatusSortKey", "Serial", "xapmcs1Wire.ini"), """", ""))
        If Not ((sSort = "SERIAL") Or (sSort = "VALUE") Or (sSort = "HUB") Or (sSort = "CALIBRATION") Or (sSort = "NAME") Or (sSort = "CHANGED") Or (sSort = "Value") Or (sSort = "CONTROL") Or (sSort = "POLL") Or (sSort = "TYPE") Or (sSort = "ID") Or (sSort = "ACCEPT") Or (sSort = "PRESENT") Or (sSort = "RESOLUTION") Or (sSort = "REVERSE")) Then
            sSort = "SERIAL"
            pSort = sSort
        End If

        ' dToday is today at 00:00 and dYesterday is one day earlier. Example: at 14:30 on day 10,
        ' dToday is day 10 at 00:00 and dYesterday is day 9 at 00:00, so a change at 23:59 on day
        ' 9 shows as Yesterday.
        dToday = DateSerial(Year(Now()), Month(Now()), Microsoft.VisualBasic.DateAndTime.Day(Now()))
        dYesterday = DateAdd(DateInterval.Day, -1, dToday)

        FormatScreen(oRequest)
        Status_ASP = fsg.Value

        ' Releases the buffer; the next request creates a new one.
        fsg = Nothing
ExitHandler:
        Err.Clear()
        Exit Function
ErrorHandler:
        Call hsWritelog(THIS_MODULE, THIS_PROC)
        Resume ExitHandler
    End Function
    Public Function DisplayVersion() As String
        Dim fsReturn As New FastString, oAssm As System.Reflection.Assembly
        Dim vercpyAttr As System.Reflection.AssemblyCopyrightAttribute
        Dim oVersion As System.Diagnostics.FileVersionInfo

        fsReturn.Add("&nbsp;&nbsp;<small><font size='1'></b>")
        fsReturn.Add(" V")
        oAssm = System.Reflection.Assembly.GetExecutingAssembly
        fsReturn.Add(oAssm.GetName.Version.ToString)
        oVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(IO.Path.Combine(gHomeseerPath, "xapmcs1Wire.exe"))
        fsReturn.Add("/" & oVersion.FileMajorPart & "." & oVersion.FileMinorPart & "." & oVersion.FileBuildPart & "." & oVersion.FilePrivatePart)
        vercpyAttr = CType(oAssm.GetCustomAttributes(GetType(System.Reflection.AssemblyCopyrightAttribute), False)(0), System.Reflection.AssemblyCopyrightAttribute)
        fsReturn.Add(" ")
        fsReturn.Add(vercpyAttr.Copyright.ToString)
        oAssm = Nothing
        fsReturn.Add("</font></small>")
        DisplayVersion = fsReturn.Value
        fsReturn = Nothing
    End Function
    ''' <summary>
    ''' Rebuilds oRS from SensorDictionary, then renders the whole page into fsg. The table is built
    ''' first because both the filter pulldown and the sorted, filtered DataView read it. Each table
    ''' row becomes either a visible row of editable inputs or, when it fails the filter pulldown, a
    ''' set of hidden fields with the same names, so a Save posts shown and filtered rows alike. The
    ''' settings sections, the hidden fields and a second hidden form follow inside the same outer
    ''' form, which closes at the end.
    ''' </summary>
    Private Sub FormatScreen(ByRef oRequest As xapHTTPTray.Request)
        '10:
        On Error GoTo ErrorHandler
        Const THIS_PROC As String = "Status FormatScreen "
        Const THIS_MODULE As String = "xapmcs1Wire"

        ' Set when any adapter has at least one hub. It decides both whether rows get a HUB value
        ' and whether the HUB column is drawn.
        Dim bHasHubs As Boolean
        Dim blnMatchesFilter As Boolean
        Dim fsStatus As New FastString
        Dim fsHiddenRows As New FastString
        Dim y As Short
        Dim iHUB As Integer
        Dim x As Short
        Dim oRow As DataRow
        Dim sType As String
        Dim sLogo As String
        Dim sChecked As String
        Dim sImageColor As String
        Dim sFilter As String
        Dim sFooterText As String
        Dim sKey As String
        Dim sName As String
        Dim oSerialHash As Generic.Dictionary(Of String, String)
        Dim sRowFilter As String
        Dim sSerial As String
        Dim sBGColor As String
        Dim sTitle As String
        Dim sValidTypes As String
        Dim oSensor As Sensor
        Dim oItem As KeyValuePair(Of String, AdapterInfo)
        Dim kvpSD As KeyValuePair(Of String, Sensor)

        '11:
        bHasHubs = False
        '+ 11 - 090907
        For Each oItem In AdapterDictionary
            '13:
            If oItem.Value.HubDictionary.Count > 0 Then
                '14:
                bHasHubs = True
                ' One adapter with a hub is enough, so the scan stops there.
                Exit For
            End If
        Next
        '- 11 - 090907

        '18:
        oDS = New DataSet("Sorter")
        '510:
        oRS = oDS.Tables.Add("Items")

        '520:
        With oRS.Columns
            '530:
            .Add("Serial", Type.GetType("System.String"))
            '540:
            .Add("Name", Type.GetType("System.String"))
            '550:
            .Add("Changed", Type.GetType("System.DateTime"))
            '560:
            .Add("Type", Type.GetType("System.Int32"))
            '570:
            .Add("ValidTypes", Type.GetType("System.String"))
            '580:
            .Add("ID", Type.GetType("System.Int32"))
            '590:
            .Add("HUB", Type.GetType("System.Int32"))
            '600:
            .Add("Calibration", Type.GetType("System.String"))
            '610:
            .Add("Value", Type.GetType("System.String"))
            '620:
            .Add("Control", Type.GetType("System.Boolean"))
            '630:
            .Add("Accept", Type.GetType("System.Int32"))
            '640:
            .Add("Present", Type.GetType("System.Boolean"))
            '650:
            .Add("Reverse", Type.GetType("System.Boolean"))
            '+ 6 - 082107
            '660:
            .Add("Resolution", Type.GetType("System.Boolean"))
            '- 6 - 082107
            '670:
            .Add("Poll", Type.GetType("System.Int32"))
            '680:
            .Add("Key", Type.GetType("System.String"))
            '690:
            .Add("Channel", Type.GetType("System.Int32"))
            '700:
        End With

        '720:
        If SensorDictionary.Count > 0 Then
            ' The table gets one row per shown channel of each sensor. Key is the form-field
            ' suffix, and ID is the displayed address Index*8+channel. HUB stays DBNull unless
            ' some adapter has hubs. Calibration holds one number, or two as "a|b" when the second
            ' is not 9999. Poll is stored negated for a rejected channel (Ignore 2) while rejected
            ' channels are hidden. Value is blank for an unassigned channel, rounded to the type's
            ' significant digits unless icons are shown, and HTML-encoded when it is not numeric.
            x = -1
            ' Sensors whose Index is 0 or below get no rows at all.
            For Each kvpSD In SensorDictionary
                ' x advances before the Index check, so a skipped sensor still uses up a block of
                ' eight Keys. Example: the third sensor enumerated (x = 2), channel 5, gets Key
                ' "21". ClientRequest reads posted fields back through the Key column of whatever
                ' table the last render built.
                x += 1
                '750:
                sKey = kvpSD.Key
                '760:
                oSensor = SensorDictionary.Item(sKey)
                '770:
                If (oSensor.Index > 0) Then
                    '780:
                    For y = 0 To 7
                        ' The hub number comes from the sensor's HubDevice and HubChannel as
                        ' Index*8+channel of that device, or 0. Characters 15-16 of the dictionary
                        ' key give the family code that ValidTypes works on. A channel with no
                        ' valid types never gets a row. A channel with no assigned type
                        ' (FunctionType below 0) gets one only while gShowRejected is set.
                        iHUB = HubID(oSensor.HubDevice, oSensor.HubChannel)
                        '790:
                        sValidTypes = ValidTypes(Mid(sKey, 15, 2), y)
                        '800:
                        If (oSensor.FunctionType(y) >= 0 Or gShowRejected) And Not (sValidTypes = "") Then
                            '810:
                            oRow = oRS.NewRow
                            '820:
                            If (oSensor.Calibration(y, 1) = 9999) Then
                                '830:
                                oRow.Item("Calibration") = CStr(oSensor.Calibration(y, 0))
                            Else
                                '850:
                                oRow.Item("Calibration") = CStr(oSensor.Calibration(y, 0)) & "|" & CStr(oSensor.Calibration(y, 1))
                            End If
                            '870:
                            oRow.Item("ID") = oSensor.Index * 8 + y
                            '880:
                            If bHasHubs Then
                                '890:
                                oRow.Item("HUB") = iHUB
                            End If
                            '910:
                            oRow.Item("Name") = oSensor(y)
                            '920:
                            oRow.Item("Serial") = sKey
                            '1260:
                            If Not gShowRejected And oSensor.Ignore(y) = 2 Then
                                '1270:
                                oRow.Item("Poll") = -oSensor.Poll
                            Else
                                '930:
                                oRow.Item("Poll") = oSensor.Poll
                            End If
                            '940:
                            oRow.Item("Type") = oSensor.FunctionType(y)
                            '950:
                            oRow.Item("ValidTypes") = sValidTypes
                            '960:
                            If oSensor.FunctionType(y) > -1 Then
                                '970:
                                If IsNumeric(oSensor.Value(y)) Then
                                    '980:
                                    If gShowIcons Then
                                        '990:
                                        oRow.Item("Value") = oSensor.Display(y)
                                    Else
                                        '1010:
                                        oRow.Item("Value") = CStr(Math.Round(CDbl(oSensor.Value(y)), Significant_Digits(oSensor.FunctionType(y))))
                                    End If
                                Else
                                    '1040:
                                    oRow.Item("Value") = EncodeHtml(oSensor.Value(y))
                                End If
                            Else
                                '1070:
                                oRow.Item("Value") = ""
                            End If
                            '1090:
                            oRow.Item("Control") = ((oSensor.FunctionType(y) = jRelay) Or (oSensor.FunctionType(y) = jIndex) Or (oSensor.FunctionType(y) = jText) Or (oSensor.FunctionType(y) = jThermocron))
                            '1100:
                            oRow.Item("Changed") = oSensor.LastChange(y)
                            '1110:
                            oRow.Item("Key") = CStr(x * 8 + y)
                            '1120:
                            oRow.Item("Accept") = oSensor.Ignore(y)
                            '+ 6 - 082107
                            '1130:
                            oRow.Item("Resolution") = oSensor.LowResolution(y)
                            '- 6 - 082107
                            '1140:
                            oRow.Item("Present") = oSensor.Present
                            '1150:
                            oRow.Item("Reverse") = oSensor.ReversePolarity(y)
                            '1160:
                            oRow.Item("Channel") = y
                            '1170:
                            oRS.Rows.Add(oRow)
                        End If
                        '1190:
                    Next 'y=0 to 7 loop
                End If
                '1210:
                oSensor = Nothing
            Next 'each device in sensors' collection
        End If

        '20:
        sFooterText = ""
        ' ClearSubmit copies the pressed button's value into clientvalue and its name, which is
        ' the row Key, into clientinput, then submits the form named control. ClientRequest uses
        ' this pair to find the row and the action (ON, OFF, Enter or Mission). The row buttons
        ' are of type 'button', so this script is what submits them.
        fsg.Add("<html><head>")
        '30:
        fsg.Add("<SCRIPT LANGUAGE=""JavaScript"">")
        '40:
        fsg.Add("function ClearSubmit(button) {")
        '50:
        fsg.Add("  document.control.clientvalue.value = button.value;")
        '60:
        fsg.Add("  document.control.clientinput.value = button.name;")
        '70:
        fsg.Add("  document.control.submit();}")
        '80:
        fsg.Add("</script>")

        '90:
        With fsStatus
            '100:
            .Add("1 Wire Status&nbsp;&nbsp;")
            ' The version text becomes part of the title, which ends up in one of three places:
            ' the header built by BuildHSHeader, the header title, or the footer when gFooterTitle
            ' is set.
            .Add(DisplayVersion)

            '170:
            If gHSHeader Then
                '200:
                fsg.Add(BuildHSHeader(oRequest, .Value))
            Else
                ' With gFooterTitle set, the header gets no title and the text is kept for the
                ' footer written at the end of the page. On the BuildHSHeader path the footer text
                ' stays empty.
                If gFooterTitle Then
                    sTitle = ""
                    sFooterText = .Value
                Else
                    sTitle = .Value
                    sFooterText = ""
                End If
                ' NO_LOGO is passed as the logo argument of the header call when the banner is
                ' excluded.
                If gExcludeBanner Then
                    sLogo = "NO_LOGO"
                Else
                    sLogo = ""
                End If
                '+ 4 - 072407
                '220:
                fsg.Add(hs.CustomHeader(oRequest, sTitle, "", gBackground, "x", gStyleSheet, LocalLinks, "", "", sLogo, "", ""))
                '- 4 - 072407
            End If
            '240:
        End With

        '250:
        fsg.Add(vbCrLf)

        '260:
        fsg.Add("<div><center><small>")
        '270:
        fsg.Add("<form name='control' method='post'>")
        '280:
        fsg.Add("<input type='hidden' name='clientinput' value=''>")
        '290:
        fsg.Add("<input type='hidden' name='clientvalue' value='yes'>")
        '300:
        fsg.Add("<input type='hidden' name='page' value='status'>")
        ' The filter choice saved by ClientRequest on the last post. A blank value becomes a
        ' single space so that it equals the " " entry FilterPulldown always offers, which keeps
        ' that entry selected. The row loop trims it and treats it as no filter.
        sFilter = Replace(GetIniSetting("ONEWIRE", "Filter", "", "xapmcs1Wire.ini"), """", "")
        If (sFilter = "") Then
            sFilter = " "
        End If
        '310:
        With fsg
            .Add("<center>")
            .Add("<input type='submit' name='Refresh' value='Refresh'>")
            .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
            .Add("Filter On&nbsp;")
            ' The pulldown submits the form as soon as its choice changes, and ClientRequest
            ' stores the new choice under Filter before doing anything else.
            .Add(FilterPulldown(oRS, sFilter))
            .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
            ' Save is the only button that writes the sensor rows and the settings sections to the
            ' ini.
            .Add("<input type='submit' name='Save' value='Save Setup Changes'>")
            .Add("</center><br>")
        End With
        '320:
        fsg.Add("<br><table  width=780 border='5' frame='box'><tr>")
        '330:
        fsg.Add(hs.FormatCell("<input type='submit' name='R' value='R'>", "TABLEHEADER", 1, "Center"))
        '340:
        fsg.Add(hs.FormatCell("<input type='submit' name='A' value='A'>", "TABLEHEADER", 1, "Center"))
        '350:
        fsg.Add(hs.FormatCell("<input type='submit' name='P' value='P'>", "TABLEHEADER", 1, "Center"))
        '360:
        fsg.Add(hs.FormatCell("<input type='submit' name='Status' value='Status'>", "TABLEHEADER", 1, "Center"))
        '370:
        fsg.Add(hs.FormatCell("<input type='submit' name='ID' value='ID'>", "TABLEHEADER", 1, "Center"))
        'Coding to support Multiple HUB Adapters adjusted here
        '390:
        If bHasHubs = True Then '+ 11 - 090907
            '400:
            fsg.Add(hs.FormatCell("<input type='submit' name='HUB' value='HUB'>", "TABLEHEADER", 1, "Center"))
        End If
        '- 11 - 090907
        '420:
        fsg.Add(hs.FormatCell("<input type='submit' name='Serial' value='Serial'>", "TABLEHEADER", 1, "Center"))
        '430:
        fsg.Add(hs.FormatCell("<input type='submit' name='Name' value='Name'>", "TABLEHEADER", 1, "Center"))
        '440:
        fsg.Add(hs.FormatCell("<input type='submit' name='Type' value='Type'>&nbsp;&nbsp;<input type='submit' name='Res' value='LowRes'>", "TABLEHEADER", 1, "Center"))
        '450:
        fsg.Add(hs.FormatCell("<input type='submit' name='Cal' value='Cal'>", "TABLEHEADER", 1, "Center"))
        '460:
        fsg.Add(hs.FormatCell("<input type='submit' name='Rev' value='Rev'>", "TABLEHEADER", 1, "Center"))
        '470:
        fsg.Add(hs.FormatCell("<input type='submit' name='Poll' value='Poll ms'>", "TABLEHEADER", 1, "Center"))
        '480:
        fsg.Add(hs.FormatCell("<input type='submit' name='Changed' value='Changed'>", "TABLEHEADER", 1, "Center"))
        '500:
        fsg.Add("</tr><tr>")
        ' Serials that already rendered an editable Poll input. Poll is stored per device, so only
        ' the first visible row of each serial gets the input and later rows of that serial show
        ' Slaved. The comparer ignores case.
        oSerialHash = New Generic.Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

        ' Sort and row filter are applied under Resume Next so that a bad expression cannot abort
        ' the page. If either setting raises, the sort is cleared and rows keep table order.
        ' Example: sSort NAME with DESC gives "NAME DESC,Channel DESC", so rows sort by name and
        ' then by channel in the same direction.
        oDataView = New DataView(oRS)
        '2350:
        On Error Resume Next
        '1240:
        With oDataView
            '1250:
            .Sort = Trim(sSort & " " & sDirection & ",Channel " & sDirection)
        End With

        '1261:
        If Not gShowRejected Then
            '1271:
            sRowFilter = "Accept<>" & IGNORE_REJECT
        Else
            '1290:
            sRowFilter = ""
        End If

        ' Rows dropped here produce neither cells nor hidden fields. On Save, ClientRequest
        ' therefore finds no Key field for them and keeps the values held in the table.
        oDataView.RowFilter = sRowFilter

        '1320:
        If Err.Number <> 0 Then
            '2370:
            oDataView.Sort = ""
            '2390:
        End If
        '2410:
        On Error GoTo ErrorHandler

        '1330:
        sBGColor = "TABLEROWEVEN"

        '1340:
        For Each oSortedRow In oDataView
            ' Each row starts unmatched and is tested against the saved filter. The filter takes
            ' one of five forms: blank, "Type <name>", "Branch <hex>", "Accepted", or a serial.
            blnMatchesFilter = False
            '1350:
            sName = oSortedRow.Item("Key").ToString()
            ' A blank or single-space filter shows every row.
            If (Trim(sFilter) = "") Then
                blnMatchesFilter = True
            Else
                ' The type name starts at character 6, after "Type ". TypeLookupName turns it back
                ' into the code held in the Type column.
                If Left(sFilter, 4) = "Type" Then
                    blnMatchesFilter = (oSortedRow.Item("Type") = TypeLookupName(Mid(sFilter, 6)))
                Else
                    ' The hub text starts at character 8, after "Branch ". FilterPulldown offers
                    ' branches only for non-zero hubs.
                    If Left(sFilter, 6) = "Branch" Then
                        blnMatchesFilter = (oSortedRow.Item("HUB") = FromHex(Mid(sFilter, 8)))
                    Else
                        ' Accepted shows only rows whose Accept value is 0.
                        If sFilter = "Accepted" Then
                            blnMatchesFilter = (oSortedRow.Item("Accept") = 0)
                        Else
                            ' Any other text matches the rows of that serial, but only while the
                            ' serial is still a SensorDictionary key. Otherwise no row matches and
                            ' every row is sent as hidden fields.
                            If (SensorDictionary.ContainsKey(sFilter)) Then
                                blnMatchesFilter = (oSortedRow.Item("Serial").ToString = sFilter)
                            End If
                        End If
                    End If
                End If
            End If
            ' A row outside the filter is carried as hidden fields named exactly like the visible
            ' inputs, so a Save posts its current settings unchanged. Accept 0 posts Ignore and
            ' Accept 2 posts Reject. Any other value posts neither, which ClientRequest reads back
            ' as 1.
            If Not blnMatchesFilter Then
                '1041:
                If oSortedRow.Item("Accept") = 0 Then
                    '1051:
                    fsHiddenRows.Add("<input type='hidden' name='Ignore" & sName & "' value='1'>")
                ElseIf oSortedRow.Item("Accept") = 2 Then
                    '1071:
                    fsHiddenRows.Add("<input type='hidden' name='Reject" & sName & "' value='1'>")
                End If
                ' The Key field is what tells ClientRequest to take this row's values from the
                ' form rather than from the table.
                fsHiddenRows.Add("<input type='hidden' name='Key" & sName & "' value='" & oSortedRow.Item("Key").ToString & "'>")
                fsHiddenRows.Add("<input type='hidden' name='Serial" & sName & "' value='" & oSortedRow.Item("Serial").ToString & "'>")
                fsHiddenRows.Add("<input type='hidden' name='Name" & sName & "' value='" & EncodeHtml(oSortedRow.Item("Name").ToString) & "'>")
                ' Same condition as the visible LowRes checkbox: only channel 0 of a temperature
                ' row carries it.
                If ((oSortedRow.Item("channel") = 0) And (oSortedRow.Item("type") = jTemperature) And (oSortedRow.Item("Resolution"))) Then
                    fsHiddenRows.Add("<input type='hidden' value='1' name='Resolution" & sName & "'>")
                End If
                ' The type is sent by name because ClientRequest converts the posted text with
                ' TypeLookupName; an unassigned row posts an empty name.
                If oSortedRow.Item("Type") < 0 Then
                    sType = ""
                Else
                    sType = DeviceTypeName(oSortedRow.Item("Type"))
                End If
                fsHiddenRows.Add("<input type='hidden' name='Type" & sName & "' value='" & EncodeHtml(sType) & "'>")
                fsHiddenRows.Add("<input type='hidden' name='Cal" & sName & "' value='" & EncodeHtml(oSortedRow.Item("Calibration").ToString) & "'>")
                If oSortedRow.Item("Reverse") Then
                    fsHiddenRows.Add("<input type='hidden' value='1' name='Reverse" & sName & "'>")
                End If
                ' Poll is posted with a minus sign in front; example: a stored 1000 posts as
                ' -1000. ClientRequest keeps a device's largest positive poll and falls back to
                ' the negated smallest only when none is positive. So a hidden row never outweighs
                ' a visible Poll input, yet the poll is still kept when all of a device's rows are
                ' hidden.
                fsHiddenRows.Add("<input type='hidden' name='Poll" & sName & "' value='-" & oSortedRow.Item("Poll") & "'>")
            Else

                '1360:
                If oSortedRow.Item("Accept") = 2 Then
                    '1370:
                    sChecked = " checked "
                Else
                    '1390:
                    sChecked = ""
                End If
                '1410:
                fsg.Add(hs.FormatCell("<input type='checkbox' value='1' " & sChecked & "name='Reject" & sName & "'>", sBGColor, 1, "Left"))
                '1420:
                If oSortedRow.Item("Accept") = 0 Then
                    '1430:
                    sChecked = " checked "
                Else
                    '1450:
                    sChecked = ""
                End If
                '1470:
                fsg.Add(hs.FormatCell("<input type='checkbox' value='1' " & sChecked & "name='Ignore" & sName & "'>", sBGColor, 1, "Left"))
                '1480:
                If oSortedRow.Item("Present") Then
                    '1490:
                    sImageColor = "green"
                Else
                    ' A sensor that is not present shows red when the channel is accepted (Accept
                    ' 0) and yellow otherwise; a present sensor shows green.
                    If oSortedRow.Item("Accept") = 0 Then
                        '1510:
                        sImageColor = "red"
                    Else
                        '1530:
                        sImageColor = "yellow"
                    End If
                End If
                '1550:
                fsg.Add(hs.FormatCell("<img src='\images\sensors\led-" & sImageColor & ".gif'>", sBGColor, 1, "Left"))
                '1560:
                fsg.Add(hs.FormatCell(oSortedRow.Item("Value").ToString, sBGColor, 1, "Left"))
                '1570:
                fsg.Add(hs.FormatCell(ToLongHex(Val(oSortedRow.Item("ID"))), sBGColor, 1, "Left"))
                '1580:
                If bHasHubs Then
                    '1590:
                    If oSortedRow.Item("HUB") = 0 Then
                        '1600:
                        fsg.Add(hs.FormatCell("&nbsp;", sBGColor, 1, "Left"))
                    Else
                        '1620:
                        fsg.Add(hs.FormatCell(ToLongHex(oSortedRow.Item("HUB")), sBGColor, 1, "center"))
                    End If
                End If
                '1650:
                fsg.Add(hs.FormatCell(oSortedRow.Item("Serial").ToString & "<input type='hidden' name='Key" & sName & "' value='" & oSortedRow.Item("Key").ToString & "'><input type='hidden' name='Serial" & sName & "' value='" & oSortedRow.Item("Serial").ToString & "'>", sBGColor, 1, "Left"))
                '1660:
                fsg.Add(hs.FormatCell("<input type='text' name='Name" & sName & "' value='" & EncodeHtml(oSortedRow.Item("Name").ToString) & "' size='20'>", sBGColor, 1, "Left"))
                '1670:
                If (oSortedRow.Item("channel") = 0) And (oSortedRow.Item("type") = jTemperature) Then
                    '1680:
                    If oSortedRow.Item("Resolution") Then
                        '1690:
                        sChecked = " checked "
                    Else
                        '1710:
                        sChecked = ""
                    End If
                    '1730:
                    fsg.Add(hs.FormatCell(ControlPulldown("Type" & sName, oSortedRow.Item("Type"), oSortedRow.Item("ValidTypes").ToString) & _
                                         "&nbsp;<input type='checkbox' value='1' " & _
                                         sChecked & _
                                         "name='Resolution" & sName & "'>", sBGColor, 1, "Left"))
                Else
                    '1750:
                    fsg.Add(hs.FormatCell(ControlPulldown("Type" & sName, oSortedRow.Item("Type"), oSortedRow.Item("ValidTypes").ToString), sBGColor, 1, "Left"))
                End If

                '1770:
                fsg.Add(hs.FormatCell("<input type='text' name='Cal" & sName & "' value='" & EncodeHtml(oSortedRow.Item("Calibration").ToString) & "' size='4'>", sBGColor, 1, "Left"))
                '1780:
                If oSortedRow.Item("Reverse") Then
                    '1790:
                    sChecked = " checked "
                Else
                    '1810:
                    sChecked = ""
                End If
                '1830:
                fsg.Add(hs.FormatCell("<input type='checkbox' value='1' " & _
                                     sChecked & _
                                     "name='Reverse" & sName & "'>", sBGColor, 1, "Left"))
                ' In the Poll column, a wind-gust row shows fixed text and does not claim the
                ' device's Poll input. A hub-switch row, or any row of a serial that already has
                ' the input, shows Slaved and posts no Poll field. ClientRequest reads the missing
                ' field as 0, which leaves the device's poll to its other rows.
                sSerial = oSortedRow.Item("Serial").ToString
                If (oSortedRow.Item("Type") = jWindGust) Then
                    fsg.Add(hs.FormatCell("<=15000", sBGColor, 1, "Left"))
                ElseIf oSerialHash.ContainsKey(sSerial) Or (oSortedRow.Item("Type") = jHubSwitch) Then
                    fsg.Add(hs.FormatCell("Slaved", sBGColor, 1, "Left"))
                    ' The negation goes through the view into the oRS row, so the table
                    ' ClientRequest reads next holds a negative poll for this row.
                    If oSortedRow.Item("Poll") > 0 Then
                        oSortedRow.Item("Poll") = -oSortedRow.Item("Poll")
                    End If
                Else
                    ' The first editable row for this serial claims the Poll input.
                    oSerialHash.Add(sSerial, sSerial)
                    '1840:
                    fsg.Add(hs.FormatCell("<input type='text' name='Poll" & sName & "' value='" & oSortedRow.Item("Poll") & "' size='6'>", sBGColor, 1, "Left"))
                End If

                '1850:
                fsg.Add(hs.FormatCell(ShowDate(oSortedRow.Item("Changed")), sBGColor, 1, "Left"))
                '1860:
                If oSortedRow.Item("Control") Then
                    '1870:
                    If oSortedRow.Item("Type") = jRelay Then
                        '1880:
                        fsg.Add(hs.FormatCell("&nbsp;&nbsp;<input type='button' onClick='ClearSubmit(this)' name='" & sName & "' value='ON'>" & _
                                             "&nbsp;&nbsp;&nbsp;<input type='button' onClick='ClearSubmit(this)' name='" & sName & "' value='OFF'>", sBGColor, 1, "Left"))
                    ElseIf oSortedRow.Item("Type") = jThermocron Then
                        ' Relay rows get ON and OFF buttons, thermocron rows a Mission button, and
                        ' the other control rows (index and text) an Enter button with a Text<Key>
                        ' box. Each button is named by the row Key so that ClearSubmit can pass it
                        ' on.
                        fsg.Add(hs.FormatCell("<input type='button' onClick='ClearSubmit(this)' name='" & sName & "' value='Mission'>", sBGColor, 1, "Left"))
                    Else
                        '1900:
                        fsg.Add(hs.FormatCell("<input type='button' onClick='ClearSubmit(this)' name='" & sName & "' value='Enter'><input type='text' size='5' value='' name='Text" & sName & "' value=''>", sBGColor, 1, "Left"))
                    End If
                End If
                '1930:
                fsg.Add("</tr><tr>")
                '1940:
                If sBGColor = "TABLEROWEVEN" Then
                    '1950:
                    sBGColor = "TABLEROWODD"
                Else
                    '1970:
                    sBGColor = "TABLEROWEVEN"
                End If
            End If
            '2000:
        Next 'Datarows
        ' The settings sections follow in a fixed order, still inside the form named control, so
        ' Save posts them together with the sensor rows. ClientRequest saves under ONEWIRE only
        ' the field names listed in gArrIniKey, plus the SigDigits fields. A new input here
        ' therefore also needs its name in that list to be stored.
        fsg.Add("</table><img src=\images\sensors\blank3.gif><table>")
        '2010:
        AddSerialComm(fsg)
        '2020:
        AddHardwareConfiguration(fsg)
        '2030:
        AddUnitsofMeasure(fsg)
        '2040:
        AddSignificantDigits(fsg)
        '2050:
        AddUserLabels(fsg)
        '2060:
        AddCalibration(fsg)
        '2070:
        AddFormatting(fsg)
        '2080:
        AddRejected(fsg)
        '2090:
        AddHumidity(fsg)
        '2100:
        AddBarometricPressure(fsg)
        '2110:
        AddLCD(fsg)
        '2120:
        AddxAP(fsg)
        '2130:
        AddQuery(fsg)
        ' Hidden fields for filtered-out rows come last, still inside the form, so they post with
        ' every submit.
        fsg.Add(fsHiddenRows.Value)

        '2140:
        fsg.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'>")
        '2150:
        fsg.Add("<form name='hcontrol' method='post'>")
        '2160:
        fsg.Add("<input type='hidden' name='clientinput' value=''>")
        '2170:
        fsg.Add("<input type='hidden' name='clientvalue' value='yes'>")
        '2180:
        fsg.Add("<input type='hidden' name='page' value='status'>")
        '2190:
        fsg.Add("</form>")
        '2200:
        fsg.Add("</IFRAME>")
        '2210:
        fsg.Add("</tr></table></form></small></center></div>")
        ' The footer text is the title only when gFooterTitle moved it there; otherwise it is
        ' empty.
        fsg.Add(hs.CustomFooter(sFooterText))

        '+ 6 - 082107
        '2220:
        oSerialHash = Nothing
        fsHiddenRows = Nothing
        '- 6 - 082107

ExitHandler:
        '2230:
        Exit Sub
' An error ends rendering here, and whatever fsg holds so far is what Status_ASP returns.
ErrorHandler:
        '2240:
        Call hsWritelog(THIS_MODULE, THIS_PROC)
        '2250:
        Resume ExitHandler

    End Sub
    ''' <summary>
    ''' Builds the navigation links passed to the header: the status page, communications and
    ''' messages, each followed by a bar separator.
    ''' </summary>
    Public Function LocalLinks() As String
        Dim oStringBuilder As New System.Text.StringBuilder
        oStringBuilder.Append("<center>")
        oStringBuilder.Append("<a href=""/stat"" target=""_top"">OneWire</a> |")
        oStringBuilder.Append("<a href=""/comm"" target=""_top"">Communications</a> |")
        oStringBuilder.Append("<a href=""/mess"" target=""_top"">Messages</a> |")
        LocalLinks = oStringBuilder.ToString
        oStringBuilder = Nothing
    End Function
    ''' <summary>
    ''' Returns the page header from the COM server created by CreateObject, attached on first use
    ''' and cached in gHS. Errors are checked inline: if attaching fails, or GetPageHeader fails,
    ''' the same header call used elsewhere in this module supplies the header instead. Relative
    ''' onClick links in the returned header are made absolute by inserting the http scheme,
    ''' gThisComputer and the port from the svrport setting (default 80) before the leading slash.
    ''' </summary>
    Public Function BuildHSHeader(ByRef oRequest As xapHTTPTray.Request, ByRef sValue As String) As String
        '10: 
        On Error Resume Next
        '20: 
        Dim sPort As String
        Dim sHead As String
        ' Only a missing connection is retried; once gHS is set, it is reused for every later
        ' page.
        If gHS Is Nothing Then
            '30: 
            gHS = CreateObject("Homeseer.Application")
            '40: 
            If Err.Number <> 0 Then
                '50: 
                Call hsWritelog("xapmcs1Wire", "BuildHSHeader not able to attach to Homeseer ")
                '60: 
                gHS = Nothing
                '70: 
                '+ 4 - 072407
                Return hs.CustomHeader(oRequest, sValue, "", gBackground, "x", gStyleSheet, LocalLinks, "", "", "", "", "")
                '- 4 - 072407
            End If
        End If
        '110: 
        Err.Clear()
        '120: 
        sPort = gHS.GetIniSetting("Settings", "svrport", "80")
        '130: 
        If Err.Number <> 0 Then
            '140: 
            Call hsWritelog("xapmcs1Wire", "BuildHSHeader not able to use Homeseer WebServerPort , HS=" & TypeName(gHS))
            '150: 
            Err.Clear()
        End If
        '170: 
        sHead = Replace(gHS.GetPageHeader(sValue, "", "", False, False, False, False, False), "onClick=""location.href='/", "onClick=""location.href='http://" & gThisComputer & ":" & sPort & "/")
        '180: 
        If Err.Number <> 0 Then
            '190: 
            Call hsWritelog("xapmcs1Wire", "BuildHSHeader not able to use Homeseer GetPageHeader ")
            '200: 
            '+ 4 - 072407
            sHead = hs.CustomHeader(oRequest, sValue, "", gBackground, "x", gStyleSheet, LocalLinks, "", "", "", "", "")
            '- 4 - 072407
        End If
        '220: 
        Err.Clear()
        '230: 
        Return sHead
    End Function
    ''' <summary>
    ''' Turns a hub device key and channel into the number stored in the HUB column: Index*8+channel
    ''' of that key's sensor. It returns 0 when the key is empty or not in SensorDictionary.
    ''' Example: a sensor with Index 3 and channel 2 gives 26. FormatScreen shows 0 as a blank cell,
    ''' and FilterPulldown lists no Branch for it.
    ''' </summary>
    Private Function HubID(ByRef sDevice As String, ByRef iChannel As Short) As Short

        If sDevice = "" Then
            HubID = 0
        ElseIf (SensorDictionary.ContainsKey(sDevice)) Then
            HubID = SensorDictionary.Item(sDevice).Index * 8 + iChannel
        Else
            HubID = 0
        End If
    End Function
    ''' <summary>
    ''' Writes the serial-comm section: the port list (comma-separated in one field), the adapter
    ''' type, and two submit buttons. ClientRequest answers DS9097Ports with a port search and
    ''' DS9097Poll with a device search, each sent to GetSensorData as a SensorQueue. As in every
    ''' section writer, an error is logged and leaves the part already appended in the buffer.
    ''' </summary>
    Private Sub AddSerialComm(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("Serial Comm", "TABLEHEADER", 2, "Center"))
            '50:
            .Add("</tr>")
            '60:
            sBGColor = "TABLEROWODD"
            '70:
            .Add(hs.FormatCell("Comm Port(s)&nbsp;<input type='text' size='12' name='DSPort' value='" & _
                               EncodeHtml(GetIniSetting("ONEWIRE", "DSPort", "", "xapmcs1Wire.ini")) & "'>&nbsp;comma-separated", _
                               sBGColor, 1, "Center"))
            '71:
            .Add(hs.FormatCell("Adapter Type&nbsp;<input type='text' size='25' name='AdapterType' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "AdapterType", "DS9097U_DS9480", "xapmcs1Wire.ini")) & "'>", _
                   sBGColor, 1, "Center"))
            '100:
            .Add("</tr><tr>")
            '80:
            .Add(hs.FormatCell("<input type='submit' name='DS9097Ports' value='Search for Comm Ports'>", sBGColor, 1, "Center"))
            '90:
            .Add(hs.FormatCell("<input type='submit' name='DS9097Poll' value='Search for Devices'>", sBGColor, 1, "Center"))
            '101:
            .Add("</tr>")
            '110:
            .Add("</table>")
        End With
        '120:
ExitHandler:
        Exit Sub
ErrorHandler:
        '140:
        Call hsWritelog("xapmcs1Wire", "AddSerialComm")
        Resume ExitHandler
        '150:
    End Sub
    ''' <summary>
    ''' Writes the hardware section. AlarmingSwitches is one radio pair valued 0 and 1; the ini
    ''' value, read through ToBoolean, decides which one is checked. The north direction index is a
    ''' 0-15 pulldown from WindPulldown, and the offset is a free text field. Example: a stored
    ''' NorthDirection of "4" preselects option 4.
    ''' </summary>
    Private Sub AddHardwareConfiguration(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        Dim sALarmingSwitchesYn As String, sNALarmingSwitchesYn As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("Hardware Configuration", "TABLEHEADER", 3, "Center"))
            '50:
            .Add("</tr>")
            '60:
            sBGColor = "TABLEROWODD"
            '70:
            If ToBoolean(GetIniSetting("ONEWIRE", "AlarmingSwitches", "0", "xapmcs1Wire.ini")) Then
                '80:
                sNALarmingSwitchesYn = ""
                '90:
                sALarmingSwitchesYn = " checked"
                '100:
            Else
                '110:
                sNALarmingSwitchesYn = " checked"
                '120:
                sALarmingSwitchesYn = ""
            End If
            '140:
            .Add(hs.FormatCell("Some switches w/o alarm&nbsp;<input type='radio' value='0' name='AlarmingSwitches'" & _
                               sNALarmingSwitchesYn & "><br>All switches with alarm&nbsp;<input type='radio' value='1' name='AlarmingSwitches'" & _
                               sALarmingSwitchesYn & ">", _
                               sBGColor, 2, "Center"))
            '150:
            .Add(hs.FormatCell("North Direction Index (DS2450)&nbsp;" & _
                                                        WindPulldown("NorthDirection", Val(GetIniSetting("ONEWIRE", "NorthDirection", "0", "xapmcs1Wire.ini"))) & _
                               "<br>North Direction Offset (DS2408/DS2438)&nbsp;" & _
                                "<input type='text' value='" & EncodeHtml(GetIniSetting("ONEWIRE", "NorthDirection2", "", "xapmcs1Wire.ini")) & _
                                "' name='NorthDirection2' size='2'>", sBGColor, 1, "Center"))
            '160:
            .Add("</tr>")
            '170:
            .Add("</table>")
        End With
        '180:
ExitHandler:
        Exit Sub
ErrorHandler:
        '200:
        Call hsWritelog("xapmcs1Wire", "AddHardwareConfiguration")
        Resume ExitHandler
        '210:
    End Sub
    ''' <summary>
    ''' Writes the units section: a significant-digits checkbox and one radio group per quantity.
    ''' Each group posts 0 for the imperial unit and 1 for metric, and wind speed has a third
    ''' choice, 2. The decimal character field defaults to a period.
    ''' </summary>
    Private Sub AddUnitsofMeasure(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        Dim i As Short
        Dim sSTA As String, sSTB As String, sSTC As String
        Dim sIni As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("Units of Measure", "TABLEHEADER", 3, "Center"))
            '50:
            .Add("</tr>")
            '60:
            If ToBoolean(GetIniSetting("ONEWIRE", "showsignificantdigits", "", "xapmcs1Wire.ini")) Then
                '70:
                sIni = " checked"
                '80:
            Else
                '90:
                sIni = ""
                '100:
            End If
            '110:
            sBGColor = "TABLEROWODD"
            '120:
            .Add(hs.FormatCell("<input type='checkbox' value='1' name='showsignificantdigits'" & sIni & ">&nbsp;show significant digits", sBGColor, 1, "Center"))
            '130:
            If ToBoolean(GetIniSetting("ONEWIRE", "metrictemp", "", "xapmcs1Wire.ini")) Then
                '140:
                sSTA = ""
                '150:
                sSTB = " checked"
                '160:
            Else
                '170:
                sSTA = " checked"
                '180:
                sSTB = ""
                '190:
            End If
            '200:
            .Add(hs.FormatCell("Temperature&nbsp;<input type='radio' value='0' name='metrictemp'" & sSTA & ">&nbsp;F&nbsp;&nbsp;<input type='radio' value='1' name='metrictemp'" & sSTB & ">&nbsp;C", sBGColor, 1, "Center"))
            '210:
            If ToBoolean(GetIniSetting("ONEWIRE", "metricbaro", "", "xapmcs1Wire.ini")) Then
                '220:
                sSTA = ""
                '230:
                sSTB = " checked"
                '240:
            Else
                '250:
                sSTA = " checked"
                '260:
                sSTB = ""
                '270:
            End If
            '280:
            .Add(hs.FormatCell("Pressure&nbsp;<input type='radio' value='0' name='metricbaro'" & sSTA & ">&nbsp;inHg&nbsp;&nbsp;<input type='radio' value='1' name='metricbaro'" & sSTB & ">&nbsp;kpa ", sBGColor, 1, "Center"))
            '290:
            .Add("</tr><tr>")
            '300:
            If ToBoolean(GetIniSetting("ONEWIRE", "metricrain", "", "xapmcs1Wire.ini")) Then
                '310:
                sSTA = ""
                '320:
                sSTB = " checked"
                '330:
            Else
                '340:
                sSTA = " checked"
                '350:
                sSTB = ""
                '360:
            End If
            '370:
            .Add(hs.FormatCell("Rainfall&nbsp;<input type='radio' value='0' name='metricrain'" & sSTA & ">&nbsp;in&nbsp;&nbsp;<input type='radio' value='1' name='metricrain'" & sSTB & ">&nbsp;mm", sBGColor, 1, "Center"))
            ' Wind speed is read as a number. 1 checks kph, 2 checks kt, and anything else checks
            ' mph, including an empty setting, for which Val gives 0.
            i = Val(GetIniSetting("ONEWIRE", "metricwind", "", "xapmcs1Wire.ini"))
            '380:
            If i = 1 Then
                '390:
                sSTA = ""
                '400:
                sSTB = " checked"
                sSTC = ""
                '410:
            ElseIf i = 2 Then
                '420:
                sSTA = ""
                '430:
                sSTB = ""
                sSTC = " checked"
            Else
                '421:
                sSTA = " checked"
                '431:
                sSTB = ""
                sSTC = ""
                '440:
            End If
            '450:
            .Add(hs.FormatCell("Windspeed&nbsp;<input type='radio' value='0' name='metricwind'" & sSTA & ">&nbsp;mph&nbsp;&nbsp;<input type='radio' value='1' name='metricwind'" & sSTB & ">&nbsp;kph&nbsp;&nbsp;<input type='radio' value='2' name='metricwind'" & sSTC & ">&nbsp;kt", sBGColor, 1, "Center"))
            '460:
            .Add(hs.FormatCell("Decimal Character&nbsp;<input type='text'  size='1' name='decimalcharacter' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "decimalcharacter", ".", "xapmcs1Wire.ini")) & "'>", _
                   sBGColor, 1, "Center"))
            '470:
            .Add("</tr>")
            '480:
            .Add("</table>")
        End With
        '490:
ExitHandler:
        Exit Sub
ErrorHandler:
        '510:
        Call hsWritelog("xapmcs1Wire", "AddUnitsofMeasure")
        Resume ExitHandler
        '520:
    End Sub
    ''' <summary>
    ''' Drawn only when gShowSignificantDigits is set. Device types are laid out two per row in
    ''' fields named SigDigits&lt;index&gt;, prefilled from SIGNIFICANT_DIGITS; the key is the type
    ''' name without spaces and the default comes from Significant_Digits. Example: with type
    ''' indexes 0 to 10, the rows hold 0-1, 2-3 through 8-9, then 10 alone with a blank cell
    ''' spanning the rest. ClientRequest saves only non-empty SigDigits fields, so hiding this
    ''' section leaves the stored digits alone.
    ''' </summary>
    Private Sub AddSignificantDigits(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        If Not gShowSignificantDigits Then Exit Sub
        '50:
        Dim i As Short
        Dim sBGColor As String

        ' New Table for Significant digits
        With fs
            '60:
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '70:
            .Add(hs.FormatCell("Significant Digits", "TABLEHEADER", 4, "Center"))
            '80:
            .Add("</tr><tr>")
            '90:
            .Add(hs.FormatCell("Device Type", "TABLEHEADER", 1, "Center"))
            '100:
            .Add(hs.FormatCell("Significant Digits", "TABLEHEADER", 1, "Center"))
            '110:
            .Add(hs.FormatCell("Device Type", "TABLEHEADER", 1, "Center"))
            '120:
            .Add(hs.FormatCell("Significant Digits", "TABLEHEADER", 1, "Center"))
            '130:
            .Add("</tr>")
            '140:
            sBGColor = "TABLEROWODD"
            '150:
            For i = 0 To UBound(DeviceTypeName) Step 2

                '160:
                .Add("</tr><tr>")
                '170:
                .Add(hs.FormatCell(DeviceTypeName(i), sBGColor, 1, "Right"))
                '180:
                .Add(hs.FormatCell("<input type='text' name='SigDigits" & i & "' size='3' value='" & EncodeHtml(GetIniSetting("SIGNIFICANT_DIGITS", Replace(DeviceTypeName(i), " ", ""), Significant_Digits(i), "xapmcs1Wire.ini")) & "'>", sBGColor, 1, "Left"))

                '190:
                If i = UBound(DeviceTypeName) Then
                    '200:
                    .Add(hs.FormatCell("&nbsp;", sBGColor, 2, "Center"))
                Else
                    '220:
                    .Add(hs.FormatCell(DeviceTypeName(i + 1), sBGColor, 1, "Right"))
                    '230:
                    .Add(hs.FormatCell("<input type='text' name='SigDigits" & (i + 1) & "' size='3' value='" & EncodeHtml(GetIniSetting("SIGNIFICANT_DIGITS", Replace(DeviceTypeName(i + 1), " ", ""), Significant_Digits(i + 1), "xapmcs1Wire.ini")) & "'>", sBGColor, 1, "Left"))
                End If
                '250:
                .Add("</tr>")
            Next
            '270:
            .Add("</table>")
        End With
        '280:
ExitHandler:
        Exit Sub
ErrorHandler:
        '300:
        Call hsWritelog("xapmcs1Wire", "AddSignificantDigits")
        Resume ExitHandler
        '310:

    End Sub
    ''' <summary>
    ''' Writes two tables. Formatting covers icons, style sheet, header choice, header links,
    ''' background, banner and title placement; Miscellaneous covers the debug log and the serial
    ''' filter. Each checkbox reflects its ini value through ToBoolean and posts 1 when ticked,
    ''' nothing otherwise. DebugLog is read without the local GetIniSetting wrapper, which makes no
    ''' difference here because ToBoolean strips quotes itself.
    ''' </summary>
    Private Sub AddFormatting(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        Dim sSIYN As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("Formatting", "TABLEHEADER", 3, "Center"))
            '50:
            .Add("</tr>")
            '60:
            sBGColor = "TABLEROWODD"
            '70:
            If ToBoolean(GetIniSetting("ONEWIRE", "ShowIcons", "1", "xapmcs1Wire.ini")) Then
                '80:
                sSIYN = " checked"
                '90:
            Else
                '100:
                sSIYN = ""
                '110:
            End If
            '120:
            .Add(hs.FormatCell("Show Icons&nbsp;<input type='checkbox'" & sSIYN & " name='ShowIcons' value='1'>", sBGColor, 1, "Center"))
            '130:
            .Add(hs.FormatCell("Style Sheet File&nbsp;<input type='text'  size='40' name='StyleSheet' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "StyleSheet", "xapmcs1Wire\StyleNoBody.css", "xapmcs1Wire.ini")) & "'>", _
                   sBGColor, 2, "Center"))
            '150:
            .Add("</tr><tr>")
            '220:

            If ToBoolean(GetIniSetting("ONEWIRE", "HSHeader", "0", "xapmcs1Wire.ini")) Then
                '230:
                sSIYN = " checked"
                '240:
            Else
                '250:
                sSIYN = ""
                '260:
            End If
            '270:
            .Add(hs.FormatCell("Use Homeseer Header&nbsp;<input type='checkbox'" & sSIYN & " name='HSHeader' value='1'>", sBGColor, 1, "Center"))

            '132:
            .Add(hs.FormatCell("Header Links File&nbsp;<input type='text'  size='40' name='HeaderLinks' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "HeaderLinks", "xapmcs1Wire\Links.htm", "xapmcs1Wire.ini")) & "'>", _
                   sBGColor, 2, "Center"))

            '152:
            .Add("</tr><tr>")

            '140:
            .Add(hs.FormatCell("Background&nbsp;<input type='text'  size='8' name='Background' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "Background", "E0E0E0", "xapmcs1Wire.ini")) & "'>", _
                   sBGColor, 1, "Center"))

            '71:
            If ToBoolean(GetIniSetting("ONEWIRE", "ExcludeBanner", "0", "xapmcs1Wire.ini")) Then
                '81:
                sSIYN = " checked"
                '91:
            Else
                '101:
                sSIYN = ""
                '111:
            End If

            '141:
            .Add(hs.FormatCell("Exclude Banner&nbsp;<input type='checkbox'  value='1' name='ExcludeBanner' " & sSIYN & ">", sBGColor, 1, "Center"))

            '72:
            If ToBoolean(GetIniSetting("ONEWIRE", "FooterTitle", "0", "xapmcs1Wire.ini")) Then
                '82:
                sSIYN = " checked"
                '92:
            Else
                '102:
                sSIYN = ""
                '112:
            End If

            '143:
            .Add(hs.FormatCell("Title on Footer&nbsp;<input type='checkbox'  value='1' name='FooterTitle' " & sSIYN & ">", sBGColor, 1, "Center"))


            '151:
            .Add("</tr><table>")
            '301:
            .Add("<br><Table width='600' border='5' frame='box'><tr>")

            '401:
            .Add(hs.FormatCell("Miscellaneous", "TABLEHEADER", 3, "Center"))

            '501:
            .Add("</tr>")
            '160:
            If ToBoolean(hs.GetIniSetting("ONEWIRE", "DebugLog", "0", "xapmcs1Wire.ini")) Then
                '170:
                sSIYN = " checked"
                '180:
            Else
                '190:
                sSIYN = ""
                '200:
            End If
            '210:
            .Add(hs.FormatCell("Debug&nbsp;<input type='checkbox'" & sSIYN & " name='DebugLog' value='1'>", sBGColor, 1, "Center"))

            '224:
            If ToBoolean(GetIniSetting("ONEWIRE", "NoSerialFilter", "0", "xapmcs1Wire.ini")) Then
                '234:
                sSIYN = " checked"
                '244:
            Else
                '254:
                sSIYN = ""
                '264:
            End If
            '271:
            .Add(hs.FormatCell("Exclude Serial # in Filter&nbsp;<input type='checkbox'" & sSIYN & " name='NoSerialFilter' value='1'>", sBGColor, 2, "Center"))
            '300:
            .Add("</tr></table>")
        End With
        '310:
ExitHandler:
        Exit Sub
ErrorHandler:
        '330:
        Call hsWritelog("xapmcs1Wire", "AddFormatting")
        Resume ExitHandler
        '340:
    End Sub
    ''' <summary>
    ''' Writes the rejected-sensor section. One checkbox sets whether rejected and deleted rows are
    ''' shown (checked by default); the other sets whether a sensor is kept once all its channels
    ''' are rejected. After a Save, ClientRequest runs RemoveIgnoredDevices unless gRetainRejected
    ''' is set.
    ''' </summary>
    Private Sub AddRejected(ByRef fs As FastString)
        '+ 12 - 090907
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        Dim sSIYN As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("Rejected Sensor Management", "TABLEHEADER", 2, "Center"))
            '50:
            .Add("</tr>")
            '60:
            sBGColor = "TABLEROWODD"
            '70:
            If ToBoolean(GetIniSetting("ONEWIRE", "ShowRejected", "1", "xapmcs1Wire.ini")) Then
                '80:
                sSIYN = " checked"
                '90:
            Else
                '100:
                sSIYN = ""
                '110:
            End If
            '120:
            .Add(hs.FormatCell("Show Rejected and Deleted&nbsp;<input type='checkbox'" & sSIYN & " name='ShowRejected' value='1'>", sBGColor, 1, "Center"))
            '130:
            If ToBoolean(GetIniSetting("ONEWIRE", "RetainRejected", "0", "xapmcs1Wire.ini")) Then
                '140:
                sSIYN = " checked"
                '150:
            Else
                '160:
                sSIYN = ""
                '170:
            End If
            '180:
            .Add(hs.FormatCell("Retain sensor when all uses have been rejected&nbsp;<input type='checkbox'" & sSIYN & " name='RetainRejected' value='1'>", sBGColor, 1, "Center"))
            '190:
            .Add("</tr></table>")
        End With
        '200:
ExitHandler:
        Exit Sub
ErrorHandler:
        '220:
        Call hsWritelog("xapmcs1Wire", "AddRejected")
        Resume ExitHandler
        '230:
        '- 12 - 090907
    End Sub
    ''' <summary>
    ''' Writes the humidity section. The limit checkbox uses IsChecked, which yields " checked " for
    ''' a stored 1 or true.
    ''' </summary>
    Private Sub AddHumidity(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("Humidity", "TABLEHEADER", 2, "Center"))
            '50:
            .Add("</tr>")
            '60:
            sBGColor = "TABLEROWODD"
            '70:
            .Add(hs.FormatCell("Minimum Humidity&nbsp;<input type='text'  size='4' name='minimumhumidity' value='" & _
                               EncodeHtml(GetIniSetting("ONEWIRE", "minimumhumidity", "20", "xapmcs1Wire.ini")) & "'>", _
                               sBGColor, 1, "Center"))
            '80:
            .Add(hs.FormatCell("Limit Humidity to 100%&nbsp;<input type='checkbox' name='limithumidity' value='1'" & IsChecked(GetIniSetting("ONEWIRE", "limithumidity", "", "xapmcs1Wire.ini")) & ">", sBGColor, 1, "Center"))
            '90:
            .Add("</tr>")
            '100:
            .Add("</table>")
        End With
        '110:
ExitHandler:
        Exit Sub
ErrorHandler:
        '130:
        Call hsWritelog("xapmcs1Wire", "AddHumidity")
        Resume ExitHandler
        '140:
    End Sub
    ''' <summary>
    ''' Writes the barometer section: slope (default 1), offset (default 0), and the slow and fast
    ''' rate weights, which default to empty.
    ''' </summary>
    Private Sub AddBarometricPressure(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("Barometric Pressure", "TABLEHEADER", 2, "Center"))
            '50:
            .Add("</tr>")
            '60:
            sBGColor = "TABLEROWODD"
            '70:
            .Add(hs.FormatCell("Barometer Slope&nbsp;<input type='text'  size='3' name='barocalibrationslope' value='" & _
                               EncodeHtml(GetIniSetting("ONEWIRE", "barocalibrationslope", "1", "xapmcs1Wire.ini")) & _
                               "'>&nbsp;(alt adjust)", _
                               sBGColor, 1, "Center"))
            '80:
            .Add(hs.FormatCell("Barometer Offset&nbsp;<input type='text'  size='3' name='barocalibrationoffset' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "barocalibrationoffset", "0", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;inHg/kpa", _
                   sBGColor, 1, "Center"))
            '90:
            .Add("</tr><tr>")
            '100:
            .Add(hs.FormatCell("Rate Slow Weight&nbsp;<input type='text'  size='3' name='slowweight' value='" & EncodeHtml(GetIniSetting("ONEWIRE", "slowweight", "", "xapmcs1Wire.ini")) & "'>", sBGColor, 1, "Center"))
            '110:
            .Add(hs.FormatCell("Rate Fast Weight&nbsp;<input type='text'  size='3' name='fastweight' value='" & EncodeHtml(GetIniSetting("ONEWIRE", "fastweight", "", "xapmcs1Wire.ini")) & "'>", sBGColor, 1, "Center"))
            '120:
            .Add("</tr>")
            '130:
            .Add("</table>")
        End With
        '140:
ExitHandler:
        Exit Sub
ErrorHandler:
        '160:
        Call hsWritelog("xapmcs1Wire", "AddBarometricPressure")
        Resume ExitHandler
        '170:
    End Sub
    ''' <summary>
    ''' Writes the LCD section. A radio pair for the display kind is valued 0 and 1 and checked from
    ''' LCDType through ToBoolean; text fields hold the rows (default 2) and columns (default 16).
    ''' </summary>
    Private Sub AddLCD(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sALR As String, sNALR As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("LCD Display", "TABLEHEADER", 2, "Center"))
            '50:
            .Add("</tr><tr>")
            '60:
            If ToBoolean(GetIniSetting("ONEWIRE", "LCDType", "0", "xapmcs1Wire.ini")) Then
                '70:
                sNALR = ""
                '80:
                sALR = " checked"
                '90:
            Else
                '100:
                sNALR = " checked"
                '110:
                sALR = ""
                '120:
            End If
            '130:
            .Add(hs.FormatCell("<input type='radio' value='0' name='lcdtype'" & sNALR & ">&nbsp;AAG&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' value='1' name='lcdtype'" & sALR & ">&nbsp;Hobby-Boards", "TABLEROWODD", 1, "Center"))
            '140:
            .Add(hs.FormatCell("Rows&nbsp;<input type='text' size='2' name='LCDRows' value='" & EncodeHtml(GetIniSetting("ONEWIRE", "LCDRows", "2", "xapmcs1Wire.ini")) & "'>&nbsp;&nbsp;&nbsp;Columns&nbsp;<input type='text' size='2' name='LCDCols' value='" & EncodeHtml(GetIniSetting("ONEWIRE", "LCDCols", "16", "xapmcs1Wire.ini")) & "'>", "TABLEROWODD", 1, "Center"))
            '150:
            .Add("</table>")
        End With
        '160:
ExitHandler:
        Exit Sub
ErrorHandler:
        '180:
        Call hsWritelog("xapmcs1Wire", "AddLCD")
        Resume ExitHandler
        '190:
    End Sub

    ''' <summary>
    ''' Writes the counter calibration table. Each counter type has a count multiplier, which the
    ''' heading says is multiplied by the row's Cal entry, and all but wind speed have a rate weight
    ''' between 0 and 1. The on-screen User 1 line reads user0calibration and user0weight with
    ''' gUser0Units. User 2 reads user2calibration and user2weight with gUser2Units.
    ''' </summary>
    Private Sub AddCalibration(ByRef fs As FastString)
        '+ 7 - 082107
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("Counter Calibrations - Multiplied by Sensor-Specific Cal Column Entry", "TABLEHEADER", 2, "Center"))
            '50:
            .Add("</tr><tr>")
            '41:
            .Add(hs.FormatCell("Count Mutiplier", "TABLEHEADER", 1, "Center"))
            '42:
            .Add(hs.FormatCell("Rate Smooting Weight (0=no smooting)", "TABLEHEADER", 1, "Center"))
            '51:
            .Add("</tr>")
            '60:
            sBGColor = "TABLEROWODD"
            '70:
            .Add(hs.FormatCell("Wind Speed&nbsp;<input type='text'  size='5' name='windcalibration' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "windcalibration", "1", "xapmcs1Wire.ini")) & "'>&nbsp;count per mph", _
                   sBGColor, 1, "Right"))
            '80:
            .Add(hs.FormatCell("&nbsp;", sBGColor, 1, "Right"))
            '90:
            .Add("</tr><tr>")
            '81:
            .Add(hs.FormatCell("Water Flow&nbsp;<input type='text'  size='5' name='waterflowcalibration' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "waterflowcalibration", "1", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;count per gallon", _
                   sBGColor, 1, "Right"))
            '82:
            .Add(hs.FormatCell("Water Flow Rate&nbsp;<input type='text'  size='2' name='waterflowweight' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "waterflowweight", "0.8", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;(0 to 1)", _
                   sBGColor, 1, "Right"))
            '91:
            .Add("</tr><tr>")
            '101:
            .Add(hs.FormatCell("Rainfall&nbsp;<input type='text'  size='5' name='rainfallcalibration' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "rainfallcalibration", "1", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;count per 0.01 inch", _
                   sBGColor, 1, "Right"))
            '100:
            .Add(hs.FormatCell("Rainfall Rate&nbsp;<input type='text'  size='2' name='rainfallweight' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "rainfallweight", "0.2", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;(0 to 1)", _
                   sBGColor, 1, "Right"))
            '92:
            .Add("</tr><tr>")
            '112:
            .Add(hs.FormatCell("Wattage&nbsp;<input type='text'  size='5' name='wattagecalibration' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "wattagecalibration", "1", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;count per watt", _
                   sBGColor, 1, "Right"))
            '110:
            .Add(hs.FormatCell("Wattage Rate&nbsp;<input type='text'  size='2' name='wattageweight' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "wattageweight", "0.2", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;(0 to 1)", _
                   sBGColor, 1, "Right"))
            '93:
            .Add("</tr><tr>")
            '133:
            .Add(hs.FormatCell("User 1 Type&nbsp;<input type='text'  size='5' name='user0calibration' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "user0calibration", "1", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;count per " & EncodeHtml(gUser0Units), _
                   sBGColor, 1, "Right"))
            '130:
            .Add(hs.FormatCell("User 1 Rate&nbsp;<input type='text'  size='2' name='user0weight' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "user0weight", "0.5", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;(0 to 1)", _
                   sBGColor, 1, "Right"))
            '94:
            .Add("</tr><tr>")
            '141:
            .Add(hs.FormatCell("User 2 Type&nbsp;<input type='text'  size='5' name='user2calibration' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "user2calibration", "1", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;count per " & EncodeHtml(gUser2Units), _
                   sBGColor, 1, "Right"))
            '140:
            .Add(hs.FormatCell("User 2 Rate&nbsp;<input type='text'  size='2' name='user2weight' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "user2weight", "0.5", "xapmcs1Wire.ini")) & _
                   "'>&nbsp;(0 to 1)", _
                   sBGColor, 1, "Right"))
            '150:
            .Add("</tr>")
            '160:
            .Add("</table>")
        End With
        '170:
ExitHandler:
        Exit Sub
ErrorHandler:
        '190:
        Call hsWritelog("xapmcs1Wire", "AddCalibration")
        Resume ExitHandler
        '200:
        '- 7 - 082107
    End Sub

    ''' <summary>
    ''' Writes the four user-defined type labels and their units. The on-screen User 1 pair uses
    ''' keys user0 (type) and user1 (rate type); User 2 uses user2 and user3. This matches
    ''' ValidTypes, which offers jUser0 and jUser2 on counting channels and jUser1 and jUser3 on
    ''' rate channels. Quotes are stripped before encoding.
    ''' </summary>
    Private Sub AddUserLabels(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("User-Defined Types", "TABLEHEADER", 2, "Center"))
            '50:
            .Add("</tr>")
            '60:
            sBGColor = "TABLEROWODD"
            '70:
            .Add(hs.FormatCell("User 1 Type Label&nbsp;<input type='text'  size='20' name='user0label' value='" & _
                              EncodeHtml(Replace(GetIniSetting("ONEWIRE", "user0label", "", "xapmcs1Wire.ini"), """", "")) & "'>", _
                              sBGColor, 1, "Right"))
            '80:
            .Add(hs.FormatCell("Units&nbsp;<input type='text'  size='5' name='user0units' value='" & _
                   EncodeHtml(Replace(GetIniSetting("ONEWIRE", "user0units", "", "xapmcs1Wire.ini"), """", "")) & "'>", _
                   sBGColor, 1, "Center"))
            '100:
            .Add("</tr><tr>")
            '110:
            .Add(hs.FormatCell("User 1 Rate Type Label&nbsp;<input type='text'  size='20' name='user1label' value='" & _
                   EncodeHtml(Replace(GetIniSetting("ONEWIRE", "user1label", "", "xapmcs1Wire.ini"), """", "")) & "'>", _
                   sBGColor, 1, "Right"))
            '120:
            .Add(hs.FormatCell("Units&nbsp;<input type='text'  size='5' name='user1units' value='" & _
                   EncodeHtml(Replace(GetIniSetting("ONEWIRE", "user1units", "", "xapmcs1Wire.ini"), """", "")) & "'>", _
                   sBGColor, 1, "Center"))
            '140:
            .Add("</tr><tr>")
            '150:
            .Add(hs.FormatCell("User 2 Type Label&nbsp;<input type='text'  size='20' name='user2label' value='" & _
                   EncodeHtml(Replace(GetIniSetting("ONEWIRE", "user2label", "", "xapmcs1Wire.ini"), """", "")) & "'>", _
                   sBGColor, 1, "Right"))
            '160:
            .Add(hs.FormatCell("Units&nbsp;<input type='text'  size='5' name='user2units' value='" & _
                   EncodeHtml(Replace(GetIniSetting("ONEWIRE", "user2units", "", "xapmcs1Wire.ini"), """", "")) & "'>", _
                   sBGColor, 1, "Center"))
            '180:
            .Add("</tr><tr>")
            '190:
            .Add(hs.FormatCell("User 2 Rate Type Label&nbsp;<input type='text'  size='20' name='user3label' value='" & _
                   EncodeHtml(Replace(GetIniSetting("ONEWIRE", "user3label", "", "xapmcs1Wire.ini"), """", "")) & "'>", _
                   sBGColor, 1, "Right"))
            '200:
            .Add(hs.FormatCell("Units&nbsp;<input type='text'  size='5' name='user3units' value='" & _
                   EncodeHtml(Replace(GetIniSetting("ONEWIRE", "user3units", "", "xapmcs1Wire.ini"), """", "")) & "'>", _
                   sBGColor, 1, "Center"))
            '220:
            .Add("</tr>")
            '230:
            .Add("</table>")
        End With
        '240:
ExitHandler:
        Exit Sub
ErrorHandler:
        '260:
        Call hsWritelog("xapmcs1Wire", "AddUserLabels")
        Resume ExitHandler
        '270:
    End Sub
    ''' <summary>
    ''' Writes the xAP/HTTP section: the DisplayText key checkbox (on by default), the BSC.Info
    ''' interval in minutes (0 by default), the UID and the HTTP port. The port is read from
    ''' HTTPPort but posted as httpport.
    ''' </summary>
    Private Sub AddxAP(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("xAP / HTTP", "TABLEHEADER", 2, "Center"))
            '50:
            .Add("</tr>")
            '60:
            sBGColor = "TABLEROWODD"
            '70:
            .Add(hs.FormatCell("Include DisplayText Key&nbsp;<input type='checkbox' name='displaykey' value='1'" & _
                   IsChecked(GetIniSetting("ONEWIRE", "displaykey", "True", "xapmcs1Wire.ini")) & _
                   ">", _
                   sBGColor, 1, "Center"))
            '90:
            .Add(hs.FormatCell("Send BSC.Info every&nbsp;<input type='text' name='sendbscinfo' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "sendbscinfo", "0", "xapmcs1Wire.ini")) & _
                   "' size='2'>&nbsp;mins", sBGColor, 1, "Center"))
            '100:
            .Add("</tr><tr>")
            '110:
            .Add(hs.FormatCell("UID&nbsp;<input type='text'  size='10' name='uid' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "uid", "FF.0005:00", "xapmcs1Wire.ini")) & _
                   "'>", _
                   sBGColor, 1, "Center"))
            '130:
            .Add(hs.FormatCell("HTTP Port&nbsp;<input type='text'  size='10' name='httpport' value='" & _
                   EncodeHtml(GetIniSetting("ONEWIRE", "HTTPPort", "8014", "xapmcs1Wire.ini")) & _
                   "'>", _
                   sBGColor, 1, "Center"))
            '140:
            .Add("</tr>")
            '150:
            .Add("</table>")
        End With
        '160:
ExitHandler:
        Exit Sub
ErrorHandler:
        '180:
        Call hsWritelog("xapmcs1Wire", "AddxAP")
        Resume ExitHandler
        '190:
    End Sub
    ''' <summary>
    ''' Writes one button. ClientRequest answers a BSCQuery post by calling BSCQuery with a fixed
    ''' argument, after which the page renders as usual.
    ''' </summary>
    Private Sub AddQuery(ByRef fs As FastString)
        '10:
        On Error GoTo ErrorHandler
        '20:
        Dim sBGColor As String
        '30:
        With fs
            .Add("<br><Table width='600' border='5' frame='box'><tr>")
            '40:
            .Add(hs.FormatCell("Query Devices", "TABLEHEADER", 3, "Center"))
            '50:
            .Add("</tr>")
            '60:
            sBGColor = "TABLEROWODD"
            '70:
            .Add(hs.FormatCell("<input type='Submit' name='BSCQuery' value='Report Status of All Devices via XapBSC Schema'>", sBGColor, 3, "Center"))
            '80:
            .Add("</tr>")
            '90:
            .Add("</table>")
        End With
        '100:
ExitHandler:
        Exit Sub
ErrorHandler:
        '120:
        Call hsWritelog("xapmcs1Wire", "AddxAP")
        Resume ExitHandler
        '130:
    End Sub
    ''' <summary>
    ''' Quotes are removed, then only "1" or "true" in any case count as true. Example: a stored
    ''' "True" in quotes gives True, while yes, 0 and an empty string give False.
    ''' </summary>
    Public Function ToBoolean(ByRef s As String) As Boolean

        Dim sX As String
        sX = Replace(s, """", "")
        ToBoolean = (sX = "1") Or (LCase(sX) = "true")

    End Function

    ''' <summary>
    ''' The spaces on both sides let the result be appended straight after another attribute.
    ''' </summary>
    Public Function IsChecked(ByRef s As String) As String
        If ToBoolean(s) Then
            IsChecked = " checked "
        Else
            IsChecked = ""
        End If
    End Function
    ''' <summary>
    ''' Finds the first DeviceTypeName entry equal to sName (exact and case-sensitive) and returns
    ''' gSensorTypeSuffix at the same index, or "" when none matches.
    ''' </summary>
    Private Function TypeCodeFromName(ByRef sName As String) As String
        Dim x As Short
        TypeCodeFromName = ""
        For x = 0 To UBound(DeviceTypeName)
            If DeviceTypeName(x) = sName Then
                TypeCodeFromName = gSensorTypeSuffix(x)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' The device types that channel iChannel of a device of family sFamily may take, as
    ''' ",a,b," for ControlPulldown. "" leaves the channel out of the table. A counter channel that
    ''' keeps the running total gets "Cum" added.
    ''' </summary>
    Private Function ValidTypes(ByVal sFamily As String, ByVal iChannel As Short) As String
        ' Types offered on a counting channel, joined with commas but without outer commas, which
        ' the callers add. Example: channel 0 of family 1D gets "," & Counter & ",", so
        ' ControlPulldown can find each code as ",code,".
        Dim Counter As String = jWindSpeed & "," & jRainToday & "," & jLightning & "," & jUser0 & "," & jUser2 & "," & jGallonToday & "," & jWattToday
        ' Rate types for the same counters; jLightning appears in both lists.
        Dim Rate As String = jRainRate & "," & jLightning & "," & jUser1 & "," & jUser3 & "," & jGallonRate & "," & jWattRate
        ValidTypes = ""
        ' The family code is compared in upper case, so a lower-case key still matches 1D, 2C, 3A
        ' and the like.
        Select Case UCase(sFamily)
            Case "10", "22", "28" ' thermometers with their alarm switch
                If iChannel = 0 Then ValidTypes = "," & jTemperature & ","
                If iChannel = 1 Then ValidTypes = "," & jSwitch & ","
            Case "21"
                If iChannel = 0 Then ValidTypes = "," & jTemperature & "," & jThermocron & ","
            Case "41"
                If iChannel = 0 Then ValidTypes = "," & jHumidity & ","
                If iChannel = 1 Then ValidTypes = "," & jTemperature & ","
            Case "26"
                Select Case iChannel
                    Case 0 : ValidTypes = "," & jHumidity & "," & jBarometer & "," & jWindDirection & ","
                    Case 1 : ValidTypes = "," & jTemperature & ","
                    Case 2, 3, 4 : ValidTypes = "," & jVoltage & "," & jSwitch & ","
                    Case 5 : ValidTypes = "," & jSunlight & ","
                    Case 6 : ValidTypes = "," & jSwitch & ","
                    Case 7 : ValidTypes = "," & jBarometerRate & ","
                End Select
            Case "30"
                If iChannel = 0 Then ValidTypes = "," & jMoisture & ","
                If iChannel = 1 Then ValidTypes = "," & jTemperature & ","
                If iChannel = 2 Then ValidTypes = "," & jVoltage & ","
            Case "1D"
                Select Case iChannel
                    Case 0, 2 : ValidTypes = "," & Counter & ","
                    Case 1 : ValidTypes = "," & jWindGust & "," & Rate & ","
                    Case 3, 7 : ValidTypes = "," & Rate & ","
                    Case 4 : ValidTypes = "," & jLightning & "," & jSum & ","
                    ' Channels 5 and 6 offer the counter types with the Cum marker, and
                    ' ControlPulldown then shows each as "Cum " plus the name without " Today".
                    ' The list ",a,...,g,Cum" still has a comma after the last code, so the
                    ' ",code," test finds it.
                    Case 5, 6 : ValidTypes = "," & Counter & ",Cum"
                End Select
            Case "20"
                If iChannel = 0 Then ValidTypes = "," & jWindDirection & "," & jDistance & ","
                ' Family 20 gets types only on channel 0 and channels 2 to 5; channels 1, 6 and 7
                ' are left out.
                If iChannel >= 2 And iChannel <= 5 Then ValidTypes = "," & jVoltage & "," & jSwitch & ","
            Case "05"
                If iChannel = 0 Then ValidTypes = "," & jSwitch & "," & jRelay & ","
            Case "12"
                If iChannel = 0 Then ValidTypes = "," & jSwitch & "," & jRelay & "," & jBarometerAAG & ","
                If iChannel = 1 Then ValidTypes = "," & jSwitch & "," & jRelay & "," & jTemperature & ","
                If iChannel = 7 Then ValidTypes = "," & jBarometerRate & ","
            Case "3A"
                If iChannel <= 1 Then ValidTypes = "," & jSwitch & "," & jRelay & ","
            Case "29"
                ValidTypes = "," & jSwitch & "," & jRelay & ","
                ' On the LCD pin the base list is extended. It already ends in a comma, so the
                ' result reads ",switch,relay,wind direction,index,text," in code form.
                If iChannel = IOX8Pin.LCD Then ValidTypes = ValidTypes & jWindDirection & "," & jIndex & "," & jText & ","
            Case "1F"
                ' Hub families offer only the hub-switch type: channels 0-1 for 1F and channels
                ' 0-3 for EF.
                If iChannel <= 1 Then ValidTypes = "," & jHubSwitch & ","
            Case "EF"
                If iChannel <= 3 Then ValidTypes = "," & jHubSwitch & ","
            Case "2C"
                If iChannel = 0 Then ValidTypes = "," & jIndex & ","
            Case "01", "81", "09"
                If iChannel = 0 Then ValidTypes = "," & jSwitch & ","
            ' Any other family gets a single row, channel 0, with the status type.
            Case Else
                If iChannel = 0 Then ValidTypes = "," & jStatus & ","
        End Select
    End Function

    ''' <summary>
    ''' Builds a select named sName that lists "Delete Sensor" (index -1) and every DeviceTypeName
    ''' whose index appears as ",index," in sValidTypes. The commas keep 1 from matching 11.
    ''' Example: ",3,7," offers types 3 and 7. The option whose index equals iType is selected, so
    ''' an unassigned row (-1) shows Delete Sensor. That option has no value attribute, so the
    ''' browser posts its text, the same type name the others carry; ClientRequest maps it back with
    ''' TypeLookupName.
    ''' </summary>
    Private Function ControlPulldown(ByRef sName As String, ByRef iType As Short, ByRef sValidTypes As String) As String
        '10:
        On Error GoTo ErrorHandler
        Dim fsBuild As New FastString
        '20:
        Dim x As Short
        Dim iMax As Short
        Dim sTypeName As String
        '30:
        With fsBuild
            .Add("<select class='formdropdown' name='" & sName & "' size='1'>")
            '40:
            iMax = UBound(DeviceTypeName)
            '50:
            For x = -1 To iMax
                '60:
                If (x >= 0) Then
                    '70:
                    If InStr(sValidTypes, "," & x & ",") > 0 Then
                        '80:
                        sTypeName = DeviceTypeName(x)
                        '90:
                        If InStr(sValidTypes, "Cum") > 0 Then
                            '100:
                            sTypeName = "Cum " & Replace(sTypeName, " Today", "")
                            '110:
                        End If
                        '120:
                    Else
                        '130:
                        sTypeName = ""
                        '140:
                    End If
                    '150:
                Else
                    '160:
                    sTypeName = "Delete Sensor"
                    '170:
                End If
                '180:
                If sTypeName <> "" Then
                    '190:
                    If x = iType Then
                        '200:
                        .Add("<option selected='")
                        '210:
                    Else
                        '220:
                        .Add("<option value='")
                        '230:
                    End If
                    '240:
                    .Add(EncodeHtml(sTypeName))
                    '250:
                    .Add("'>")
                    '260:
                    .Add(EncodeHtml(sTypeName))
                    '270:
                    .Add("</option>")
                End If
                '290:
            Next
            '300:
            .Add("</select>")
        End With
        '320:
        ControlPulldown = fsBuild.Value
        '330:
        fsBuild = Nothing
ExitHandler:
        Exit Function
ErrorHandler:
        '350:
        Call hsWritelog("xapmcs1Wire", "ControlPulldown")
        Resume ExitHandler
        '360:
    End Function


    ''' <summary>
    ''' Builds a 0-15 select named sName with iType preselected. Example: iType 5 preselects 5, and
    ''' a value outside 0-15 preselects nothing.
    ''' </summary>
    Private Function WindPulldown(ByRef sName As String, ByRef iType As Short) As String
        '10:
        On Error GoTo ErrorHandler
        Dim fsBuild As New FastString
        '20:
        Dim x As Short
        Dim iMax As Short
        Dim sTypeName As String
        '30:
        With fsBuild
            .Add("<select class='formdropdown' name='" & sName & "' size='1'>")
            '40:
            iMax = 15
            '50:
            For x = 0 To iMax
                '60:
                sTypeName = CStr(x)
                '70:
                If x = iType Then
                    '80:
                    .Add("<option selected='")
                    '90:
                Else
                    '100:
                    .Add("<option value='")
                    '110:
                End If
                '120:
                .Add(CStr(x))
                '130:
                .Add("'>")
                '140:
                .Add(sTypeName)
                '150:
                .Add("</option>")
                '160:
            Next
            '170:
            .Add("</select>")
        End With
        '190:
        WindPulldown = fsBuild.Value
        '200:
        fsBuild = Nothing
ExitHandler:
        Exit Function
ErrorHandler:
        '220:
        Call hsWritelog("xapmcs1Wire", "WindPulldown")
        Resume ExitHandler
        '230:
    End Function
    ''' <summary>
    ''' Maps True to 1 and False to 0.
    ''' </summary>
    Public Function BooleanToInteger(ByRef b As Boolean) As Short
        If b Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Before midnight yesterday, the full general date is shown. Otherwise the text is Today or
    ''' Yesterday plus the time: 24-hour HH:mm when MetricTemp is set, 12-hour h:mm:ss with AM/PM
    ''' otherwise. Example: a change at 13:05:09 the day before shows "Yesterday 13:05" or
    ''' "Yesterday 1:05:09 PM". During the seeding render on a first post the boundaries may not be
    ''' set yet, but that output is discarded.
    ''' </summary>
    Private Function ShowDate(ByRef dDate As Date) As String

        If dDate < dYesterday Then
            Return FormatDateTime(dDate, DateFormat.GeneralDate)
        Else
            If MetricTemp Then
                If dDate < dToday Then
                    Return "Yesterday " & dDate.ToString("HH:mm")
                Else
                    Return "Today " & dDate.ToString("HH:mm")
                End If
            Else
                If dDate < dToday Then
                    Return "Yesterday " & VB6.Format(dDate, "h:mm:ss AMPM")
                Else
                    Return "Today " & VB6.Format(dDate, "h:mm:ss AMPM")
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Acts on a post from the status page. The filter choice is saved first, then one branch runs.
    ''' Save rewrites the device sections from oRS and the posted rows and reloads what depends on
    ''' them; the search buttons queue a port or device search; BSCQuery sends a status query; a row
    ''' button (clientinput set) drives that row's relay, display, resistor or mission form. Save
    ''' and row buttons return at once; the rest go on to the header-sort handling. Nothing here
    ''' sets the result to False.
    ''' </summary>
    Private Function ClientRequest(ByRef oRequest As xapHTTPTray.Request) As Boolean
        Dim iSubKey As Short = 0
        '10:
        On Error GoTo ErrorHandler
        Const THIS_MODULE As String = "xapmcs1Wire"
        Dim blnNewType As Boolean
        Dim blnFirstRow As Boolean
        Dim blnChecked As Boolean
        Dim x As Short
        Dim iPollMax As Integer
        Dim i As Short
        Dim iPollMin As Integer
        Dim ClientSensorQueue As SensorQueue
        Dim sKey As String
        Dim sDigits As String
        Dim sDeviceName As String
        Dim sCalibrations(7) As String
        Dim sClientInput As String
        Dim sIgnores(7) As String
        Dim sItemKey As String
        Dim sNames(7) As String
        Dim sPoll As String
        Dim sResolutions(7) As String
        Dim sReverses(7) As String
        Dim sSerial As String
        Dim sValue As String
        Dim sTypes(7) As String
        Dim sNewTypes(7) As String
        Dim sActor As String
        Dim kvpAI As KeyValuePair(Of String, AdapterInfo)
        Dim oTable As DataTable

        '20:
        ClientRequest = True
        '30:
        blnNewType = False

        ' Saved quoted on every post, including button posts, because the pulldown sits in the
        ' same form. A post without aFilter stores an empty filter, which FormatScreen treats as
        ' no filter.
        hs.SaveINISetting("ONEWIRE", "Filter", """" & oRequest.Form("aFilter") & """", "xapmcs1Wire.ini")

        '40:
        If (oRequest.Form("Save") <> "") Then
            'Client Requesting Save of Installed Devices
            '50:
            hs.ClearIniSection("DEVICES_NAME", "xapmcs1Wire.ini")
            '60:
            hs.ClearIniSection("DEVCIES_REVERSEPOLARITY", "xapmcs1Wire.ini")
            '70:
            hs.ClearIniSection("DEVICES_POLL", "xapmcs1Wire.ini")
            '80:
            hs.ClearIniSection("DEVICES_IGNORE", "xapmcs1Wire.ini")
            '+ 6 - 082107
            '90:
            hs.ClearIniSection("DEVICES_RESOLUTION", "xapmcs1Wire.ini")
            '- 6 - 082107
            '100:
            hs.ClearIniSection("DEVICES_CAL", "xapmcs1Wire.ini")
            '110:
            hs.ClearIniSection("DEVICES_TYPE", "xapmcs1Wire.ini")
            'for each device in gSensorsCollection
            '    for looking for type, calibration, name, reverse values.
            '120:
            oTable = oRS

            '130:
            If oRS.Rows.Count > 0 Then
                ' Save covers every row of the last render's table. The row filter is cleared and
                ' rows are sorted by Serial, so each device's channels come together. One ini
                ' entry per serial is written each time the serial changes, plus one after the
                ' loop for the last device. The device sections were emptied above, so a device
                ' with no rows ends up with no entries, and so does every device when the table is
                ' empty.
                oDataView = oRS.DefaultView
                oDataView.RowFilter = ""
                oDataView.Sort = "Serial"

                '190:
                For x = 0 To 7
                    '200:
                    sCalibrations(x) = "0"
                    '210:
                    sTypes(x) = "-1"
                    '220:
                    sNames(x) = ""
                    '230:
                    sIgnores(x) = 2
                    '240:
                    sResolutions(x) = "0"
                    '250:
                    sReverses(x) = "0"
                Next 'init each channel

                ' The per-channel arrays start at the values a channel with no row is saved with:
                ' calibration 0, type -1, no name, ignore 2, resolution 0 and reverse 0. Each
                ' array is joined with ";". Example: a device whose only row is channel 0, with
                ' type 4 taken from the table, saves DEVICES_TYPE as "4;-1;-1;-1;-1;-1;-1;-1".
                blnFirstRow = True
                iPollMax = 0
                iPollMin = 0
                sKey = ""
                ' A row whose Key<n> field was posted takes its values from the form; this covers
                ' visible rows and rows hidden by the filter pulldown. A row left off the page by
                ' the Accept filter keeps the table's values. From the form, a ticked Ignore box
                ' gives ignore 0; otherwise a ticked Reject gives 2, and neither gives 1.
                For Each oSortedRow In oDataView
                    If blnFirstRow Then
                        '181:
                        sKey = oSortedRow.Item("Serial")
                    End If
                    ' A channel outside 0-7 is stored as channel 0. For a serial ending in 29
                    ' whose posted type differs from the row's type, the change spreads across the
                    ' device. On the LCD pin, wind direction or index leaves only that pin typed
                    ' and the others -1. Text makes pins 0-2 switches, the LCD pin text and pins
                    ' 4-7 unused. Switch makes all eight pins switches. On another pin only relay
                    ' or switch is recorded. Such a device saves sNewTypes instead of sTypes.
                    blnFirstRow = False
                    '280:
                    sSerial = oSortedRow.Item("Serial")
                    '290:
                    If sKey <> sSerial Then
                        '300:
                        hs.SaveINISetting("DEVICES_CAL", sKey, Join(sCalibrations, ";"), "xapmcs1Wire.ini")
                        '310:
                        If blnNewType Then
                            '320:
                            hs.SaveINISetting("DEVICES_TYPE", sKey, Join(sNewTypes, ";"), "xapmcs1Wire.ini")
                            '330:
                            blnNewType = False
                        Else
                            '350:
                            hs.SaveINISetting("DEVICES_TYPE", sKey, Join(sTypes, ";"), "xapmcs1Wire.ini")
                        End If
                        '370:
                        hs.SaveINISetting("DEVICES_NAME", sKey, Join(sNames, ";"), "xapmcs1Wire.ini")
                        '380:
                        hs.SaveINISetting("DEVICES_IGNORE", sKey, Join(sIgnores, ";"), "xapmcs1Wire.ini")
                        '+ 6 - 082107
                        '390:
                        hs.SaveINISetting("DEVICES_RESOLUTION", sKey, Join(sResolutions, ";"), "xapmcs1Wire.ini")
                        '- 6 - 082107
                        '400:
                        hs.SaveINISetting("DEVCIES_REVERSEPOLARITY", sKey, Join(sReverses, ";"), "xapmcs1Wire.ini")
                        ' The device's poll is its largest positive row poll or, when none is
                        ' positive, its smallest one negated. Example: rows posting -500 and -1000
                        ' save 1000, rows posting 250 and -1000 save 250, and no poll at all saves
                        ' 0.
                        If iPollMax = 0 Then
                            iPollMax = -iPollMin
                        End If
                        '410:
                        hs.SaveINISetting("DEVICES_POLL", sKey, CStr(iPollMax), "xapmcs1Wire.ini")
                        ' Reset so the next device starts from 0 for both bounds.
                        iPollMax = 0
                        iPollMin = 0
                        '420:
                        sKey = sSerial
                        '430:
                        For x = 0 To 7
                            '440:
                            sCalibrations(x) = "0"
                            '450:
                            sTypes(x) = "-1"
                            '460:
                            sNames(x) = ""
                            '470:
                            sIgnores(x) = 2
                            '480:
                            sResolutions(x) = "0"
                            '490:
                            sReverses(x) = "0"
                        Next 'init each channel
                    End If
                    '520:
                    x = oSortedRow.Item("Channel")
                    '530:
                    If x < 0 Or x > 7 Then
                        '540:
                        x = 0
                    End If
                    '560:
                    sItemKey = oSortedRow.Item("Key")
                    '570:
                    If oRequest.Form("Key" & sItemKey) = "" Then
                        'Pull from Database
                        '580:
                        sNames(x) = oSortedRow.Item("Name").ToString()
                        '590:
                        sCalibrations(x) = oSortedRow.Item("Calibration")
                        '600:
                        sPoll = oSortedRow.Item("Poll")
                        '610:
                        sIgnores(x) = oSortedRow.Item("Accept")
                        '+ 6 - 082107
                        '620:
                        sResolutions(x) = oSortedRow.Item("Resolution")
                        '- 6 - 082107
                        '630:
                        sReverses(x) = oSortedRow.Item("Reverse")
                        '640:
                        sTypes(x) = oSortedRow.Item("Type")
                    Else
                        'Pull from Form
                        '660:
                        sNames(x) = oRequest.Form("Name" & sItemKey)
                        '670:
                        sCalibrations(x) = oRequest.Form("Cal" & sItemKey)
                        '680:
                        sPoll = oRequest.Form("Poll" & sItemKey)
                        '690:
                        sTypes(x) = TypeLookupName(oRequest.Form("Type" & sItemKey))
                        '700:
                        If Right(sSerial, 2) = "29" Then
                            '710:
                            If Val(sTypes(x)) <> oSortedRow.Item("type") Then
                                '720:
                                If x = IOX8Pin.LCD Then
                                    '730:
                                    If Val(sTypes(x)) = jWindDirection Or Val(sTypes(x)) = jIndex Then
                                        '740:
                                        For iSubKey = 0 To 7
                                            '750:
                                            sNewTypes(iSubKey) = -1
                                        Next
                                        '770:
                                        sNewTypes(x) = sTypes(x)
                                        '780:
                                        blnNewType = True
                                    ElseIf Val(sTypes(x)) = jText Then
                                        '800:
                                        For iSubKey = 0 To 2
                                            '810:
                                            sNewTypes(iSubKey) = jSwitch
                                        Next
                                        '830:
                                        sNewTypes(IOX8Pin.LCD) = jText
                                        '840:
                                        For iSubKey = 4 To 7
                                            '850:
                                            sNewTypes(iSubKey) = -1
                                        Next
                                        '870:
                                        blnNewType = True
                                    ElseIf Val(sTypes(x)) = jSwitch Then
                                        '890:
                                        For iSubKey = 0 To 3
                                            '900:
                                            sNewTypes(iSubKey) = jSwitch
                                            '910:
                                            sNewTypes(iSubKey + 4) = jSwitch
                                        Next
                                        '930:
                                        blnNewType = True
                                    End If
                                Else
                                    '960:
                                    If Val(sTypes(x)) = jRelay Then
                                        '970:
                                        sNewTypes(x) = jRelay
                                    ElseIf Val(sTypes(x)) = jSwitch Then
                                        '990:
                                        sNewTypes(x) = jSwitch
                                    End If
                                End If
                            End If
                        End If

                        '1040:
                        If oRequest.Form("Ignore" & sItemKey) <> "" Then
                            '1050:
                            sIgnores(x) = 0
                        ElseIf oRequest.Form("Reject" & sItemKey) <> "" Then
                            '1070:
                            sIgnores(x) = 2
                        Else
                            '1090:
                            sIgnores(x) = 1
                        End If
                        '1110:
                        sResolutions(x) = oRequest.Form("Resolution" & sItemKey)
                        '1120:
                        sReverses(x) = oRequest.Form("Reverse" & sItemKey)
                        '1130:
                    End If
                    ' Each row's poll, from the form or the table, widens the device's range. An
                    ' absent or blank field counts as 0 and so moves neither bound.
                    If Val(sPoll) > iPollMax Then
                        iPollMax = Val(sPoll)
                    End If
                    If Val(sPoll) < iPollMin Then
                        iPollMin = Val(sPoll)
                    End If
                    '1140:
                Next
                '1160:
                hs.SaveINISetting("DEVICES_CAL", sKey, Join(sCalibrations, ";"), "xapmcs1Wire.ini")
                '1170:
                If blnNewType Then
                    '1180:
                    hs.SaveINISetting("DEVICES_TYPE", sKey, Join(sNewTypes, ";"), "xapmcs1Wire.ini")
                    '1190:
                    blnNewType = False
                Else
                    '1210:
                    hs.SaveINISetting("DEVICES_TYPE", sKey, Join(sTypes, ";"), "xapmcs1Wire.ini")
                End If
                '1230:
                hs.SaveINISetting("DEVICES_NAME", sKey, Replace(Join(sNames, ";"), "'", ""), "xapmcs1Wire.ini")
                ' The same poll rule applies to the last serial. After this, the general settings
                ' listed in gArrIniKey are saved quoted, and each non-empty SigDigits<i> field is
                ' saved under the type name without spaces. The device sections are then reloaded
                ' before polling, hubs and message displays are rebuilt, and the Save branch exits
                ' without touching the sort order.
                If iPollMax = 0 Then
                    iPollMax = -iPollMin
                End If
                '1240:
                hs.SaveINISetting("DEVICES_POLL", sKey, CStr(iPollMax), "xapmcs1Wire.ini")
                '1250:
                hs.SaveINISetting("DEVICES_IGNORE", sKey, Join(sIgnores, ";"), "xapmcs1Wire.ini")
                '+ 6 - 082107
                '1260:
                hs.SaveINISetting("DEVICES_RESOLUTION", sKey, Join(sResolutions, ";"), "xapmcs1Wire.ini")
                '- 6 - 082107
                '1270:
                hs.SaveINISetting("DEVCIES_REVERSEPOLARITY", sKey, Join(sReverses, ";"), "xapmcs1Wire.ini")
            End If
            '1300:
            oTable = Nothing
            '+ 6 - 082107
            '1310:
            For i = 0 To UBound(gArrIniKey)
                '1320:
                hs.SaveINISetting("ONEWIRE", gArrIniKey(i), """" & oRequest.Form(gArrIniKey(i)) & """", "xapmcs1Wire.ini")
            Next
            '1340:
            For i = 0 To UBound(DeviceTypeName)
                '1350:
                sDigits = oRequest.Form("SigDigits" & i)
                '1360:
                If sDigits <> "" Then
                    '1370:
                    sDeviceName = Replace(DeviceTypeName(i), " ", "")
                    '1380:
                    hs.SaveINISetting("SIGNIFICANT_DIGITS", sDeviceName, sDigits, "xapmcs1Wire.ini")
                End If
            Next i
            '1410:
            hs.FlushIniCache()
            '1420:
            Call InitIniSection("DEVICES_CAL", "xapmcs1Wire.ini")
            '1430:
            Call InitIniSection("DEVICES_TYPE", "xapmcs1Wire.ini")
            '1440:
            Call InitIniSection("DEVICES_NAME", "xapmcs1Wire.ini")
            '1450:
            Call InitIniSection("DEVICES_IGNORE", "xapmcs1Wire.ini")
            '1460:
            Call InitIniSection("DEVICES_RESOLUTION", "xapmcs1Wire.ini")
            '1470:
            Call InitIniSection("DEVCIES_REVERSEPOLARITY", "xapmcs1Wire.ini")
            '1480:
            Call SetSignificantDigits()
            '1490:
            If Not gRetainRejected Then RemoveIgnoredDevices()
            '1511:
            For Each kvpAI In AdapterDictionary
                '1512:
                kvpAI.Value.BuildHubArray()
            Next
            '1520:
            Call InitPolling()
            '1525:
            Call BuildMessageDisplayCollection()
            '1530:
            Call InitIniKeys()
            '- 6 - 082107
            '1540:
            Exit Function
        ElseIf (oRequest.Form("DS9097Poll") <> "") Then
            'client wants to poll UID devices for status
            '1560:
            ClientSensorQueue = New SensorQueue
            '1570:
            ClientSensorQueue.RequestType = RequestType.Search
            '1580:
            Call GetSensorData(ClientSensorQueue)
            '1590:
            ClientSensorQueue = Nothing
        ElseIf (oRequest.Form("DS9097Ports") <> "") Then
            '1610:
            ClientSensorQueue = New SensorQueue
            '1620:
            ClientSensorQueue.RequestType = RequestType.Ports
            '1630:
            Call GetSensorData(ClientSensorQueue)
            '1640:
            ClientSensorQueue = Nothing
        ElseIf (oRequest.Form("BSCQuery") <> "") Then
            '+ 12 - 090907
            '1660:
            BSCQuery(">:>")
            '- 12 - 090907
        Else
            '1680:
            sClientInput = oRequest.Form("clientinput")
            '1690:
            If sClientInput <> "" Then 'toggle this relay
                '1700:
                sActor = oRequest.Form("clientvalue")
                '1710:
                sValue = oRequest.Form("Text" & sClientInput)
                '1301:
                If oRS.Rows.Count > 0 Then
                    ' Only the row whose Key matches clientinput is visited. Quotes in the posted
                    ' name are doubled so the filter reads it as a literal. This filter stays on
                    ' DefaultView, which is why the Save branch clears RowFilter before its own
                    ' walk.
                    oDataView = oRS.DefaultView
                    oDataView.RowFilter = "Key='" & Replace(sClientInput, "'", "''") & "'"
                    '1730:
                    For Each oSortedRow In oDataView
                        '1740:
                        If (SensorDictionary.ContainsKey(oSortedRow.Item("serial"))) Then
                            '1750:
                            With SensorDictionary.Item(oSortedRow.Item("serial"))
                                '1760:
                                x = oSortedRow.Item("Channel")
                                '1770:
                                If oSortedRow.Item("type") = jRelay Then
                                    '1780:
                                    blnChecked = (UCase(sActor) = "ON")
                                    '+ 8 - 091307
                                    ShowTime("Button Clicked to Change Relay " & CStr(oSortedRow.Item("serial")))
                                    '- 8 - 091307
                                    '1790:
                                    Call Relay(oSortedRow.Item("serial"), x, blnChecked)
                                ElseIf oSortedRow.Item("type") = jText Then
                                    '1810:
                                    Call TextDisplay(oSortedRow.Item("serial"), x, sValue)
                                    '1820:
                                    .Value(x) = sValue
                                ElseIf oSortedRow.Item("type") = jIndex Then
                                    '1840:
                                    Call Resistor(oSortedRow.Item("serial"), x, Val(sValue))
                                    '1850:
                                    .Value(x) = Val(sValue)
                                ElseIf oSortedRow.Item("type") = jThermocron Then
                                    ' For a relay, ON in any case switches it on and any other
                                    ' value switches it off. For a text or index row the posted
                                    ' text is sent and stored; an index row uses Val, so
                                    ' non-numeric text becomes 0. For a thermocron, MissionAddress
                                    ' gets the serial plus the DS1921K type suffix and
                                    ' MissionDevice gets the channel's name before the form is
                                    ' shown.
                                    MissionAddress = oSortedRow.Item("serial") & gSensorTypeSuffix(SensorTypes.DS1921K)
                                    MissionDevice = .Name(x)
                                    ' BeginInvoke queues the Show on the thread that owns the
                                    ' first open form and returns at once. With no open form the
                                    ' index raises, and the error is logged.
                                    System.Windows.Forms.Application.OpenForms(0).BeginInvoke(New System.Windows.Forms.MethodInvoker(Sub() My.Forms.MissionControl.Show()))
                                End If
                                '1870:
                            End With
                        End If
                    Next
                End If
                '1900:
                Exit Function
            End If
        End If

        '1930:
        sActor = oRequest.Form("A") & oRequest.Form("R") & oRequest.Form("P") & oRequest.Form("Status") & oRequest.Form("ID") & oRequest.Form("Serial") & oRequest.Form("HUB") & oRequest.Form("Name") & oRequest.Form("Type") & oRequest.Form("Cal") & oRequest.Form("Res") & oRequest.Form("Rev") & oRequest.Form("Poll") & oRequest.Form("Changed") 'Support Mouseless (firefox)
        '1940:
        If sActor <> "" Then 'got a sort order request of some column

            ' Only the header button that was pressed posts a value, so the joined string is that
            ' button's caption. Example: pressing the Poll header posts "Poll ms", which becomes
            ' POLL, and the Res header posts LowRes, which becomes RESOLUTION. Captions not
            ' renamed here, such as Name, ID or Serial, are used as they stand and upper-cased
            ' when Status_ASP reads the setting back.
            If sActor = "A" Or sActor = "R" Then
                sSort = "ACCEPT"
            ElseIf sActor = "P" Then
                sSort = "PRESENT"
                '+ 6 - 082107
            ElseIf sActor = "LowRes" Then
                sSort = "RESOLUTION"
                '- 6 - 082107
            ElseIf sActor = "Cal" Then
                sSort = "CALIBRATION"
            ElseIf sActor = "Poll ms" Then
                sSort = "POLL"
            ElseIf sActor = "Rev" Then
                sSort = "REVERSE"
            ElseIf sActor = "Status" Then
                sSort = "VALUE"
            Else
                sSort = sActor
            End If

            '2120:
            If sSort = pSort Then
                ' Pressing the same column again flips between ascending and DESC, and a new
                ' column starts ascending. Example: pressing Name, Name, then ID gives ascending,
                ' then descending, then ascending by ID.
                If sDirection = "" Then
                    sDirection = "DESC"
                Else
                    sDirection = ""
                End If
            Else
                ' The new column is remembered for the next click. Both values are saved quoted,
                ' and Status_ASP reads them back right after this returns.
                pSort = sSort
                sDirection = ""
            End If
            '2220:
            hs.SaveINISetting("ONEWIRE", "StatusSortKey", """" & sSort & """", "xapmcs1Wire.ini")
            '2230:
            hs.SaveINISetting("ONEWIRE", "StatusSortDirection", """" & sDirection & """", "xapmcs1Wire.ini")
        End If
ExitHandler:
        '2250:
        Exit Function
' An error is logged and the result stays True, so Status_ASP still renders the page.
ErrorHandler:
        '2260:
        Call hsWritelog(THIS_MODULE, "Status ClientRequest ")
        '2270:
        Resume ExitHandler
    End Function
    '+ 8 - 091307
    Public Sub ShowTime(ByVal sMessage As String)
        ' Each debug line starts with Environment.TickCount so that time between lines can be read
        ' off. Nothing is written unless DebugLog is set.
        If DebugLog Then
            hsWritelogFile("xapmcs1Wire_Debug", Environment.TickCount & " | " & sMessage)
        End If

    End Sub
    '- 8 - 091307

    Public Sub BuildMessageDisplayCollection()
        ' Rebuilt from scratch on each call, even when there are no sensors. It holds
        ' ToHex(Index*8+channel) for every text-type channel of each sensor not flagged
        ' IgnoreDevice. Example: a sensor with Index 2 whose channel 3 is text adds ToHex(19).
        MessageDisplayCollection = New Collection
        Dim i As Short
        Dim kvpSD As KeyValuePair(Of String, Sensor)
        If SensorDictionary.Count = 0 Then Exit Sub
        For Each kvpSD In SensorDictionary
            '10: 
            With SensorDictionary.Item(kvpSD.Key)
                '50: 
                If Not .IgnoreDevice Then
                    '70: 
                    For i = 0 To 7
                        '80: 
                        If .FunctionType(i) = jText Then
                            '90: 
                            MessageDisplayCollection.Add(ToHex(.Index * 8 + i))
                        End If
                    Next
                End If
            End With
        Next

        '130: 
    End Sub
    ''' <summary>
    ''' Removes sensors flagged IgnoreDevice and sensors with no channel whose FunctionType is 0 or
    ''' more. A Dictionary cannot change while it is enumerated, so each removal leaves the For Each
    ''' and the Do loop starts a new pass; the loop ends after a pass that removes nothing.
    ''' blnSensorNotUsed ends True when some channel has a type, and only a False value removes the
    ''' sensor.
    ''' </summary>
    Private Sub RemoveIgnoredDevices()
        On Error GoTo ErrorHandler
        Dim blnNotFinished As Boolean = True
        Dim x As Short
        Dim blnSensorNotUsed As Boolean
        Dim kvpSD As KeyValuePair(Of String, Sensor)

        '10:
        If SensorDictionary.Count = 0 Then Exit Sub

        Do While blnNotFinished
            blnNotFinished = False

            '50:
            For Each kvpSD In SensorDictionary
                '60:
                With SensorDictionary.Item(kvpSD.Key)
                    '70:
                    If .IgnoreDevice Then
                        '80: 
                        SensorDictionary.Remove(kvpSD.Key)
                        blnNotFinished = True
                        Exit For
                    Else
                        '100:
                        blnSensorNotUsed = False
                        '110:
                        For x = 0 To 7
                            '120:
                            If .FunctionType(x) >= 0 Then 'This channel is unrejected
                                '130:
                                blnSensorNotUsed = True
                                Exit For
                            End If
                        Next
                        '170:
                        If Not blnSensorNotUsed Then
                            '180:
                            SensorDictionary.Remove(kvpSD.Key)
                            blnNotFinished = True
                            Exit For
                        End If
                    End If
                End With
            Next
        Loop

ExitHandler:
        '340:
        Exit Sub
ErrorHandler:
        '350:
        Call hsWritelog("xapmcs1Wire", "RemoveIgnoredDevices")
        '360:
        Resume ExitHandler
    End Sub

    ''' <summary>
    ''' Rebuilds the poll timers from DEVICES_POLL, then recomputes the longest wait.
    ''' gSetupChangesHappening is raised while the timers are torn down and rebuilt. PollDictionary
    ''' is empty after Clear, so the timers started below are only those that InitIniSection puts
    ''' back.
    ''' </summary>
    Public Sub InitPolling()
        '10:
        On Error GoTo ErrorHandler
        Dim kvpPT As KeyValuePair(Of String, PollTimer)
        Dim kvpSD As KeyValuePair(Of String, Sensor)
        Dim y As Integer
        '+ 10 - 090507
        gSetupChangesHappening = True
        '- 10 - 090507
        For Each kvpPT In PollDictionary
            ' Timers being discarded lose their sensor collections before the dictionary is
            ' cleared.
            kvpPT.Value.SensorCollection = Nothing
        Next

        '20:
        PollDictionary.Clear()

        '70:
        Call InitIniSection("DEVICES_POLL", "xapmcs1Wire.ini")

        '90:
        If PollDictionary.Count > 0 Then
            For Each kvpPT In PollDictionary
                kvpPT.Value.Start()
                '320:
            Next 'each device in collection
        End If
        '+ 10 - 090507
        gSetupChangesHappening = False
        '- 10 - 090507

        'Reset the Max Polling Waiting time when this changes
        gMaxPollingWait = 0
        ' gMaxPollingWait becomes twice the largest Poll among sensors with at least one accepted
        ' channel (Ignore 0). Example: accepted sensors polling at 500 and 2000 give 4000. Sensors
        ' whose channels are all ignored or rejected do not count.
        For Each kvpSD In SensorDictionary
            '310:
            With SensorDictionary.Item(kvpSD.Key)
                For y = 0 To 7
                    If .Ignore(y) = 0 Then
                        If .Poll > gMaxPollingWait Then gMaxPollingWait = .Poll
                    End If
                Next 'next channel
                '341:
            End With
        Next
        gMaxPollingWait = gMaxPollingWait + gMaxPollingWait
ExitHandler:
        '340:
        Exit Sub
ErrorHandler:
        '350:
        Call hsWritelog("xapmcs1Wire", "InitPolling")
        '360:
        Resume ExitHandler

    End Sub

    ''' <summary>
    ''' Returns oDefault for a DBNull field. This is needed because HUB stays DBNull when no adapter
    ''' has hubs.
    ''' </summary>
    Private Function NotNull(ByVal oRow As DataRow, ByVal sField As String, ByVal oDefault As Object) As Object
        If IsDBNull(oRow.Item(sField)) Then
            Return oDefault
        Else
            Return oRow.Item(sField)
        End If
    End Function
    ''' <summary>
    ''' Builds the filter pulldown named aFilter from oRS. The choices are " " (no filter) and
    ''' "Accepted", then a Branch entry per non-zero hub, each serial unless gNoSerialFilter is set,
    ''' and a Type entry per assigned type. A Dictionary removes repeats and a SortedList orders the
    ''' result. The select submits on change, and its posted text comes back as the Filter setting
    ''' that FormatScreen matches rows against.
    ''' </summary>
    Private Function FilterPulldown(ByRef oTable As DataTable, ByRef sFilter As String) As String
        '10:
        On Error GoTo ErrorHandler
        Dim fsBuild As New FastString

        Dim x As Short
        Dim iType As Short
        ' Keys are compared exactly here, unlike the case-blind set FormatScreen uses for Poll
        ' inputs.
        Dim oSerialHash As New Generic.Dictionary(Of String, String)
        oSerialHash.Add(" ", "")
        oSerialHash.Add("Accepted", "")
        Dim oRow As DataRow
        Dim oSort As SortedList
        Dim sBranch As String
        Dim sSerial As String
        Dim sType As String
        Dim kvp As KeyValuePair(Of String, String)
        With oTable
            If .Rows.Count > 0 Then
                For Each oRow In oTable.Rows

                    ' Hub is looked up with a different case from the HUB column. DataTable column
                    ' lookup ignores case when no exact match exists, so both name the same
                    ' column.
                    If NotNull(oRow, "Hub", 0) <> 0 Then
                        sBranch = "Branch " & ToLongHex(oRow.Item("HUB"))
                        If Not oSerialHash.ContainsKey(sBranch) Then oSerialHash.Add(sBranch, "")
                    End If
                    sSerial = oRow.Item("Serial").ToString
                    If Not oSerialHash.ContainsKey(sSerial) And (Not gNoSerialFilter) Then
                        oSerialHash.Add(sSerial, "")
                    End If
                    ' Rows with no type (-1) add no Type entry.
                    iType = NotNull(oRow, "Type", 0)
                    If iType >= 0 Then
                        sType = "Type " & DeviceTypeName(iType)
                        If Not oSerialHash.ContainsKey(sType) Then oSerialHash.Add(sType, "")
                    End If
                Next
            End If
        End With

        ' SortedList.Add throws on a key its comparer already holds, so the check skips any such
        ' key.
        oSort = New SortedList
        For Each kvp In oSerialHash
            If Not oSort.ContainsKey(kvp.Key) Then
                oSort.Add(kvp.Key, "")
            End If
        Next

        '20:
        With fsBuild
            '30:
            .Add("<select class='formdropdown' name='aFilter' size='1' onchange='this.form.submit()'>")
            ' Options are written in key order, and the one equal to the saved filter is marked
            ' selected. That option has no value attribute, so the browser posts its text, which
            ' is the same filter string.
            If oSort.Count > 0 Then
                For x = 0 To oSort.Count - 1
                    '40:
                    sType = oSort.GetKey(x)

                    '70:
                    If sFilter = sType Then
                        '80:
                        .Add("<option selected='")
                        '90:
                    Else
                        '100:
                        .Add("<option value='")
                        '110:
                    End If
                    '120:
                    .Add(EncodeHtml(sType))
                    '130:
                    .Add("'>")
                    '140:
                    .Add(EncodeHtml(sType))
                    '150:
                    .Add("</option>")
                    '160:
                Next
            End If
            '170:
            .Add("</select>")
            '180:
        End With
        '190:
        FilterPulldown = fsBuild.Value
        '200:
        fsBuild = Nothing
ExitHandler:
        '210:
        Exit Function
ErrorHandler:
        '220:
        Call hsWritelog("xapmcs1Wire", "FilterPulldown")
        '230:
        Resume ExitHandler
    End Function
    ''' <summary>
    ''' Maps True to "1" and False to "0" as text.
    ''' </summary>
    Private Function BooleanTo01(ByRef b As Boolean) As String
        If b Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
    ''' <summary>
    ''' Every double quote is removed from the stored value, so settings this module saves wrapped
    ''' in quotes come back bare; this includes Filter, the sort key and direction, and the ONEWIRE
    ''' settings. The default passes through the same stripping.
    ''' </summary>
    Private Function GetIniSetting(ByRef sGroup As String, ByRef sKey As String, ByRef sDefault As String, ByRef sFile As String) As String
        'Correcting a value that parses the ini settings into a string that can be used to set numbers
        Return Replace(hs.GetIniSetting(sGroup, sKey, sDefault, sFile), """", "")

    End Function
    ''' <summary>
    ''' HTML-encodes text placed into page markup, including attribute values delimited by single
    ''' quotes.
    ''' </summary>
    Private Function EncodeHtml(ByVal s As String) As String
        Return System.Net.WebUtility.HtmlEncode(s)
    End Function
End Module
End Namespace
