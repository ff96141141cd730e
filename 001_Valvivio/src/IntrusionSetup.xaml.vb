''' <summary>
''' Re-evaluates permission-driven bindings when the intrusion setup view loads. The Visibility
''' binding of each of the four tabs (info, zones, partitions, users) is updated. For the zones,
''' partitions and users grids, the IsEnabled binding of every realized row is re-read. This runs in
''' Loaded, when the tab and row containers exist to be updated.
''' </summary>
Public Class IntrusionSetup
    Private Sub IntrusionSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' GetBindingExpression returns Nothing when the property has no binding, so each tab is
        ' checked before UpdateTarget is called.
        If ICUInfoTab.GetBindingExpression(Me.VisibilityProperty) IsNot Nothing Then ICUInfoTab.GetBindingExpression(Me.VisibilityProperty).UpdateTarget()

        If ICUZonesTab.GetBindingExpression(Me.VisibilityProperty) IsNot Nothing Then ICUZonesTab.GetBindingExpression(Me.VisibilityProperty).UpdateTarget()
        Dim zoneItems As IEnumerable = TryCast(ICUZonesGrid.ItemsSource, IEnumerable)
        If zoneItems IsNot Nothing Then
            For Each item As Object In zoneItems
                ' ContainerFromItem gives Nothing for items whose rows are not realized, such as
                ' ones scrolled out of view under virtualization, so those items are skipped.
                Dim row As Telerik.Windows.Controls.GridView.GridViewRow = TryCast(ICUZonesGrid.ItemContainerGenerator.ContainerFromItem(item),  _
                    Telerik.Windows.Controls.GridView.GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(Me.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        If ICUPartitionsTab.GetBindingExpression(Me.VisibilityProperty) IsNot Nothing Then ICUPartitionsTab.GetBindingExpression(Me.VisibilityProperty).UpdateTarget()
        Dim partitionItems As IEnumerable = TryCast(ICUPartitionsGrid.ItemsSource, IEnumerable)
        If partitionItems IsNot Nothing Then
            For Each item As Object In partitionItems
                Dim row As Telerik.Windows.Controls.GridView.GridViewRow = TryCast(ICUPartitionsGrid.ItemContainerGenerator.ContainerFromItem(item),  _
                    Telerik.Windows.Controls.GridView.GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(Me.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        If ICUUsersTab.GetBindingExpression(Me.VisibilityProperty) IsNot Nothing Then ICUUsersTab.GetBindingExpression(Me.VisibilityProperty).UpdateTarget()
        Dim userItems As IEnumerable = TryCast(ICUUsersGrid.ItemsSource, IEnumerable)
        If userItems IsNot Nothing Then
            For Each item As Object In userItems
                Dim row As Telerik.Windows.Controls.GridView.GridViewRow = TryCast(ICUUsersGrid.ItemContainerGenerator.ContainerFromItem(item),  _
                    Telerik.Windows.Controls.GridView.GridViewRow)
                If row IsNot Nothing Then
                    ' User rows are also checked for a missing IsEnabled binding, so a user row
                    ' without one is skipped.
                    If row.GetBindingExpression(Me.IsEnabledProperty) IsNot Nothing Then row.GetBindingExpression(Me.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub
End Class
