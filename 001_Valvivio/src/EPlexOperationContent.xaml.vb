' Code-behind for a user control whose DataGrid lists operations from an EPlexOperationViewModel
' set as its DataContext. A ten-second timer asks that view model to reload its operations, and it
' runs only between the grid's Loaded and Unloaded events. When the DataContext changes, the
' control moves its PropertyChanged handler to the new view model, and that handler hides the
' gateway or door column once a single gateway or door is selected. The grid's header sorting is
' replaced with a single-column toggle. A routed command deletes operations, and its handler turns
' failures into localized message boxes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Telerik.Windows.Data

Partial Public Class EPlexOperationContent : Inherits UserControl
    ''' <summary>
    ''' Shared, so every instance of the control and its bindings use the same command object.
    ''' </summary>
    Public Shared DeleteOperationsCommand As RoutedCommand = New RoutedCommand

    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' Created on first access, and the getter starts the timer at that point. Reading it in
    ''' Unloaded before any Loaded would create it, start it, and then stop it straight away.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshOperations
                _refreshTimer.Interval = New TimeSpan(0, 0, 10)
                _refreshTimer.Start()
            End If

            Return _refreshTimer
        End Get
    End Property

    Private Sub RefreshOperations(sender As Object, e As System.EventArgs)
        ' Ticks that arrive while the DataContext is not an EPlexOperationViewModel do nothing.
        Dim vm = TryCast(Me.DataContext, EPlexOperationViewModel)
        If vm IsNot Nothing Then vm.RefreshOperations()
    End Sub

    Private Sub OperationGridView_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OperationGridView.Loaded
        ' Loaded can fire again when the grid is put back into the visual tree, so polling starts
        ' again after an earlier Unloaded stopped it.
        RefreshTimer.Start()
    End Sub

    Private Sub OperationGridView_Unloaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles OperationGridView.Unloaded
        RefreshTimer.Stop()
    End Sub

    ''' <summary>
    ''' The old view model is unsubscribed first. Without that step it would keep calling this
    ''' control, and keep it alive, after a new DataContext replaces it.
    ''' </summary>
    Private Sub EPlexOperationContent_DataContextChanged(sender As System.Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If e.OldValue IsNot Nothing AndAlso TypeOf e.OldValue Is EPlexOperationViewModel Then
            RemoveHandler CType(e.OldValue, EPlexOperationViewModel).PropertyChanged, AddressOf EPlexOperationViewModel_PropertyChanged
        End If
        If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is EPlexOperationViewModel Then
            AddHandler CType(e.NewValue, EPlexOperationViewModel).PropertyChanged, AddressOf EPlexOperationViewModel_PropertyChanged
        End If

    End Sub

    Private Sub EPlexOperationViewModel_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Operations" Then
            Me.Dispatcher.BeginInvoke(Sub()
                                      End Sub, DispatcherPriority.Normal)
        ElseIf e.PropertyName = "SelectedGateway" Then
            ' A selected Gateway makes the gateway column redundant, so it is collapsed. Nothing
            ' or any other type shows the column again. The door branch below follows the same
            ' rule.
            If TypeOf TryCast(Me.DataContext, EPlexOperationViewModel).SelectedGateway Is Gateway Then
                GatewayColumn.Visibility = Windows.Visibility.Collapsed
            Else
                GatewayColumn.Visibility = Windows.Visibility.Visible
            End If
        ElseIf e.PropertyName = "SelectedEPlexDoor" Then
            If TypeOf TryCast(Me.DataContext, EPlexOperationViewModel).SelectedEPlexDoor Is EPlexDoor Then
                EPlexDoorColumn.Visibility = Windows.Visibility.Collapsed
            Else
                EPlexDoorColumn.Visibility = Windows.Visibility.Visible
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only the clicked column is sorted, and a second click on it flips the direction. Setting
    ''' Handled stops the grid's own sorting. Before a gateway is chosen the grid has no
    ''' operations (ItemsSource is Nothing) and the grid's own sorting is left to run.
    ''' </summary>
    Private Sub OperationGridView_Sorting(sender As System.Object, e As System.Windows.Controls.DataGridSortingEventArgs)
        Dim dataGrid = TryCast(sender, DataGrid)
        If dataGrid IsNot Nothing AndAlso dataGrid.ItemsSource IsNot Nothing Then

            ' Left at its default of Ascending unless a current sort is found for this column, so
            ' the first click on any column sorts it ascending.
            Dim direction As System.ComponentModel.ListSortDirection

            ' Get collection view
            Dim collectionView As System.ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(dataGrid.ItemsSource)

            ' Get sort description
            Dim sortDescription As SortDescription = collectionView.SortDescriptions.FirstOrDefault(Function(sd) sd.PropertyName = e.Column.SortMemberPath)

            ' SortDescription is a structure, so FirstOrDefault returns an empty value with
            ' PropertyName Nothing when this column is not sorted.
            If sortDescription.PropertyName IsNot Nothing Then
                ' For example, clicking Name three times gives Ascending, then Descending, then
                ' Ascending. Clicking another column afterwards drops the Name sort and starts the
                ' new column at Ascending.
                Select Case sortDescription.Direction
                    Case System.ComponentModel.ListSortDirection.Ascending
                        direction = System.ComponentModel.ListSortDirection.Descending
                    Case System.ComponentModel.ListSortDirection.Descending
                        direction = System.ComponentModel.ListSortDirection.Ascending
                End Select
            End If

            ' Clear current sort descriptions
            collectionView.SortDescriptions.Clear()

            ' Add the new sort description
            collectionView.SortDescriptions.Add(New SortDescription(e.Column.SortMemberPath, direction))

            ' Apply sort
            e.Column.SortDirection = direction

            ' Indicate that the sort is complete
            e.Handled = True
        End If
    End Sub

    Private Sub IsMasterCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Only a current thread principal in the "Master" role can run the command, and for anyone
        ' else it is disabled.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("Master") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DeleteOperationsCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' The view model comes from the command sender's DataContext, not from this control's
            ' DataContext.
            Dim vm = TryCast(sender.datacontext, EPlexOperationViewModel)
            If vm IsNot Nothing Then
                ' A selected door narrows the delete to that door's operations. Otherwise the view
                ' model's own DeleteOperations is used.
                Dim selectedEPlexDoor = TryCast(vm.SelectedEPlexDoor, EPlexDoor)
                If selectedEPlexDoor IsNot Nothing Then
                    selectedEPlexDoor.DeleteOperations()
                Else
                    vm.DeleteOperations()
                End If
            End If

        Catch ex As Security.SecurityException
            ' A permission failure shows the localized "NoPermission" text, formatted with the
            ' section name, which is also the title. Any other exception shows a generic failure
            ' message. Neither case rethrows.
            Dim section As String = CType(ResourceTools.LocalizationExtension.GetResource("DeleteOperations", Nothing), String)
            Dim message As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), section)
            MessageBox.Show(message, section, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("FailedToDeleteOperations", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DeleteOperations", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
