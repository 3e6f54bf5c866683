' Stand-in for the host library xapHTTPTray, written for this project (the original cannot be had).
' One HTTP request's fields: the urlencoded POST body and the query string.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic

Namespace xapHTTPTray
    Public Class Request
        Private ReadOnly oFields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' sBody and sQuery are application/x-www-form-urlencoded ("a=1&amp;b=x+y"). Body fields come
        ''' first; a name given more than once reads as its values joined by ",".
        ''' </summary>
        Public Sub New(Optional ByVal sBody As String = "", Optional ByVal sQuery As String = "")
            AddFields(sBody)
            AddFields(sQuery)
        End Sub

        Private Sub AddFields(ByVal sData As String)
            Try
                If sData Is Nothing OrElse sData = "" Then Exit Sub
                For Each sPair As String In Split(sData, "&")
                    If sPair = "" Then Continue For
                    Dim p As Integer = sPair.IndexOf("="c)
                    Dim sName As String, sValue As String
                    If p < 0 Then
                        sName = Decode(sPair) : sValue = ""
                    Else
                        sName = Decode(sPair.Substring(0, p)) : sValue = Decode(sPair.Substring(p + 1))
                    End If
                    If oFields.ContainsKey(sName) Then
                        oFields(sName) = oFields(sName) & "," & sValue
                    Else
                        oFields(sName) = sValue
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub

        Private Shared Function Decode(ByVal s As String) As String
            Try
                Return Uri.UnescapeDataString(s.Replace("+"c, " "c))
            Catch ex As Exception
                Return s
            End Try
        End Function

        ''' <summary>The field's value, "" when absent (names without case).</summary>
        Public Function Form(ByVal sName As String) As String
            Try
                Dim s As String = Nothing
                If sName IsNot Nothing AndAlso oFields.TryGetValue(sName, s) Then Return s
            Catch ex As Exception
            End Try
            Return ""
        End Function
    End Class
End Namespace
