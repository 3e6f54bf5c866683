Namespace xapmcs1Wire
Friend Class Busy
	Inherits System.Windows.Forms.Form
	
    ''' <summary>
    ''' This only raises the flag; work stops when each thread next checks BusyAbort.
    ''' </summary>
    Public Sub BusyExit_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles BusyExit.Click
        '************************************************************************
        '* If stop is pressed then terminate the publishing
        '* all threads will respond to a True being set on BusyAbort variable
        '************************************************************************
        BusyAbort = True
    End Sub

    ''' <summary>
    ''' Clearing the flag on load keeps a stop from an earlier showing from cancelling new work.
    ''' </summary>
    Public Sub Busy_Load(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Load

        BusyAbort = False

    End Sub
End Class
End Namespace
