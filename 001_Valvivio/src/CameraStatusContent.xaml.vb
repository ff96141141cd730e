''' <summary>
''' No logic here; the panel's layout lives entirely in its XAML.
''' </summary>
Public Class CameraStatusContent

End Class
