' Builds the HTML for two status pages: one lists the lines of Data\syneTec.txt under
' gHomeseerPath, the other shows the gEchoText buffer. MessagePage and CommPage are the entry
' points; each calls its page builder and then sets gLastReadTime. Both builders share one layout:
' a header chosen by gHSHeader, gFooterTitle and gExcludeBanner, then a single left-aligned table
' cell filled by MessageFile or CommWindow, then hs.CustomFooter. Every routine traps errors, logs
' them through hsWritelog and returns whatever result was assigned before the error.
Option Strict Off
Option Explicit On
Imports System.IO
Namespace syneTec
Module MessageASP

	Private gLastReadTime As Date

	Public Function MessagePage(ByRef oRequest As xapHTTPTray.Request) As String

		On Error GoTo ErrorHandler

		'' Declare Variables

		'' Begin Function Code

		MessagePage = MessageASP(oRequest)

		' With Option Strict off, CStr(Now) is converted back to a Date, which drops fractions of
		' a second. The time is set only after MessageASP has returned the page.
		gLastReadTime = CStr(Now)

ExitSub:
		Exit Function

ErrorHandler: 

		hsWritelog("syneTec", "MessagePage")
		Resume ExitSub

	End Function

    Public Function MessageASP(ByRef oRequest As xapHTTPTray.Request) As String
        On Error GoTo ErrorHandler
        Dim sMessageTable As FastString
        Dim BodyText As FastString = New FastString
        sMessageTable = New FastString
        BodyText.Add(vbCrLf)
        Dim sfooterText As String = ""
        Dim sBodyAttributes As String
        Dim sTitle As String
        BodyText.Add("<html><head>")
        ' The title is the fixed label followed by DisplayVersion. It goes to exactly one place:
        ' BuildHSHeader, the CustomHeader title, or the footer.
        With sMessageTable
            .Add("1 Wire Messages&nbsp;&nbsp;")
            .Add(DisplayVersion)
        End With
        ' When gHSHeader is set, gFooterTitle and gExcludeBanner are not consulted and the footer
        ' text stays empty.
        If gHSHeader Then
            BodyText.Add(StatusASP.BuildHSHeader(oRequest, sMessageTable.Value))
        Else
            If gFooterTitle Then
                sTitle = ""
                sfooterText = sMessageTable.Value
            Else
                sTitle = sMessageTable.Value
                sfooterText = ""
            End If
            ' NO_LOGO is passed as the body-attributes argument of hs.CustomHeader.
            If gExcludeBanner Then sBodyAttributes = "NO_LOGO" Else sBodyAttributes = ""
            BodyText.Add(hs.CustomHeader(oRequest, sTitle, "", gBackground, "x", gStyleSheet, StatusASP.LocalLinks, "", "", sBodyAttributes, "", ""))
        End If
        BodyText.Add("<div><center><small>")
        BodyText.Add("<table><td>&nbsp;</td></table>")
        BodyText.Add("<Table width='780' border='5' frame='box'><tr>")
        BodyText.Add(hs.FormatCell(MessageFile, "TABLEROWEVEN", "1", "Left"))
        BodyText.Add("</table>")
        BodyText.Add(hs.CustomFooter(sfooterText))
        ' If an error occurs before this assignment, the handler resumes at ExitSub and the
        ' function returns Nothing.
        MessageASP = BodyText.Value
ExitSub:
        sMessageTable = Nothing
        Exit Function
ErrorHandler: hsWritelog("syneTec", "MessageASP") : Resume ExitSub

    End Function

	Private Function MessageFile() As String

		On Error GoTo ErrorHandler

		'' Declare Variables

		Dim sDataTable() As String
		Dim iIndex As Integer
		Dim iMax As Integer
		Dim sData As String
        Dim sMessages As FastString

		Dim sFile As String = Path.Combine(xAPModule.gHomeseerPath, "Data", "syneTec.txt")

		' A missing file yields an empty string, so the table cell has no text.
		If Not File.Exists(sFile) Then
			MessageFile = ""
			Exit Function
		End If

		Dim ts As New tsoNet(sFile)
		sData = ts.ReadAll
		' Split on CRLF gives one entry per line. A trailing CRLF adds a final empty entry, and an
		' empty file gives a single empty entry; each of these still adds a "<br>". A bare LF does
		' not split a line.
		sDataTable = Split(sData, vbCrLf)
		iMax = UBound(sDataTable)
        sMessages = New FastString

		For iIndex = 0 To iMax
			' Mid from position 6 drops the first five characters of each line, and lines shorter
			' than six characters become empty. Then "| syneTec" is cut to "|", so "abcdeX|
			' syneTec" shows as "X|".
			sMessages.Add(Replace(Mid(sDataTable(iIndex), 6), "| syneTec", "|"))
			sMessages.Add("<br>")
		Next iIndex

		'' Begin Function Code
		MessageFile = sMessages.Value
        sMessages = Nothing
ExitSub:
		Exit Function

ErrorHandler: 

        hsWritelog("syneTec", "MessageFile")
		Resume ExitSub

	End Function

	Public Function CommPage(ByRef oRequest As xapHTTPTray.Request) As String

		On Error GoTo ErrorHandler

		'' Declare Variables

		'' Begin Function Code

		CommPage = CommASP(oRequest)
		' This records the same time stamp as MessagePage, written after CommASP returns.
		gLastReadTime = CStr(Now)

ExitSub:
		Exit Function

ErrorHandler: 

		hsWritelog("syneTec", "MessagePage")
		Resume ExitSub

	End Function

    Public Function CommASP(ByRef oRequest As xapHTTPTray.Request) As String
        On Error GoTo ErrorHandler
        Dim sCommTable As FastString
        Dim BodyText As FastString = New FastString
        sCommTable = New FastString
        BodyText.Add(vbCrLf)
        Dim sfooterText As String = ""
        Dim sBodyAttributes, sTitle As String
        BodyText.Add("<html><head>")
        With sCommTable
            .Add("1 Wire Communications&nbsp;&nbsp;")
            .Add(DisplayVersion)
        End With
        If gHSHeader Then
            BodyText.Add(StatusASP.BuildHSHeader(oRequest, sCommTable.Value))
        Else
            If gFooterTitle Then
                sTitle = ""
                sfooterText = sCommTable.Value
            Else
                sTitle = sCommTable.Value
                sfooterText = ""
            End If
            If gExcludeBanner Then sBodyAttributes = "NO_LOGO" Else sBodyAttributes = ""
            BodyText.Add(hs.CustomHeader(oRequest, sTitle, "", gBackground, "x", gStyleSheet, StatusASP.LocalLinks, "", "", sBodyAttributes, "", ""))
        End If
        BodyText.Add("<div><center><small>")
        BodyText.Add("<table><td>&nbsp;</td></table>")
        BodyText.Add("<Table width='780' border='5' frame='box'><tr>")
        ' Only the cell content differs from MessageASP; here it comes from CommWindow.
        BodyText.Add(hs.FormatCell(CommWindow, "TABLEROWEVEN", "1", "Left"))
        BodyText.Add("</table>")
        BodyText.Add(hs.CustomFooter(sfooterText))
        CommASP = BodyText.Value
ExitSub:
        sCommTable = Nothing
        Exit Function
ErrorHandler: hsWritelog("syneTec", "CommASP") : Resume ExitSub

    End Function

	''' <summary>
	''' Only CRLF pairs become "&lt;br&gt;"; a bare CR or LF in gEchoText passes through unchanged.
	''' </summary>
	Private Function CommWindow() As String

		On Error GoTo ErrorHandler

		'' Declare Variables

		'' Begin Function Code

		CommWindow = Replace(gEchoText, vbCrLf, "<br>")

ExitSub:
		Exit Function

ErrorHandler: 

		hsWritelog("syneTec", "CommWindow")
		Resume ExitSub

	End Function

End Module
End Namespace
