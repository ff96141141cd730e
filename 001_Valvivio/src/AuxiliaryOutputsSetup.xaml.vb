' After the grid loads, each generated row's IsEnabled binding is read again so rows reflect the
' current user's permissions.
Imports Telerik.Windows.Controls

Public Class AuxiliaryOutputsSetup

    Private Sub AuxiliaryOutputsSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        Dim items As IEnumerable = TryCast(AuxiliaryOutputsSetupGrid.ItemsSource, IEnumerable)
        If items IsNot Nothing Then
            For Each item As Object In items
                ' Items with no generated row container give Nothing and are skipped.
                Dim row As GridView.GridViewRow = TryCast(AuxiliaryOutputsSetupGrid.ItemContainerGenerator.ContainerFromItem(item), GridView.GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(System.Windows.UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

    End Sub
End Class
