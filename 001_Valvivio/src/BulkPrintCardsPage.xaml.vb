' Lets the user find credentials, build an ordered print list from them, and hand that list to the
' page's card print preview view model for printing. Edits to the page's search criteria resource
' restart a 400 ms one-shot timer. When it fires, the search runs on the UI thread and stores its
' DataTable in FoundCredentials, and the grid's view filter then shows only pool items whose ID is
' in that table. The add, remove and move handlers shift the same CredentialVM objects between the
' pool and the print list and keep OrderNumber equal to each item's 1-based position. BulkPrint
' rebuilds a table from the print list for the print call.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Partial Public Class BulkPrintCardsPage
    Implements INotifyPropertyChanged

    Private stylesDictionary As New ResourceDictionary()
    ''' <summary>
    ''' Search pool shown in the left grid; items leave it when added to the print list and come
    ''' back when removed, so one VM is never in both collections.
    ''' </summary>
    Private _credentials As ObjectModel.ObservableCollection(Of CredentialVM)
    ''' <summary>
    ''' Print list in print order; each item's OrderNumber matches its index plus one.
    ''' </summary>
    Private _selectedCredentials As ObjectModel.ObservableCollection(Of CredentialVM)

    ''' <summary>
    ''' Result of the latest search. While it is Nothing the filter hides every pool item and
    ''' BulkPrint refuses to print; its schema is also the template for the printed table.
    ''' </summary>
    Private FoundCredentials As DataTable
    ''' <summary>
    ''' Set when "No Site" is chosen; the next search adds result rows missing from the pool as new
    ''' VMs, then clears the flag.
    ''' </summary>
    Private _noSiteCardsVMsLoadRequired As Boolean
    Private _view As ListCollectionView

    ''' <summary>
    ''' Lazily builds the pool. GetDefaultView returns the same view that LoadCredentialVMs stored
    ''' in _view, so Refresh on this re-runs CredentialFilter.
    ''' </summary>
    Public ReadOnly Property CredentialVMs As ICollectionView
        Get
            If _credentials Is Nothing Then
                LoadCredentialVMs()
            End If
            Return CollectionViewSource.GetDefaultView(_credentials)
        End Get
    End Property

    ''' <summary>
    ''' Reading this also triggers a pool load if the list was never created, e.g. when the
    ''' constructor returned early.
    ''' </summary>
    Public ReadOnly Property SelectedCredentialVMs As ObjectModel.ObservableCollection(Of CredentialVM)
        Get
            If _selectedCredentials Is Nothing Then
                LoadCredentialVMs()
            End If
            Return _selectedCredentials
        End Get
    End Property

    Private _updateSearchList As Commands.RelayCommand

    ''' <summary>
    ''' Enter in a criteria box searches at once rather than after the pause in typing.
    ''' </summary>
    Public ReadOnly Property UpdateSearchList As Commands.RelayCommand
        Get
            If _updateSearchList Is Nothing Then
                _updateSearchList = New Commands.RelayCommand(Sub(parameter) SearchCredentials())
            End If
            Return _updateSearchList
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the pool from scratch. The old filter is detached first so the discarded view no
    ''' longer calls CredentialFilter.
    ''' </summary>
    Private Sub LoadCredentialVMs()
        If _credentials IsNot Nothing Then
            _credentials.Clear()
            _credentials = Nothing
        End If

        If _view IsNot Nothing Then
            _view.Filter = Nothing
            _view = Nothing
        End If

        ' A fresh criteria object, not the page's resource, so user filters never narrow the pool;
        ' the pool holds every valid credential and the user's search only decides which of them
        ' are visible.
        Dim searchCriteria = New CredentialSearchCriteria
        searchCriteria.ReturnType = CredentialSearchCriteria.CredentialReturnType.DataTable
        searchCriteria.AnyActiveType = Enums.ActiveType.Valid
        Dim dt As DataTable = searchCriteria.Search()
        Dim data = (From c In dt.Rows Select New CredentialVM(c))
        _credentials = New ObjectModel.ObservableCollection(Of CredentialVM)(data)
        _view = CollectionViewSource.GetDefaultView(_credentials)
        _view.Filter = New Predicate(Of Object)(AddressOf CredentialFilter)

        ' Items re-added at the end of the collection still display in card number order because
        ' of this sort.
        _view.SortDescriptions.Add(New SortDescription("CardNumber", ListSortDirection.Ascending))

        ' The existing print list object is kept so grids bound to it stay attached.
        If _selectedCredentials Is Nothing Then
            _selectedCredentials = New ObjectModel.ObservableCollection(Of CredentialVM)
        End If

        ' Bound grids re-read CredentialVMs and pick up the new view.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CredentialVMs"))
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Setup the search
        Dim searchCriteria As CredentialSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), CredentialSearchCriteria)
        ' Without the resource nothing is wired and _selectedCredentials stays Nothing until a
        ' getter loads it.
        If searchCriteria Is Nothing Then Return
        searchCriteria.ReturnType = CredentialSearchCriteria.CredentialReturnType.DataTable
        ' The user search covers both active types while the pool holds only valid ones, so found
        ' rows absent from the pool stay hidden unless the no-site merge adds them.
        searchCriteria.AnyActiveType = Enums.ActiveType.Both
        AddHandler searchCriteria.PropertyChanged, AddressOf FilterPropertyChanged
        _selectedCredentials = New ObjectModel.ObservableCollection(Of CredentialVM)
    End Sub

    ''' <summary>
    ''' Each visit starts clean: filters and print options reset, print list emptied, pool reloaded.
    ''' </summary>
    Private Sub BulkPrintCardsPage_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ClearFilters()
        ClearPrintOptions(True)
        If _selectedCredentials IsNot Nothing Then _selectedCredentials.Clear()
        _noSiteCardsVMsLoadRequired = False
        LoadCredentialVMs()
    End Sub

    Private Sub SiteFilterComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim searchCriteria As CredentialSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), CredentialSearchCriteria)
        If searchCriteria Is Nothing Then Return

        'If No Site is selected
        If SiteFilterComboBox.SelectedIndex = 1 Then
            searchCriteria.WorkingSite = Nothing
            searchCriteria.SiteIDs = Nothing
            searchCriteria.NoSite = True
            _noSiteCardsVMsLoadRequired = True
        Else
            searchCriteria.NoSite = False
            _noSiteCardsVMsLoadRequired = False
        End If

    End Sub

    Private Sub ActiveFilterComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        Dim searchCriteria As CredentialSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), CredentialSearchCriteria)
        If searchCriteria Is Nothing Then Return

        ' The earlier merge cleared the flag, so changing the active type under "No Site" arms it
        ' again for the next search.
        If searchCriteria.NoSite = True Then
            _noSiteCardsVMsLoadRequired = True
        End If

    End Sub

    ''' <summary>
    ''' Moves the chosen rows of the search list to the end of the print list, numbering them on from
    ''' the last order number. Example: adding one card to a list of 2 gives it order number 3.
    ''' </summary>
    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs)
        ' Both grids postpone view updates until these Using blocks end, so they refresh once
        ' instead of once per moved item.
        Using grid = CredentialsGridView.DeferRefresh()
            Using selectedGrid = SelectedCredentialsGridView.DeferRefresh()
                ' ToList takes a snapshot, because removing items from the pool changes the grid's
                ' SelectedItems during the loop.
                For Each item As CredentialVM In CredentialsGridView.SelectedItems.ToList
                    If Not _selectedCredentials.Contains(item) Then
                        _selectedCredentials.Add(item)
                        item.OrderNumber = _selectedCredentials.Count
                    End If
                    ' Removed even when already listed, so the item cannot stay visible in both
                    ' grids.
                    _credentials.Remove(item)
                Next
            End Using
        End Using
    End Sub

    Private Sub RemoveButton_Click(sender As Object, e As RoutedEventArgs)
        Using grid = CredentialsGridView.DeferRefresh()
            Using selectedGrid = SelectedCredentialsGridView.DeferRefresh()
                For Each item In SelectedCredentialsGridView.SelectedItems.ToList
                    If Not _credentials.Contains(item) Then
                        _credentials.Add(item)
                    End If
                    _selectedCredentials.Remove(item)
                Next
                ' Renumbers the remaining items 1..n. Example: removing the second of four items
                ' gives the other three 1, 2, 3.
                For idx As Integer = 0 To _selectedCredentials.Count - 1
                    _selectedCredentials.Item(idx).OrderNumber = idx + 1
                Next
            End Using
        End Using
    End Sub

    Private Sub SearchCredentials()
        ' May be reached through the command or the timer before the grid exists.
        If CredentialsGridView Is Nothing Then Return

        ' The Using restores the cursor on every exit, including the early return below.
        Using _waitCursor = New WaitCursor
            Dim searchCriteria As CredentialSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), CredentialSearchCriteria)
            If searchCriteria Is Nothing Then Return
            Dim dt As DataTable = searchCriteria.Search()

            If _noSiteCardsVMsLoadRequired Then
                Dim collectionVMs = (From c In dt.Rows Select New CredentialVM(c)).ToList()
                For Each vm In collectionVMs
                    ' Matched by CredentialID because the search creates new VM objects that are
                    ' never reference-equal to pool items.
                    Dim otherVM = (From sites In _credentials Where sites.CredentialID = vm.CredentialID).FirstOrDefault()
                    If otherVM Is Nothing Then
                        _credentials.Add(vm)
                    End If
                Next
                _noSiteCardsVMsLoadRequired = False
            End If

            ' Set after the merge so the Refresh filter sees both the new rows and the merged VMs.
            FoundCredentials = dt
            CredentialVMs.Refresh()
        End Using

    End Sub

    Protected WithEvents waitTimer As Timers.Timer
    ''' <summary>
    ''' Debounce: the first edit creates a one-shot 400 ms timer and each later edit restarts it, so
    ''' the search runs 400 ms after the last edit. Example: edits at 0 and 300 ms give one search
    ''' at 700 ms.
    ''' </summary>
    Private Sub FilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If waitTimer Is Nothing Then
            waitTimer = New Timers.Timer(400)
            AddHandler waitTimer.Elapsed, AddressOf WaitTimerElapsed
            ' Settings applied between BeginInit and EndInit take effect together, so the timer
            ' starts only once it is one-shot.
            waitTimer.BeginInit()
            waitTimer.AutoReset = False   'Timer executes once and then Disabled.
            waitTimer.Enabled = True
            waitTimer.EndInit()
        Else
            waitTimer.Stop()
            waitTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Timers.Timer raises Elapsed on a thread-pool thread, so the timer cleanup and the search
    ''' are marshalled to the UI thread. The timer is disposed and cleared so the next edit builds a fresh one.
    ''' </summary>
    Private Sub WaitTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        Me.Dispatcher.BeginInvoke(Sub()
                                      ' A callback queued after the timer was already cleared does
                                      ' nothing, so each timer yields at most one search.
                                      If waitTimer IsNot Nothing Then
                                          waitTimer.Stop()
                                          RemoveHandler waitTimer.Elapsed, New System.Timers.ElapsedEventHandler(AddressOf WaitTimerElapsed)
                                          waitTimer.Close()
                                          waitTimer.Dispose()
                                          waitTimer = Nothing
                                          SearchCredentials()
                                      End If
                                  End Sub)
    End Sub

    ''' <summary>
    ''' View filter for the pool: an item is visible only if its ID is a primary key in the latest
    ''' search table. DataRowCollection.Find looks up by primary key, so this depends on the search
    ''' result being keyed on the credential ID.
    ''' </summary>
    Private Function CredentialFilter(sender As Object) As Boolean
        Dim credentialVM = TryCast(sender, CredentialVM)
        If credentialVM Is Nothing Then Return False

        If FoundCredentials IsNot Nothing AndAlso FoundCredentials.Rows.Find(credentialVM.CredentialID) IsNot Nothing Then
            Return True
        End If

        ' Hiding an item also deselects it, and the IsSelected setter then resets its OrderNumber
        ' to 0.
        If credentialVM.IsSelected Then
            credentialVM.IsSelected = False
        End If

        Return False
    End Function

    Private Sub ClearSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSearchButton.Click
        ClearFilters()
    End Sub

    Private Sub ClearFilters()
        SiteFilterComboBox.SelectedIndex = 0
        Dim searchCriteria As CredentialSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), CredentialSearchCriteria)
        If searchCriteria Is Nothing Then Return
        ' ReturnType and AnyActiveType are set again after the clear so later searches still
        ' return a DataTable covering both active types.
        searchCriteria.ClearSearchCriteria()
        searchCriteria.ReturnType = CredentialSearchCriteria.CredentialReturnType.DataTable
        searchCriteria.AnyActiveType = Enums.ActiveType.Both
    End Sub

    ''' <summary>
    ''' Resets template, site and batch options on the shared preview view model. Templates are
    ''' reloaded only when true, as in the Loaded handler; the Clear button keeps the loaded
    ''' template list.
    ''' </summary>
    Private Sub ClearPrintOptions(reloadTemplates As Boolean)
        Dim vm = CType(Me.FindResource("CardPrintPreviewViewModel"),  _
                               CardPrintPreviewViewModel)

        vm.ResetCardTemplateSize()
        If reloadTemplates Then vm.ReloadTemplateOptions()

        vm.SelectedCardTemplate = Nothing
        vm.SelectedCardBackTemplate = Nothing
        vm.SelectedSite = Nothing
        vm.SelectedBackSite = Nothing
        vm.BatchSize = 1
    End Sub

    Private Sub CredentialsGridView_Sorting(sender As Object, e As Telerik.Windows.Controls.GridViewSortingEventArgs)
        If CredentialVMs Is Nothing Then
            e.Cancel = True
            Return
        End If

        ' Keeps the grid from ending up unsorted. When a column's sort would be cleared and the
        ' other column is also unsorted, the new state is forced to Ascending. Columns(1) is taken
        ' as the other column when the credential column is sorted, and Columns(0) otherwise.
        If e.NewSortingState = Telerik.Windows.Controls.SortingState.None Then
            If String.Compare(e.Column.Name, "CredentialColumn", True) = 0 Then
                If CredentialsGridView.Columns(1).SortingState = Telerik.Windows.Controls.SortingState.None Then
                    e.NewSortingState = Telerik.Windows.Controls.SortingState.Ascending
                End If
            Else ' We sorting PersonColumn
                If CredentialsGridView.Columns(0).SortingState = Telerik.Windows.Controls.SortingState.None Then
                    e.NewSortingState = Telerik.Windows.Controls.SortingState.Ascending
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Event when the user clicks a button to move an item up one
    ''' element in the list. 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MoveElementUp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim vm = TryCast(DirectCast(sender, Button).DataContext, CredentialVM)
        If Not vm Is Nothing Then
            'finde the index of the selected item
            Dim idx = _selectedCredentials.IndexOf(vm)
            ' Index 0 cannot move up, and IndexOf returns -1 for an item not in the list, which
            ' this check also rejects.
            If idx > 0 Then ' validate we can move up the item in the order
                ' move it up one place
                _selectedCredentials.Remove(vm)
                _selectedCredentials.Insert(idx - 1, vm)
                ' Renumbers from the item's new position to the end. Example: moving index 2 of 3
                ' up puts it at index 1, and indices 1 and 2 get OrderNumber 2 and 3.
                For idx = idx - 1 To SelectedCredentialVMs.Count - 1
                    Dim item = SelectedCredentialVMs.Item(idx)
                    item.OrderNumber = idx + 1
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Event when the user clicks a button to move an item down one
    ''' element in the list.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MoveElementDown_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim vm = TryCast(DirectCast(sender, Button).DataContext, CredentialVM)
        If Not vm Is Nothing Then
            'finde the index of the selected item
            Dim idx = _selectedCredentials.IndexOf(vm)
            If idx < _selectedCredentials.Count - 1 Then ' validate we can move down the item in the order
                ' move it down one place
                _selectedCredentials.Remove(vm)
                _selectedCredentials.Insert(idx + 1, vm)
                ' Starts at the old index, which now holds the displaced neighbour. Example:
                ' moving index 0 of 3 down gives indices 0, 1 and 2 OrderNumber 1, 2 and 3.
                For idx = idx To SelectedCredentialVMs.Count - 1
                    Dim item = SelectedCredentialVMs.Item(idx)
                    item.OrderNumber = idx + 1
                Next
            End If
        End If
    End Sub


    Private Sub PrintButton_Click(sender As Object, e As RoutedEventArgs) Handles PrintButton.Click
        Dim msg As String = ResourceTools.LocalizationExtension.GetResource("BulkUpdateQuestion", Nothing)
        Dim img As MessageBoxImage = MessageBoxImage.Exclamation
        Dim Updated As Boolean = False

        ' BulkPrint shows its own messages for expected failures; any exception is logged with its
        ' full text and stack trace and reported with the localized failure message.
        Try
            Updated = BulkPrint()
        Catch ex As Exception
            msg = ResourceTools.LocalizationExtension.GetResource("BulkPrintFailed", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Bulk Print Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            HelperFunctions.DisplayErrorMessage(msg, Title)
        End Try
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click
        ClearPrintOptions(False)
    End Sub

    ''' <summary>
    ''' Returns False after showing a message when no search has run or the print list is empty;
    ''' otherwise returns the view model's Print result.
    ''' </summary>
    Private Function BulkPrint() As Boolean

        Dim success = True
        If FoundCredentials Is Nothing OrElse SelectedCredentialVMs Is Nothing OrElse SelectedCredentialVMs.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectCredential", Nothing), _
                                                ResourceTools.LocalizationExtension.GetResource("Credential", Nothing))
            success = False
        Else
            ' Clone copies the search table's columns and constraints but no rows. Rows are added
            ' in print-list order, each with its OrderNumber.
            Dim cards = FoundCredentials.Clone()
            cards.Columns.Add("OrderNumber", GetType(Integer))
            For Each item In SelectedCredentialVMs
                Dim newRow As DataRow = cards.NewRow()
                ' These names must exist in the search table's schema; DataRow throws
                ' ArgumentException for an unknown column name.
                newRow("id") = item.CredentialID
                newRow("owner_ID") = item.OwnerID
                newRow("card_number") = item.CardNumber
                newRow("card_active") = item.IsActive
                newRow("card_type") = item.CredentialType
                newRow("owner_givenName") = item.OwernGivenName
                newRow("owner_surname") = item.OwnerSurname
                newRow("owner_middleName") = item.OwnerMiddleName
                newRow("OrderNumber") = item.OrderNumber
                cards.Rows.Add(newRow)
            Next

            Dim vm As CardPrintPreviewViewModel = CType(Me.FindResource("CardPrintPreviewViewModel"), _
                                                        CardPrintPreviewViewModel)
            If vm IsNot Nothing Then
                success = vm.Print(cards)
            Else
                HelperFunctions.DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectCredential", Nothing), _
                                                                                                   ResourceTools.LocalizationExtension.GetResource("Credential", Nothing))
                success = False
            End If
        End If

        Return success
    End Function

    ' An event for PropertyChanged 
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Wraps one search-result row. Only OrderNumber and IsSelected change after construction, and
    ''' they raise PropertyChanged for the grids.
    ''' </summary>
    Public Class CredentialVM
        Implements INotifyPropertyChanged

        Private _orderNumber As Integer
        Private _credentialID As Guid
        Private _credentialNumber As String
        Private _isActive As Boolean
        Private _credentialType As Enums.CredentialType
        Private _ownerID As Guid
        Private _ownerGivenName As String
        Private _ownerSurname As String
        Private _ownerMiddleName As String
        Private _isSelected As Boolean = False


        ''' <summary>
        ''' 0 means not placed in the print list; construction and deselection both reset it to 0.
        ''' </summary>
        Public Property OrderNumber As Integer
            Get
                Return _orderNumber
            End Get
            Set(value As Integer)
                _orderNumber = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OrderNumber"))
            End Set
        End Property

        Public ReadOnly Property CredentialID As Guid
            Get
                Return _credentialID
            End Get
        End Property

        Public ReadOnly Property CardNumber As String
            Get
                Return _credentialNumber
            End Get
        End Property

        Public ReadOnly Property IsActive As Boolean
            Get
                Return _isActive
            End Get
        End Property

        Public ReadOnly Property CredentialType As Enums.CredentialType
            Get
                Return _credentialType
            End Get
        End Property

        Public ReadOnly Property OwnerID As Guid
            Get
                Return _ownerID
            End Get
        End Property

        Public ReadOnly Property OwernGivenName As String
            Get
                Return _ownerGivenName
            End Get
        End Property

        Public ReadOnly Property OwnerSurname As String
            Get
                Return _ownerSurname
            End Get
        End Property

        Public ReadOnly Property OwnerMiddleName As String
            Get
                Return _ownerMiddleName
            End Get
        End Property

        ''' <summary>
        ''' Example: "Ann", "B", "Lee" gives "Ann B Lee", and with no middle name "Ann Lee". A
        ''' middle name left Nothing because the setting is off takes the shorter form.
        ''' </summary>
        Public ReadOnly Property OwnerName As String
            Get
                Dim fullName As String
                If Not String.IsNullOrEmpty(_ownerMiddleName) Then
                    fullName = String.Format("{0} {1} {2}", Me._ownerGivenName, Me._ownerMiddleName, Me._ownerSurname)
                Else
                    fullName = String.Format("{0} {1}", Me._ownerGivenName, Me._ownerSurname)
                End If
                Return fullName
            End Get
        End Property

        Public Sub New(ByVal row As DataRow)
            ' Throws when given Nothing, so callers must pass real rows.
            If row Is Nothing Then Throw New ArgumentException("Row cannot be nothing", "row")

            _orderNumber = 0
            ' These four columns are converted directly, so a DBNull in any of them fails the
            ' conversion; the owner fields fall back to Guid.Empty or an empty string instead.
            _credentialID = row.Item("id")
            _credentialNumber = row.Item("card_number")
            _isActive = row.Item("card_active")
            _credentialType = row.Item("card_type")
            _ownerID = If(Not IsDBNull(row.Item("owner_id")), row.Item("owner_id"), Guid.Empty)
            _ownerGivenName = If(Not IsDBNull(row.Item("owner_givenName")), row.Item("owner_givenName"), String.Empty)
            _ownerSurname = If(Not IsDBNull(row.Item("owner_surname")), row.Item("owner_surname"), String.Empty)
            ' With the setting off, the middle name column is never read and the field stays
            ' Nothing.
            If ApplicationSettings.AppSettings.MiddleNameEnabled Then
                _ownerMiddleName = If(Not IsDBNull(row.Item("owner_middleName")), row.Item("owner_middleName"), String.Empty)
            End If
        End Sub

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                _isSelected = value
                If Not IsSelected Then
                    ' Writes the backing field directly, so only the IsSelected change is
                    ' announced.
                    _OrderNumber = 0
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
            End Set
        End Property

        ' An event for PropertyChanged 
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    End Class

End Class
