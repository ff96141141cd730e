' Builds a camera-status dashboard widget. It wraps the current title in a CameraStatusViewModel,
' makes that model the widget's Title so the title template renders it, and binds a
' CameraStatusContent user control to the same model.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Displays the camera status information
''' </summary>
Friend Class CameraStatusWidget
    Inherits Widget
    Private _vm As CameraStatusViewModel

    Public Sub New()
        Me.TitleTemplate = TryCast(Me.FindResource("CameraStatusWidgetTitleTemplate"), DataTemplate)

        ' The title is read here before being replaced on the next line, so the view model keeps
        ' the plain value while the widget's Title becomes the model.
        _vm = New CameraStatusViewModel With {.Title = Title}
        Title = _vm

        Me.SetContent(GetType(CameraStatusContent))

        DirectCast(Content, UserControl).DataContext = _vm

    End Sub

    Public Sub New(title As Object)
        MyBase.New(title)
        Me.Header = Me.Title
        Me.TitleTemplate = TryCast(Me.FindResource("CameraStatusWidgetTitleTemplate"), DataTemplate)

        _vm = New CameraStatusViewModel With {.Title = Title}
        Title = _vm


        Me.SetContent(GetType(CameraStatusContent))

        DirectCast(Content, UserControl).DataContext = _vm

    End Sub


End Class
