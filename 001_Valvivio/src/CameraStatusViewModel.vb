''' <summary>
''' Holds the selected site and video device for binding; the device setter ignores Nothing and
''' keeps the previous device, and neither setter raises a change notification.
''' </summary>
Class CameraStatusViewModel
  Public Property Title As Object
  Public Property SelectedSite() As Site
    Get
      Return _selectedSite
    End Get
    Set(value As Site)
      _selectedSite = value
    End Set
  End Property
  Private _selectedSite As Site
  Public Property SelectedVideoDevice() As VideoDevice
    Get
      Return _SelectedVideoDevice
    End Get
    Set(value As VideoDevice)
      If value IsNot Nothing Then
        _SelectedVideoDevice = value
      End If
    End Set
  End Property
  Private _SelectedVideoDevice As VideoDevice

  Public Sub New()

  End Sub
End Class
