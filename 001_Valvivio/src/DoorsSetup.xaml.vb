Imports Telerik.Windows.Controls

''' <summary>
''' The doors of one ACU with their readers and the panel's anti-passback settings, shown in the
''' hardware setup's Doors tab.
''' </summary>
Public Class DoorsSetup

    Private Sub DoorsSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        Dim items As IEnumerable = TryCast(DoorReaderAssignmentGrid.ItemsSource, IEnumerable)
        If items IsNot Nothing Then
            For Each item As Object In items
                ' Only rows that currently have a generated container are refreshed.
                Dim row As GridView.GridViewRow = TryCast(DoorReaderAssignmentGrid.ItemContainerGenerator.ContainerFromItem(item), GridView.GridViewRow)
                If row IsNot Nothing Then
                    Dim binding = row.GetBindingExpression(System.Windows.UIElement.IsEnabledProperty)
                    If binding IsNot Nothing Then binding.UpdateTarget()
                End If
            Next
        End If
    End Sub
End Class
