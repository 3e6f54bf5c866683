' Collects text through a StringBuilder: Add appends, Value builds the current string on each
' read, and Reset empties the buffer for reuse.
Option Strict Off
Option Explicit On
Imports System.Text

Namespace xapmcs1Wire
Class FastString

  Dim oString As StringBuilder

  Private Sub Class_Initialize()
  End Sub

  Public Sub New()
    MyBase.New()
    oString = New StringBuilder
  End Sub

  Public Sub Reset()

    If oString.Length > 0 Then
      oString.Remove(0, oString.Length)
    End If

  End Sub

  Public ReadOnly Property Value() As String
    Get
      Return oString.ToString
    End Get
  End Property

  Public Sub Add(ByVal strValue As String)

    oString.Append(strValue)

  End Sub


End Class
End Namespace
