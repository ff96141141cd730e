''' <summary>
''' Panels of one site: the panel status widget and the panel status window.
''' </summary>
Friend Class PanelStatusViewModel
    Inherits StatusViewModel

    Public Property Title As Object

    Public Property SelectedSite() As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            OnPropertyChanged("SelectedSite")
        End Set
    End Property
    Private _selectedSite As Site

End Class

''' <summary>
''' Floors of one elevator bank within one site.
''' </summary>
Friend Class FloorStatusViewModel
    Inherits StatusViewModel

    Public Property Title As Object

    Public Property SelectedSite() As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            ' A bank belongs to the old site, so it is cleared and both properties are notified.
            _selectedBank = Nothing
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("SelectedBank")
        End Set
    End Property
    Private _selectedSite As Site

    Public Property SelectedBank() As Bank
        Get
            Return _selectedBank
        End Get
        Set(value As Bank)
            ' Nothing is ignored and the previous bank stays, as with the panels of the other widgets.
            If value IsNot Nothing Then
                _selectedBank = value
            End If
            OnPropertyChanged("SelectedBank")
        End Set
    End Property
    Private _selectedBank As Bank

    Public Property TextMode() As Boolean
        Get
            Return _textMode
        End Get
        Set(value As Boolean)
            _textMode = value
            OnPropertyChanged("TextMode")
        End Set
    End Property
    Private _textMode As Boolean

End Class

''' <summary>
''' Base of the widgets that show one panel of one site.
''' </summary>
Friend MustInherit Class SitePanelStatusViewModel
    Inherits StatusViewModel

    Public Property Title As Object

    Public Property SelectedSite() As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            _selectedPanel = Nothing
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("Panels")
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Private _selectedSite As Site

    ''' <summary>
    ''' The selected site's panels that the widget serves, for its panel selector.
    ''' </summary>
    Public ReadOnly Property Panels As List(Of Panel)
        Get
            If _selectedSite Is Nothing OrElse _selectedSite.Panels Is Nothing Then Return Nothing
            Return _selectedSite.Panels.Where(AddressOf Serves).ToList
        End Get
    End Property

    ''' <summary>
    ''' Whether the widget can show the panel: every panel, unless the widget says otherwise.
    ''' </summary>
    Protected Overridable Function Serves(ByVal panel As Panel) As Boolean
        Return True
    End Function

    Public Property SelectedPanel() As Panel
        Get
            Return _selectedPanel
        End Get
        Set(value As Panel)
            ' Nothing is ignored and the previous panel stays; the notification still fires.
            If value IsNot Nothing Then
                _selectedPanel = value
                PanelSelected(value)
            End If
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Private _selectedPanel As Panel

    ''' <summary>
    ''' Loads what the widget shows of the newly selected panel.
    ''' </summary>
    Protected MustOverride Sub PanelSelected(ByVal value As Panel)

End Class

''' <summary>
''' Card counts of one panel; the content refreshes them itself.
''' </summary>
Friend Class PanelCardCountViewModel
    Inherits SitePanelStatusViewModel

    ''' <summary>
    ''' Intrusion panels keep no card counts and refuse a card count refresh or person upload.
    ''' </summary>
    Protected Overrides Function Serves(panel As Panel) As Boolean
        Return Not TypeOf panel Is ICU
    End Function

    Protected Overrides Sub PanelSelected(value As Panel)
        value.RefreshCardCount()
    End Sub

End Class

''' <summary>
''' Reader diagnostics of one panel in the selected card format.
''' </summary>
Friend Class ReaderDiagViewModel
    Inherits SitePanelStatusViewModel

    Public Property SelectedFormat() As String
        Get
            Return _selectedFormat
        End Get
        Set(value As String)
            _selectedFormat = value
            OnPropertyChanged("SelectedFormat")
        End Set
    End Property
    Private _selectedFormat As String

    ''' <summary>
    ''' Intrusion panels refuse to start or delete reader diagnostics.
    ''' </summary>
    Protected Overrides Function Serves(panel As Panel) As Boolean
        Return Not TypeOf panel Is ICU
    End Function

    Protected Overrides Sub PanelSelected(value As Panel)
        value.RefreshChildren(True)
    End Sub

End Class

''' <summary>
''' Schedule (time zone) status of one panel.
''' </summary>
Friend Class TimeZoneStatusViewModel
    Inherits SitePanelStatusViewModel

    Protected Overrides Sub PanelSelected(value As Panel)
        ' Only door and elevator panels keep schedule status; intrusion panels show none.
        If TypeOf value Is ACU Then DirectCast(value, ACU).RefreshTimeZoneStatusList()
        If TypeOf value Is ECU Then DirectCast(value, ECU).RefreshTimeZoneStatusList()
    End Sub

End Class

''' <summary>
''' Intrusion zones of one intrusion panel.
''' </summary>
Friend Class ZoneStatusViewModel
    Inherits SitePanelStatusViewModel

    Public Property TextMode() As Boolean
        Get
            Return _textMode
        End Get
        Set(value As Boolean)
            _textMode = value
            OnPropertyChanged("TextMode")
        End Set
    End Property
    Private _textMode As Boolean

    ''' <summary>
    ''' Only intrusion panels have zones.
    ''' </summary>
    Protected Overrides Function Serves(panel As Panel) As Boolean
        Return TypeOf panel Is ICU
    End Function

    Protected Overrides Sub PanelSelected(value As Panel)
        ' The panel selector offers ICUs only (Serves), so the cast holds.
        DirectCast(value, ICU).RefreshChildren(True)
        DirectCast(value, ICU).RefreshZoneStatus()
    End Sub

End Class

''' <summary>
''' Anti-passback alarms of one site; the content lists and resets them.
''' </summary>
Friend Class ResetAntiPassbackViewModel
    Inherits StatusViewModel

    Public Property Title As Object

    Public Property SelectedSite() As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            OnPropertyChanged("SelectedSite")
        End Set
    End Property
    Private _selectedSite As Site

End Class
