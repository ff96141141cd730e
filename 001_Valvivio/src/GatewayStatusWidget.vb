' Builds a widget whose title and content both bind to one GatewayStatusViewModel. The view model
' wraps the original title, then replaces Title so the resource title template binds to it.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Class GatewayStatusWidget
    Inherits Widget
    Private _vm As GatewayStatusViewModel
    Sub New()

        Me.TitleTemplate = TryCast(Me.FindResource("GatewayStatusWidgetTitleTemplate"), DataTemplate)
        _vm = New GatewayStatusViewModel With {.Title = Me.Title}
        Me.Title = _vm
        SetContent(GetType(GatewayStatusContent))
        CType(Me.Content, UserControl).DataContext = _vm
    End Sub

    Public Sub New(title As Object)
        MyBase.New(title)

        ' Copied before Title is swapped for the view model, so Header keeps the caller's title.
        Me.Header = Me.Title

        Me.TitleTemplate = TryCast(Me.FindResource("GatewayStatusWidgetTitleTemplate"), DataTemplate)
        _vm = New GatewayStatusViewModel With {.Title = Me.Title}
        Me.Title = _vm
        SetContent(GetType(GatewayStatusContent))
        CType(Me.Content, UserControl).DataContext = _vm

    End Sub

End Class
