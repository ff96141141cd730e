' Builds a software-connection-status dashboard widget. It wraps the title in a
' SoftwareConnectionsViewModel, shows that model through the title template, and binds a
' SoftwareConnectionsContent user control to it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

''' <summary>
''' Displays the software connection status info
''' </summary>
Friend Class SoftwareConnectionsWidget
    Inherits Widget
    Private _vm As SoftwareConnectionsViewModel

    Public Sub New()
        Me.TitleTemplate = TryCast(Me.FindResource("SoftwareConnectionsWidgetTitleTemplate"), DataTemplate)

        _vm = New SoftwareConnectionsViewModel With {.Title = Title}
        Title = _vm

        Me.SetContent(GetType(SoftwareConnectionsContent))

        DirectCast(Content, UserControl).DataContext = _vm
    End Sub

    Public Sub New(title As Object)
        MyBase.New(title)
        ' Header takes the plain title value before Title is swapped for the view model below.
        Me.Header = Me.Title
        Me.TitleTemplate = TryCast(Me.FindResource("SoftwareConnectionsWidgetTitleTemplate"), DataTemplate)

        _vm = New SoftwareConnectionsViewModel With {.Title = Title}
        Title = _vm


        Me.SetContent(GetType(SoftwareConnectionsContent))

        DirectCast(Content, UserControl).DataContext = _vm
    End Sub

End Class
