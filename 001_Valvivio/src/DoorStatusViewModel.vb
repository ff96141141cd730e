''' <summary>
''' Tracks the site, panel and text-mode flag for a door status view, and inherits single-site
''' selection and change notification from StatusViewModel. Changing the site clears the panel and
''' announces both properties. A panel is stored only if it is an ACU, which then refreshes its
''' children and its door status. Any other value keeps the old panel, but SelectedPanel is still
''' announced so that bindings revert to it.
''' </summary>
Friend Class DoorStatusViewModel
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
      If value IsNot Nothing AndAlso TypeOf value Is ACU Then
        _selectedPanel = value
        DirectCast(value, ACU).RefreshChildren(True)
        DirectCast(value, ACU).RefreshDoorStatus()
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
