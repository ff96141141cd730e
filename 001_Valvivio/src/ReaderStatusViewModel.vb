''' <summary>
''' Tracks the site, panel and text-mode flag for a reader status view, and inherits single-site
''' selection and notification from StatusViewModel. A site change clears the panel. Any non-Nothing
''' panel that is not an ICU is stored and refreshes its children and reader status. Rejected values
''' keep the old panel, but SelectedPanel is still announced.
''' </summary>
Friend Class ReaderStatusViewModel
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
      OnPropertyChanged("SelectedPanel")
    End Set
  End Property
  Private _selectedSite As Site

  Public Property SelectedPanel() As Panel
    Get
      Return _selectedPanel
    End Get
    Set(value As Panel)
      If value IsNot Nothing AndAlso TypeOf value IsNot ICU Then
        _selectedPanel = value
        value.RefreshChildren(True)
        value.RefreshReaderStatus()
      End If
      OnPropertyChanged("SelectedPanel")
    End Set
  End Property
  Private _selectedPanel As Panel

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


  Public Sub New()
    MyBase.New()
  End Sub
End Class
