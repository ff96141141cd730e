''' <summary>
''' Four view models follow the same pattern, each for one kind of status: input, auxiliary output,
''' IOCB input and IOCB output. Each keeps its own selected site, selected panel and text-mode flag,
''' and reports changes through the inherited OnPropertyChanged so that bound views update. The user
''' picks a site first, which clears the panel. Picking an ACU panel then reloads its children and
''' its status of the view model's kind. Setting Title raises no change notification, unlike the
''' other properties.
''' </summary>
Class InputStatusViewModel
    Inherits StatusViewModel
    Private _Title As Object
    Private _selectedSite As Site
    Private _selectedPanel As Panel
    Private _textMode As Boolean
    Public Property Title() As Object
        Get
            Return _Title
        End Get
        Set(ByVal value As Object)
            _Title = value
        End Set
    End Property
    Public Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            ' The field is cleared directly rather than through the SelectedPanel setter, so a
            ' site change triggers no ACU refresh. Both names are announced so that views drop the
            ' old panel.
            _selectedSite = value
            _selectedPanel = Nothing
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Public Property SelectedPanel As Panel
        Get
            Return _selectedPanel
        End Get
        Set(value As Panel)
            ' Nothing or a panel that is not an ACU is ignored and keeps the previous panel; only a
            ' site change clears the selection.
            If (value IsNot Nothing AndAlso TypeOf value Is ACU) Then
                _selectedPanel = value
                ' The panel is stored before both refresh calls, so the getter already returns the
                ' new panel while they run. The children are reloaded first, and then the input
                ' status.
                CType(value, ACU).RefreshChildren(True)
                CType(value, ACU).RefreshInputStatus()
            End If
            ' This is raised even when the value was rejected, so bound views re-read and show the
            ' panel that was kept.
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Public Property TextMode() As Boolean
        Get
            Return _textMode
        End Get
        Set(ByVal value As Boolean)
            ' This flag is only stored and announced; nothing in this class reads it.
            _textMode = value
            OnPropertyChanged("TextMode")
        End Set
    End Property
End Class

''' <summary>
''' This works like InputStatusViewModel, except that choosing an ACU panel refreshes its auxiliary
''' output status.
''' </summary>
Class AuxiliaryOutputStatusViewModel
    Inherits StatusViewModel
    Private _Title As Object
    Private _selectedSite As Site
    Private _selectedPanel As Panel
    Private _textMode As Boolean
    Public Property Title() As Object
        Get
            Return _Title
        End Get
        Set(ByVal value As Object)
            _Title = value
        End Set
    End Property
    Public Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            ' Clearing the field here skips the panel setter, so no refresh runs; the panel stays
            ' empty until one is chosen again.
            _selectedPanel = Nothing
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Public Property SelectedPanel As Panel
        Get
            Return _selectedPanel
        End Get
        Set(value As Panel)
            ' A panel that is not an ACU is rejected, and the previous selection is kept.
            If (value IsNot Nothing AndAlso TypeOf value Is ACU) Then
                _selectedPanel = value
                CType(value, ACU).RefreshChildren(True)
                ' This runs after RefreshChildren(True), so the status refresh follows the reload
                ' of the panel's children.
                CType(value, ACU).RefreshAuxiliaryOutputStatus()
            End If
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Public Property TextMode() As Boolean
        Get
            Return _textMode
        End Get
        Set(ByVal value As Boolean)
            _textMode = value
            OnPropertyChanged("TextMode")
        End Set
    End Property
End Class

''' <summary>
''' This is the same pattern, with an ACU selection refreshing the IOCB input status.
''' </summary>
Class IOCBInputStatusViewModel
    Inherits StatusViewModel
    Private _Title As Object
    Private _selectedSite As Site
    Private _selectedPanel As Panel
    Private _textMode As Boolean
    Public Property Title() As Object
        Get
            Return _Title
        End Get
        Set(ByVal value As Object)
            _Title = value
        End Set
    End Property
    Public Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            ' Changing the site always empties the panel, even when the same site is assigned
            ' again.
            _selectedPanel = Nothing
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Public Property SelectedPanel As Panel
        Get
            Return _selectedPanel
        End Get
        Set(value As Panel)
            If (value IsNot Nothing AndAlso TypeOf value Is ACU) Then
                _selectedPanel = value
                CType(value, ACU).RefreshChildren(True)
                ' The children are refreshed first, then the IOCB input status of the same ACU.
                CType(value, ACU).RefreshIOCBInputStatus()
            End If
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Public Property TextMode() As Boolean
        Get
            Return _textMode
        End Get
        Set(ByVal value As Boolean)
            _textMode = value
            OnPropertyChanged("TextMode")
        End Set
    End Property
End Class

''' <summary>
''' This is the same pattern, with an ACU selection refreshing the IOCB output status.
''' </summary>
Class IOCBOutputStatusViewModel
    Inherits StatusViewModel
    Private _Title As Object
    Private _selectedSite As Site
    Private _selectedPanel As Panel
    Private _textMode As Boolean
    Public Property Title() As Object
        Get
            Return _Title
        End Get
        Set(ByVal value As Object)
            _Title = value
        End Set
    End Property
    Public Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            ' Clearing the panel bypasses its setter, so the ACU refresh calls do not run here.
            _selectedPanel = Nothing
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Public Property SelectedPanel As Panel
        Get
            Return _selectedPanel
        End Get
        Set(value As Panel)
            If (value IsNot Nothing AndAlso TypeOf value Is ACU) Then
                _selectedPanel = value
                CType(value, ACU).RefreshChildren(True)
                ' This runs only for an ACU, after its children have been reloaded.
                CType(value, ACU).RefreshIOCBOutputStatus()
            End If
            ' The notification fires on every assignment, whether or not the panel changed.
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Public Property TextMode() As Boolean
        Get
            Return _textMode
        End Get
        Set(ByVal value As Boolean)
            _textMode = value
            OnPropertyChanged("TextMode")
        End Set
    End Property
End Class
