' Form that clears the shared EchoPageShowing flag when it is closed or hidden, and calls
' ScrollEchoWindows on resizes once it has loaded.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms

Namespace xapmcs1Wire
Friend Class EchoWindow
	Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Resize can fire before Load while the form is being built; this flag keeps ScrollEchoWindows
    ''' from running until Load has set it.
    ''' </summary>
    Private bInitialized As Boolean = False

	Sub EchoWindow_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        bInitialized = True

	End Sub

	Private Sub EchoWindow_FormClosed(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

		EchoPageShowing = False

	End Sub

	Private Sub EchoWindow_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize

        If bInitialized Then
            ScrollEchoWindows()
        End If

    End Sub

    ''' <summary>
    ''' Hides instead of closing, so FormClosed does not fire and the flag has to be cleared here.
    ''' </summary>
    Private Sub CommClose_Click()
        EchoPageShowing = False
        Me.Hide()
    End Sub

End Class
End Namespace
