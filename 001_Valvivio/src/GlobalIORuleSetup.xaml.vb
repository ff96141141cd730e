' Code-behind for a Telerik grid view that, once loaded, re-reads the IsEnabled bindings of the
' dock panel and of each generated grid row so their enabled state reflects current values.
Imports System.Windows.Controls
Imports System.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Public Class GlobalIORuleSetup
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub GlobalIORuleSetup_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        GlobalIOsDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        Dim itemsSource = TryCast(GlobalIORules.ItemsSource, System.Collections.IEnumerable)
        If itemsSource IsNot Nothing Then
            For Each item In itemsSource
                ' ContainerFromItem yields Nothing for rows not yet generated, so only existing
                ' rows are refreshed.
                Dim row = TryCast(GlobalIORules.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub
End Class
