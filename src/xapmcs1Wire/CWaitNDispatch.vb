' Blocks the caller for a set number of milliseconds while still letting window messages run, and
' lets the wait end early through a manual-reset Win32 event. Wait records the start and end as
' file times, creates the event and hands control to MsgLoop. MsgLoop sleeps in
' MsgWaitForMultipleObjects until the time runs out, the event is signalled or input arrives; on
' input it calls DoEvents and recomputes the remaining time. Cancel sets the event, for instance
' from a handler that DoEvents runs. After the loop Wait raises OnTimer, closes the handle and
' clears the waiting flag, which blocks a second Wait on the same object.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Namespace xapmcs1Wire
Class CWaitNDispatch

#Region "Declare extern functions" 
    ''' <summary>
    ''' Writes the current UTC time as a 64-bit count of 100 ns intervals straight into a Long, so
    ''' start and end arithmetic is plain integer math.
    ''' </summary>
    Private Declare Sub GetSystemTimeAsFiletimeCur Lib "kernel32" Alias "GetSystemTimeAsFileTime" (ByRef lpTime As Long)
    Private Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure
    ''' <summary>
    ''' PeekMessage fills this buffer, but it only serves to test whether a message is waiting; its
    ''' fields are never read.
    ''' </summary>
    Private Structure msg
        Dim hwnd As Integer
        Dim message As Integer
        Dim wParam As Integer
        Dim lParam As Integer
        Dim time As Integer
        Dim pt As POINTAPI
    End Structure
    Private Declare Function PeekMessage Lib "user32" Alias "PeekMessageA" (ByRef lpMsg As msg, ByVal hwnd As Integer, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer, ByVal wRemoveMsg As Integer) As Integer
    Private Declare Function CreateEvent Lib "kernel32" Alias "CreateEventA" (ByVal lpEventAttributes As Object, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function SetEvent Lib "kernel32" (ByVal hEvent As Integer) As Integer
    Private Declare Function ResetEvent Lib "kernel32" (ByVal hEvent As Integer) As Integer
    ''' <summary>
    ''' pHandles is ByRef, so passing a single Integer handle passes its address, which the API
    ''' reads as a one-element handle array.
    ''' </summary>
    Private Declare Function MsgWaitForMultipleObjects Lib "user32" (ByVal nCount As Integer, ByRef pHandles As Integer, ByVal fWaitAll As Integer, ByVal dwMilliseconds As Integer, ByVal dwWakeMask As Integer) As Integer
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer

#End Region ' "Declare extern functions" 

    Enum CWaitAndDispatchErrors
        ERROR_NOT_REINTRANT = -2147220503
    End Enum

#Region "Constants used in API calls" 
    Const ERROR_BASE As Integer = -2147220503

    Const PM_NOREMOVE As Integer = &H0

    Const PM_NOYIELD As Integer = &H2


    Const QS_HOTKEY As Integer = &H80

    Const QS_KEY As Integer = &H1

    Const QS_MOUSEBUTTON As Integer = &H4

    Const QS_MOUSEMOVE As Integer = &H2

    Const QS_PAINT As Integer = &H20

    Const QS_POSTMESSAGE As Integer = &H8

    Const QS_SENDMESSAGE As Integer = &H40

    Const QS_TIMER As Integer = &H10

    Const QS_MOUSE As Integer = (QS_MOUSEMOVE Or QS_MOUSEBUTTON)

    Const QS_INPUT As Integer = (QS_MOUSE Or QS_KEY)

    ''' <summary>
    ''' All queue-status bits together (&amp;HFF), so any sent, posted, input, paint, timer or
    ''' hotkey message wakes the wait in MsgLoop.
    ''' </summary>
    Const QS_ALLINPUT As Integer = (QS_SENDMESSAGE Or QS_PAINT Or QS_HOTKEY Or QS_POSTMESSAGE Or QS_INPUT Or QS_TIMER)

    Const QS_ALLEVENTS As Integer = (QS_INPUT Or QS_POSTMESSAGE Or QS_TIMER Or QS_PAINT Or QS_HOTKEY)

    ''' <summary>
    ''' Used only as the 16-bit mask in HRESULT_FROM_WIN32; no wait call receives it as a timeout.
    ''' </summary>
    Const INFINITE As Integer = &HFFFF

    Const STATUS_TIMEOUT As Integer = &H102

    Const WAIT_TIMEOUT As Integer = STATUS_TIMEOUT

    Const WAIT_OBJECT_0 As Short = 0
#End Region ' "Constants used in API calls" 

#Region "private attributes" 
    Const FACILITY_WIN32 As Integer = 7

    ''' <summary>
    ''' FACILITY_WIN32 (7) shifted left 16 bits: 7 * 65536 = 458752 = &amp;H70000.
    ''' </summary>
    Const FACILITY_WIN32shl16 As Integer = 458752
    ''' <summary>
    ''' MsgLoop overwrites m_Start with the current clock each time it recomputes, so after the
    ''' first pass it holds the latest reading, not the start; m_end stays fixed for the whole wait.
    ''' </summary>
    Private m_Start As Long
    Private m_end As Long
    ''' <summary>
    ''' Nonzero only between its creation in Wait and its closing; Cancel and Class_Terminate test
    ''' it before use.
    ''' </summary>
    Private m_hEvent_Cancel As Integer
    Private m_bWaiting As Boolean
#End Region ' "private attributes" 


    ''' <summary>
    ''' Raised once at the end of each nonzero Wait, whether the time elapsed or Cancel ended it
    ''' early; Wait(0) raises nothing.
    ''' </summary>
    Public Event OnTimer()


    ' PROPERTY: IsWaiting readonly  
    Public ReadOnly Property IsWaiting() As Boolean
        Get
            Return m_bWaiting
        End Get
    End Property


    Public Sub Wait(ByVal waitMilliseconds As Integer)
        ' A zero span returns at once, without creating an event or raising OnTimer.
        If waitMilliseconds = 0 Then
            Exit Sub
        End If

        ' The flag stays set during DoEvents, so a message handler that calls Wait again on this
        ' object gets ERROR_BASE instead of overwriting the times and the event handle.
        If m_bWaiting = True Then
            Err.Raise(ERROR_BASE, "CWaitNDispatch", "This function is not reentrant. If you want to wait for a second period use a new object")
        End If
        m_bWaiting = True
        GetSystemTimeAsFiletimeCur(m_Start)
        ' Times are file times, in units of 100 ns. End time is start plus the requested span, so
        ' the first timeout MsgLoop passes equals waitMilliseconds, e.g. 500.
        m_end = m_Start + waitMilliseconds * 10000L
        ' Manual reset (-1 is true) and initially nonsignalled: once set, the signal stays set, so
        ' the WaitForSingleObject poll in MsgLoop still sees it after MsgWaitForMultipleObjects
        ' has returned.
        m_hEvent_Cancel = CreateEvent(0, -1, 0, vbNullString)
        If 0 = m_hEvent_Cancel Then
            Err.Raise(HRESULT_FROM_WIN32(Err.LastDllError), , , , )
        End If
        MsgLoop()
        Cancel()
        ' OnTimer runs while m_bWaiting is still true and the handle is still open, so calling
        ' Wait on this object from the handler raises the reentrancy error.
        RaiseEvent OnTimer()
        CloseHandle(m_hEvent_Cancel)
        m_hEvent_Cancel = 0
        m_bWaiting = False

    End Sub


    Public Sub Cancel()
        ' The integer handle converts to Boolean, so any nonzero handle counts; with no wait in
        ' progress Cancel does nothing.
        If m_hEvent_Cancel Then
            SetEvent(m_hEvent_Cancel)
        End If
    End Sub

#Region "Private Methods  " 
    Private Function MsgLoop() As Integer
        Dim lastMessage As Integer
        Dim eventNumber As Integer
        Dim remainingMilliseconds As Integer
        Dim msg1 As msg

        remainingMilliseconds = CInt((m_end - m_Start) \ 10000)
        lastMessage = 0

        ResetEvent(m_hEvent_Cancel)
        Dim bContinue As Boolean = True
        Do


            ' Wait for event to trigger or specified time to elapse  
            eventNumber = MsgWaitForMultipleObjects(1, m_hEvent_Cancel, 0, remainingMilliseconds, QS_ALLINPUT)


            ' The loop stops on timeout, on the event (index 0), or when a zero-timeout poll finds
            ' the event set; any other return value, such as the one for waiting input, keeps it
            ' going.
            bContinue = Not ((WAIT_TIMEOUT = eventNumber) Or (WAIT_OBJECT_0 = eventNumber) Or (WAIT_OBJECT_0 = WaitForSingleObject(m_hEvent_Cancel, 0)))


            If (bContinue) Then
                ' Input woke the wait before the time ran out; the waiting messages are handled,
                ' then the remaining time is recomputed from the current clock.
                If (PeekMessage(msg1, 0, 0, 0, PM_NOYIELD)) Then
                    ' Handlers run here may call Cancel; the next wait then returns WAIT_OBJECT_0
                    ' at once.
                    My.Application.DoEvents()

                    GetSystemTimeAsFiletimeCur(m_Start)
                    ' For example, a 500 ms wait checked 200 ms in: m_end - m_Start = 3,000,000
                    ' units, and dividing by 10000 gives 300.
                    remainingMilliseconds = CInt((m_end - m_Start) \ 10000)
                    If remainingMilliseconds <= 0 Then
                        ' Setting the event together with a 0 timeout makes the next
                        ' MsgWaitForMultipleObjects return WAIT_OBJECT_0 straight away, which ends
                        ' the loop; for example, -20 ms left becomes 0.
                        SetEvent(m_hEvent_Cancel)
                        remainingMilliseconds = 0
                        lastMessage = 0
                    End If
                End If
            End If
        Loop While (bContinue)
        MsgLoop = lastMessage
    End Function
    ''' <summary>
    ''' Returns 0 for no error; otherwise combines the low 16 bits of the Win32 code with the Win32
    ''' facility and the failure bit, e.g. 5 gives &amp;H80070005.
    ''' </summary>
    Private Function HRESULT_FROM_WIN32(ByVal Win32Err As Object) As Integer
        If (Win32Err = 0) Then
            HRESULT_FROM_WIN32 = 0
        Else
            HRESULT_FROM_WIN32 = (Win32Err And INFINITE) Or FACILITY_WIN32shl16 Or &H80000000
        End If
    End Function

#End Region ' "Private Methods  "  


    Private Sub Class_Initialize()
        m_bWaiting = False
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub


    ''' <summary>
    ''' Sets and then closes any handle a wait left open; Finalize calls it when the object is
    ''' collected.
    ''' </summary>
    Private Sub Class_Terminate()
        Cancel()
        If (Not m_hEvent_Cancel = 0) Then
            CloseHandle(m_hEvent_Cancel)
            m_hEvent_Cancel = 0
        End If
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate()
        MyBase.Finalize()
    End Sub
End Class 'CWaitNDispatch 
End Namespace
