' Refreshes the IsEnabled binding on each generated row of three Telerik grids: inputs, outputs
' and rules. This happens once the control has loaded. Each grid is handled the same way. Its
' ItemsSource is walked item by item, and the item's row container is looked up. The binding
' target is then re-read from its source, so rows pick up the current values without the items
' being rebound.
Imports System.Collections.ObjectModel
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls
Imports System.Windows

Public Class IOCBsSetup


    ''' <summary>
    ''' Loaded runs after the grids are in the visual tree. Only rows generated by then are
    ''' refreshed; later rows get fresh bindings when they are created.
    ''' </summary>
    Private Sub IOCBsSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles MyClass.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Ensures for items in the collection that are associated with different permission levels, or all have the same kind of permissions
    ''' the correct user permissions are applied
    ''' </summary>
    ''' <remarks>This is not the most efficient way but a rarely used function</remarks>
    Private Sub UpdatePermissionBindings()
        ' If ItemsSource is unset or not enumerable, TryCast yields Nothing and this grid is
        ' skipped.
        Dim enumerableCollection As IEnumerable = TryCast(IOCBInputsGrid.ItemsSource, IEnumerable)
        If enumerableCollection IsNot Nothing Then
            For Each item As Object In enumerableCollection

                ' ContainerFromItem returns Nothing for items with no generated row, such as
                ' virtualized rows off screen. Those items are passed over.
                Dim rowItem As GridViewRow = TryCast(IOCBInputsGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If rowItem IsNot Nothing Then
                    ' UpdateTarget pulls the source value into IsEnabled again. It leaves the
                    ' bound source unchanged.
                    rowItem.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        ' The same pass is done for the outputs grid.
        Dim enumerableCollectionOP As IEnumerable = TryCast(IOCBOutputsGrid.ItemsSource, IEnumerable)
        If enumerableCollectionOP IsNot Nothing Then
            For Each item As Object In enumerableCollectionOP

                Dim rowItem As GridViewRow = TryCast(IOCBOutputsGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If rowItem IsNot Nothing Then
                    rowItem.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        ' The same pass is done for the rules grid.
        Dim enumerableCollectionRules As IEnumerable = TryCast(IOCBRules.ItemsSource, IEnumerable)
        If enumerableCollectionRules IsNot Nothing Then
            For Each item As Object In enumerableCollectionRules

                Dim rowItem As GridViewRow = TryCast(IOCBRules.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If rowItem IsNot Nothing Then
                    rowItem.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub

End Class
