' Stand-in for the host library xapHTTPTray, written for this project (the original cannot be had).
' One received xAP v1.2 message: a header block (xap-header) and the body blocks, each name { key=value }.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic

Namespace xapHTTPTray
    Public Class XapMessage
        Private ReadOnly oBlockNames As New List(Of String)
        Private ReadOnly oBlocks As New List(Of Dictionary(Of String, String))

        Public Sub New()
        End Sub

        ''' <summary>Parses the message text; lines may end with LF or CRLF.</summary>
        Public Sub New(ByVal sText As String)
            Try
                Dim sName As String = ""
                Dim oBlock As Dictionary(Of String, String) = Nothing
                For Each sRaw As String In Split(sText & "", vbLf)
                    Dim sLine As String = sRaw.TrimEnd(ControlChars.Cr)
                    Dim sTrim As String = sLine.Trim()
                    If oBlock Is Nothing Then
                        If sTrim.EndsWith("{") Then
                            If sTrim.Length > 1 Then sName = sTrim.Substring(0, sTrim.Length - 1).Trim()
                            oBlock = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                            oBlockNames.Add(sName)
                            oBlocks.Add(oBlock)
                        ElseIf sTrim <> "" Then
                            sName = sTrim
                        End If
                    ElseIf sTrim = "}" Then
                        oBlock = Nothing
                        sName = ""
                    Else
                        Dim p As Integer = sLine.IndexOf("="c)
                        If p > 0 Then
                            Dim sKey As String = sLine.Substring(0, p).Trim()
                            If Not oBlock.ContainsKey(sKey) Then oBlock(sKey) = sLine.Substring(p + 1)
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub

        Private Function FindBlock(ByVal sBlock As String) As Dictionary(Of String, String)
            For i As Integer = 0 To oBlockNames.Count - 1
                If String.Equals(oBlockNames(i), sBlock, StringComparison.OrdinalIgnoreCase) Then Return oBlocks(i)
            Next
            Return Nothing
        End Function

        ''' <summary>A header field, from xap-header (or xap-hbeat for a heartbeat); Nothing when absent.</summary>
        Private Function Header(ByVal sKey As String) As String
            Dim oBlock As Dictionary(Of String, String) = FindBlock("xap-header")
            If oBlock Is Nothing Then oBlock = FindBlock("xap-hbeat")
            If oBlock Is Nothing OrElse Not oBlock.ContainsKey(sKey) Then Return Nothing
            Return oBlock(sKey)
        End Function

        ''' <summary>True when the message's class is sClass (without case).</summary>
        Public Function CompareClass(ByVal sClass As String) As Boolean
            Try
                Dim s As String = Header("class")
                Return s IsNot Nothing AndAlso String.Equals(s.Trim(), Trim(sClass), StringComparison.OrdinalIgnoreCase)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' True when the address part (before ':') of the target header matches the address part of
        ''' sSource, element by element: '*' stands for one element, '>' for all the rest; without case.
        ''' False when the message has no target.
        ''' </summary>
        Public Function CompareTarget(ByVal sSource As String) As Boolean
            Try
                Dim sTarget As String = Header("target")
                If sTarget Is Nothing OrElse sTarget.Trim() = "" Then Return False
                Dim sPattern() As String = Split(Split(sTarget.Trim(), ":")(0), ".")
                Dim sAddress() As String = Split(Split(Trim(sSource), ":")(0), ".")
                For i As Integer = 0 To sPattern.Length - 1
                    If sPattern(i) = ">" Then Return True
                    If i > sAddress.Length - 1 Then Return False
                    If sPattern(i) <> "*" AndAlso Not String.Equals(sPattern(i), sAddress(i), StringComparison.OrdinalIgnoreCase) Then Return False
                Next
                Return sPattern.Length = sAddress.Length
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>The target header as sent, "Unknown" when absent.</summary>
        Public ReadOnly Property MsgTarget() As String
            Get
                Try
                    Dim s As String = Header("target")
                    If s Is Nothing Then Return "Unknown"
                    Return s
                Catch ex As Exception
                    Return "Unknown"
                End Try
            End Get
        End Property

        ''' <summary>The value of sKey in block sBlock (names without case), "Unknown" when either is missing.</summary>
        Public Function GetItem(ByVal sBlock As String, ByVal sKey As String) As String
            Try
                Dim oBlock As Dictionary(Of String, String) = FindBlock(Trim(sBlock))
                If oBlock Is Nothing OrElse Not oBlock.ContainsKey(Trim(sKey)) Then Return "Unknown"
                Return oBlock(Trim(sKey))
            Catch ex As Exception
                Return "Unknown"
            End Try
        End Function
    End Class
End Namespace
