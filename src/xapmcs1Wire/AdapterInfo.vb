Namespace xapmcs1Wire
''' <summary>
''' Holds one adapter with its hub dictionary and the current hub, channel and branch selection.
''' </summary>
Public Class AdapterInfo

    Private sName As String 'the reference name for the adapter
    Private sCurrentSelectedBranch As String = "" 'the current selected branch
    Private iCurrentSelectedHubChannel As Short = -2 'the current selected HUB channel -1=selected
    Private iCurrentSelectedHubIndex As Short = -1  'the current hub selected
    Private oAdapter As com.dalsemi.onewire.adapter.DSPortAdapter 'the instance of the adapter object
    ''' <summary>
    ''' Keys differing only in letter case count as the same hub.
    ''' </summary>
    Private oHubDictionary As New Generic.Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase) ' dictionary for the Hubs
    Private arrayHub() As String  ' array for the hubs
    Private dDateLastUsed As DateTime = #1/1/2050#
    Private iTotalHubBranches As Integer = 0

    Public Property Name As String
        Get
            Return sName
        End Get
        Set(ByVal value As String)
            sName = value
        End Set
    End Property

    Public Property Adapter As com.dalsemi.onewire.adapter.DSPortAdapter
        Get
            Return oAdapter
        End Get
        Set(ByVal value As com.dalsemi.onewire.adapter.DSPortAdapter)
            oAdapter = value
        End Set
    End Property

    ''' <summary>
    ''' Replacing the dictionary does not rebuild the array; call BuildHubArray afterwards.
    ''' </summary>
    Public Property HubDictionary As Generic.Dictionary(Of String, String)
        Get
            Return oHubDictionary
        End Get
        Set(ByVal value As Generic.Dictionary(Of String, String))
            oHubDictionary = value
        End Set
    End Property

    Public Property DateLastUsed As DateTime
        Get
            Return dDateLastUsed
        End Get
        Set(ByVal value As DateTime)
            dDateLastUsed = value
        End Set
    End Property

    ''' <summary>
    ''' BuildHubArray will build a empty string if no Hubs are present.  Initalized to this so we won't ever have
    ''' a nothing pointer to the array
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub BuildHubArray()
        ' An empty dictionary still gives a one-element array holding "". Callers must test
        ' TotalHubBranches rather than the array length.
        If HubDictionary.Count = 0 Then 'nothing yet
            ReDim arrayHub(0)
            arrayHub(0) = ""
            iTotalHubBranches = 0
        Else
            ' Array order follows the dictionary's enumeration order.
            ReDim arrayHub(HubDictionary.Count - 1)
            Dim i As Short = 0
            iTotalHubBranches = 0 'make sure we always start at 0

            For Each key As KeyValuePair(Of String, String) In HubDictionary
                arrayHub(i) = key.Key
                i += 1
                ' keep track of how many total Hub branches there are
                If UCase(Right(key.Key, 2)) = "EF" Then
                    iTotalHubBranches += 4
                Else
                    iTotalHubBranches += 2
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' This is Nothing until BuildHubArray has run. It returns the internal array itself, so
    ''' changes made by callers persist.
    ''' </summary>
    Public ReadOnly Property ArrHub() As String()
        Get
            Return arrayHub
        End Get
    End Property
    ''' <summary>
    ''' TotalHubBranches will test to see if the arraryHub is intialized to some Hubs which will make this value greater than zero.
    ''' If it is zero, then there are no Hubs present, then, it will just be permitted to skip checking the channels.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TotalHubBranches() As Integer
        Get
            Return iTotalHubBranches
        End Get
    End Property
    ''' <summary>
    ''' CurrentSelectedHubIndex is the current Hub number selected
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CurrentSelectedHubIndex() As Short
        Get
            Return Me.iCurrentSelectedHubIndex
        End Get
        Set(ByVal value As Short)
            iCurrentSelectedHubIndex = value
        End Set
    End Property
    ''' <summary>
    ''' CurrentSelectedHubChannel is the current selected hub channel
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CurrentSelectedHubChannel() As Short
        Get
            Return iCurrentSelectedHubChannel
        End Get
        Set(ByVal value As Short)
            iCurrentSelectedHubChannel = value
        End Set
    End Property
    ''' <summary>
    ''' CurrentSelectedBranch is the current Branch Selected.  If empty, there is no HUB Branch selected
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CurrentSelectedBranch() As String
        Get
            Return Me.sCurrentSelectedBranch
        End Get
        Set(ByVal value As String)
            sCurrentSelectedBranch = value
        End Set
    End Property
End Class
End Namespace
