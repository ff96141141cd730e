' Code-behind for a WPF view that shows online transactions in a grid bound to an
' OnlineTransactionsViewModel. Whenever DataContext changes it moves its PropertyChanged
' subscription to the new view model. When Transactions changes, it pauses the list's refresh,
' refreshes the grid on the dispatcher and resumes the refresh afterwards. Column order comes from
' the view model when the grid loads and is then bound two-way, and user sorting always keeps
' PriorityNumber as the first key. A multi-value converter shifts a date by the gap between a
' given time zone's offset and the local one.
Imports System.ComponentModel
Imports System.DirectoryServices.AccountManagement
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Data
Imports Telerik.Windows.Controls

Partial Public Class OnlineTransactionsContent
    Implements IDisposable

    ''' <summary>
    ''' Set at the end of Dispose, so later Dispose calls skip disposing the view model again.
    ''' </summary>
    Private disposedValue As Boolean

    Private Sub Clear_Click(sender As Object, e As RoutedEventArgs) Handles Clear.Click
        If CType(DataContext, OnlineTransactionsViewModel).Transactions IsNot Nothing Then
            ' Empties the underlying TransactionList rather than the view, so the view reflects
            ' the change; the cast requires that source to be a TransactionList.
            CType(CType(DataContext, OnlineTransactionsViewModel).Transactions.SourceCollection, TransactionList).Clear()
        End If
    End Sub

    Private Sub OnlineTransactionsContent_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' The thread principal is converted implicitly to ValvivioPrincipal, and its People list
        ' is refreshed with False once the control is initialized.
        Dim principal As ValvivioPrincipal = System.Threading.Thread.CurrentPrincipal
        If principal.People IsNot Nothing Then
            principal.People.Refresh(False)
        End If
    End Sub

    Private Sub PhotoControls_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' The sender is late-bound and must expose a Source property; each click toggles the
        ' popup, so a second click on a photo closes it.
        FullSizeImage.Source = sender.Source
        FullSizeImagePopup.IsOpen = Not FullSizeImagePopup.IsOpen
    End Sub

    Private Sub ShowPhotosCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles ShowPhotosCheckBox.Checked
        PhotoColumn.Visibility = Visibility.Visible
    End Sub

    Private Sub ShowPhotosCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles ShowPhotosCheckBox.Unchecked
        PhotoColumn.Visibility = Visibility.Collapsed
    End Sub

    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Detaching from the old view model and attaching to the new one keeps only the current
        ' view model driving grid refreshes and column visibility.
        If e.OldValue IsNot Nothing AndAlso TypeOf e.OldValue Is OnlineTransactionsViewModel Then
            RemoveHandler CType(e.OldValue, OnlineTransactionsViewModel).PropertyChanged, AddressOf OnlineTransactionsViewModel_PropertyChanged
        End If
        If e.NewValue IsNot Nothing AndAlso TypeOf e.NewValue Is OnlineTransactionsViewModel Then
            AddHandler CType(e.NewValue, OnlineTransactionsViewModel).PropertyChanged, AddressOf OnlineTransactionsViewModel_PropertyChanged
        End If
    End Sub

    Private Sub OnlineTransactionsViewModel_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Transactions"
                ' TryCast leaves trans as Nothing when the source is some other collection, and
                ' the pause and resume steps are then skipped.
                Dim trans As TransactionList = TryCast(CType(DataContext, OnlineTransactionsViewModel).Transactions.SourceCollection, TransactionList)
                If trans IsNot Nothing Then
                    trans.PauseRefresh()
                End If
                ' The grid refresh is queued at Normal priority and the resume at Loaded, which is
                ' lower, so refresh resumes only after the grid has redrawn. Only the first
                ' selected cell is kept, and it is re-added after clearing.
                Dispatcher.BeginInvoke(Sub()
                                           TransactionGridView.Items.Refresh()
                                           If TransactionGridView.SelectedCells.Count > 0 Then
                                               Dim li As DataGridCellInfo = TransactionGridView.SelectedCells(0)
                                               TransactionGridView.SelectedCells.Clear()
                                               TransactionGridView.SelectedCells.Add(li)
                                           End If
                                       End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                If trans IsNot Nothing Then
                    Dispatcher.BeginInvoke(Sub() trans.ResumeRefresh(), System.Windows.Threading.DispatcherPriority.Loaded)
                End If
            Case "SelectedSite"
                ' A selected Site makes the site column redundant, so it is collapsed; Nothing or
                ' any other selection shows it.
                If TypeOf TryCast(DataContext, OnlineTransactionsViewModel).SelectedSite Is Site Then
                    SiteColumn.Visibility = Visibility.Collapsed
                Else
                    SiteColumn.Visibility = Visibility.Visible
                End If
        End Select
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Clearing DataContext raises DataContextChanged, which detaches the
                ' PropertyChanged handler from the disposed view model.
                CType(Me.DataContext, OnlineTransactionsViewModel).Dispose()
                Me.DataContext = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Replaces the grid's sorting for every column except Photo, whose event is left unhandled.
    ''' First click on Date gives PriorityNumber ascending then Date ascending; the next click gives
    ''' Date descending.
    ''' </summary>
    Private Sub TransactionGridView_Sorting(sender As Object, e As DataGridSortingEventArgs)
        ' Starts as Ascending, the enum's default value, which is used when the column is not yet
        ' sorted.
        Dim direction As System.ComponentModel.ListSortDirection
        Dim grid As DataGrid = TryCast(sender, DataGrid)
        If grid IsNot Nothing AndAlso e.Column.SortMemberPath <> "Photo" Then
            Dim view As ICollectionView = CollectionViewSource.GetDefaultView(grid.ItemsSource)
            ' For a missing entry, FirstOrDefault returns a default SortDescription whose
            ' PropertyName is Nothing, which the next check detects.
            Dim currentSort As SortDescription = view.SortDescriptions.FirstOrDefault(Function(sd) sd.PropertyName = e.Column.SortMemberPath)
            If currentSort.PropertyName IsNot Nothing Then
                Select Case currentSort.Direction
                    Case ListSortDirection.Ascending
                        direction = ListSortDirection.Descending
                    Case ListSortDirection.Descending
                        direction = ListSortDirection.Ascending
                End Select
            End If
            ' Clearing drops any earlier sort on other columns, so only one user-chosen column
            ' sorts under PriorityNumber at a time.
            view.SortDescriptions.Clear()
            view.SortDescriptions.Add(New SortDescription("PriorityNumber", ListSortDirection.Ascending))
            view.SortDescriptions.Add(New SortDescription(e.Column.SortMemberPath, direction))
            ' Sets the header's sort arrow, since e.Handled stops the grid from doing it.
            e.Column.SortDirection = direction
            e.Handled = True
        End If
    End Sub

    Private Sub TransactionGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles TransactionGridView.Loaded
        ' Saved column positions are copied into the grid first; the two-way bindings below then
        ' write any later column drags back to the view model.
        Dim o As OnlineTransactionsViewModel = TryCast(Me.DataContext, OnlineTransactionsViewModel)
        If o IsNot Nothing Then
            Me.PhotoColumn.DisplayIndex = o.PhotoDisplayIndex
            Me.DeviceColumn.DisplayIndex = o.DeviceDisplayIndex
            Me.CredentialColumn.DisplayIndex = o.CredentialDisplayIndex
            Me.PersonColumn.DisplayIndex = o.PersonDisplayIndex
            Me.TypeColumn.DisplayIndex = o.TypeDisplayIndex
            Me.DateColumn.DisplayIndex = o.DateDisplayIndex
            Me.PanelColumn.DisplayIndex = o.PanelDisplayIndex
            Me.SiteColumn.DisplayIndex = o.SiteDisplayIndex
        End If
        BindingOperations.SetBinding(Me.PhotoColumn, DataGridColumn.DisplayIndexProperty, New Binding("PhotoDisplayIndex") With {.Source = TransactionGridView.DataContext, .Mode = BindingMode.TwoWay})
        BindingOperations.SetBinding(Me.DeviceColumn, DataGridColumn.DisplayIndexProperty, New Binding("DeviceDisplayIndex") With {.Source = TransactionGridView.DataContext, .Mode = BindingMode.TwoWay})
        BindingOperations.SetBinding(Me.CredentialColumn, DataGridColumn.DisplayIndexProperty, New Binding("CredentialDisplayIndex") With {.Source = TransactionGridView.DataContext, .Mode = BindingMode.TwoWay})
        BindingOperations.SetBinding(Me.PersonColumn, DataGridColumn.DisplayIndexProperty, New Binding("PersonDisplayIndex") With {.Source = TransactionGridView.DataContext, .Mode = BindingMode.TwoWay})
        BindingOperations.SetBinding(Me.TypeColumn, DataGridColumn.DisplayIndexProperty, New Binding("TypeDisplayIndex") With {.Source = TransactionGridView.DataContext, .Mode = BindingMode.TwoWay})
        BindingOperations.SetBinding(Me.DateColumn, DataGridColumn.DisplayIndexProperty, New Binding("DateDisplayIndex") With {.Source = TransactionGridView.DataContext, .Mode = BindingMode.TwoWay})
        BindingOperations.SetBinding(Me.PanelColumn, DataGridColumn.DisplayIndexProperty, New Binding("PanelDisplayIndex") With {.Source = TransactionGridView.DataContext, .Mode = BindingMode.TwoWay})
        BindingOperations.SetBinding(Me.SiteColumn, DataGridColumn.DisplayIndexProperty, New Binding("SiteDisplayIndex") With {.Source = TransactionGridView.DataContext, .Mode = BindingMode.TwoWay})
    End Sub

End Class

''' <summary>
''' Expects the time zone in values(0) and the date in values(1), and returns Nothing when either is
''' missing or unset.
''' </summary>
Public Class DateTimeConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values(1) Is Nothing OrElse values(1) Is DependencyProperty.UnsetValue OrElse values(0) Is Nothing OrElse values(0) Is DependencyProperty.UnsetValue Then Return Nothing
        Dim tz As TimeZoneInfo = TryCast(values(0), TimeZoneInfo)
        Dim localDate As Date = values(1)
        ' The offset gap is taken at the current instant, not at the date's own. With local +1h
        ' and zone −5h, 12:00 becomes 06:00, formatted by ToString rather than with the culture
        ' argument.
        Return localDate.Add(tz.GetUtcOffset(Date.UtcNow) - TimeZoneInfo.Local.GetUtcOffset(Date.UtcNow)).ToString()
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' One-way only: converting back always throws.
        Throw New NotImplementedException
    End Function

End Class
