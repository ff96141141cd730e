' Shows a searchable grid of transactions and lets the user change their status. The constructor
' gathers every panel of the current principal's sites into SitePanels and fills the search lists.
' Choosing a site rebuilds the panel list from SitePanels. GetTransactions turns the selections
' into filter values for TransactionResponse.GetTransactions and binds the result to the grid,
' whose item count drives the count label. The status buttons and the double-click dialog change
' transactions; in "New" mode, completed ones then leave the grid.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class TransactionResponsePage

#Region "Declarations"
    ''' <summary>
    ''' Every panel of every site the principal holds, built once in the constructor so a site
    ''' change can pick its panels without walking the sites again.
    ''' </summary>
    Public Property SitePanels As List(Of Panel)
#End Region 'Declarations

#Region "Initialization"
    Public Sub New()
        InitializeComponent()

        Me.SitePanels = New List(Of Panel)
        ' Assumes the thread principal is a ValvivioPrincipal; any other principal makes this cast
        ' fail.
        For Each dcSite As Site In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
            For Each dcPanel In dcSite.Panels
                Me.SitePanels.Add(dcPanel)
            Next 'dcPanel
        Next 'dcSite

        ' The search lists. The site, device type and transaction type lists start with their
        ' "All" entry; the class list holds the classes alone.
        Dim allText As String = CStr(ResourceTools.LocalizationExtension.GetResource("All", Nothing))
        Dim sites As New List(Of Object) From {New AllComboBoxItem() With {.Name = allText}}
        sites.AddRange(CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites)
        CType(Me.Resources("siteIDViewSource"), CollectionViewSource).Source = sites
        ' Distinct drops repeated values, since Enum.GetValues returns one entry per name and two
        ' names may share a value.
        CType(Me.Resources("deviceTypeViewSource"), CollectionViewSource).Source = New Object() {allText}.Concat([Enum].GetValues(GetType(Enums.DeviceType)).Cast(Of Object)().Distinct()).ToList()
        CType(Me.Resources("transactionTypeViewSource"), CollectionViewSource).Source = New Object() {allText}.Concat([Enum].GetValues(GetType(Enums.TransactionType)).Cast(Of Object)().Distinct()).ToList()
        ' This list gets no "All" entry, so its indices line up with the classes themselves.
        CType(Me.Resources("generalTransactionTypeViewSource"), CollectionViewSource).Source = [Enum].GetValues(GetType(Enums.GeneralTransactionType))

        'Subscribe to event when the items in the grid change
        AddHandler CType(Me.TransactionGridView.Items, Specialized.INotifyCollectionChanged).CollectionChanged, AddressOf TransactionGridViewItems_CollectionChanged
        ' Sets today's range at once, so a date search is ready before the user touches the
        ' pickers.
        SetDefaultDates()
    End Sub
#End Region 'Initialization

#Region "Control Events"
    Private Sub TransactionResponsePage_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Index 0 is the "All" site, which leaves the panel list holding just its own "All" entry.
        Me.SiteComboBox.SelectedIndex = 0
        ClearSearchCriteria()
        Me.SiteComboBox.Focus()
    End Sub

    Private Sub TransactionGridViewItems_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If Me.TransactionGridView.Items.Count = 0 Then
            ' An empty grid shows no count at all, rather than "showing 0".
            Me.TransactionCount.Content = String.Empty
        Else
            Me.TransactionCount.Content = String.Format(ResourceTools.LocalizationExtension.GetResource("ShowingTransactions", Nothing), Me.TransactionGridView.Items.Count.ToString)
        End If
    End Sub

    Private Sub SetDefaultDates()
        ' For a current time of 14:30, From becomes that day at 00:00:00 and To that day at
        ' 23:59:59, covering the whole day.
        Me.FromDate.SelectedValue = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)
        Me.ToDate.SelectedValue = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 23, 59, 59)
    End Sub

    Private Sub SearchButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles SearchButton.Click
        GetTransactions()
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ClearButton.Click
        ClearSearchCriteria()
    End Sub

    Private Sub ClearSearchCriteria()
        Me.NewRadioButton.IsChecked = True
        Me.DeviceTypeComboBox.SelectedIndex = 0
        Me.DeviceNameTextBox.Clear()
        Me.TransactionTypeComboBox.SelectedIndex = 0
        Me.PanelComboBox.SelectedIndex = 0
        ' Index 1 is the second class in the filtered list, not an "All" entry, because this list
        ' has none.
        Me.GeneralTransactionTypeComboBox.SelectedIndex = 1

        ' Clears the results too, so they never sit under criteria they were not found with.
        Me.TransactionGridView.ItemsSource = Nothing
    End Sub

    Private Sub GetTransactions()
        ' Dates are checked only in date mode; in "New" mode the pickers are still passed on but
        ' not validated.
        If Me.DateRadioButton.IsChecked = True Then
            If Me.FromDate.SelectedValue Is Nothing OrElse Me.ToDate.SelectedValue Is Nothing Then
                MessageBox.Show(Utils.GetResource("PleaseSelectReportDates"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            ElseIf Me.FromDate.SelectedValue > Me.ToDate.SelectedValue Then
                MessageBox.Show(Utils.GetResource("FromDateGreaterThanToDate"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If

        ' The grid is emptied before the query, so stale rows are never shown next to the new
        ' criteria.
        Me.TransactionGridView.ItemsSource = Nothing
        Dim siteID As Guid = Nothing
        ' Index 0 is "All", so siteID keeps its default and no single site is chosen.
        If Me.SiteComboBox.SelectedIndex > 0 Then
            Dim dcSite As Site = CType(Me.SiteComboBox.SelectedItem, Site)
            If dcSite IsNot Nothing Then
                siteID = dcSite.ID
            End If
        End If

        Dim panelID As Guid = Nothing
        If Me.PanelComboBox.SelectedIndex > 0 AndAlso TypeOf (Me.PanelComboBox.SelectedItem) Is Panel Then
            panelID = CType(Me.PanelComboBox.SelectedItem, Panel).ID
        End If

        ' Stays -1 when "All" is selected or the item is not a DeviceType; only a real selection
        ' replaces it.
        Dim selectedDeviceType As Enums.DeviceType = CType(-1, Enums.DeviceType)
        If Me.DeviceTypeComboBox.SelectedIndex > 0 AndAlso TypeOf (Me.DeviceTypeComboBox.SelectedItem) Is Enums.DeviceType Then
            selectedDeviceType = CType(Me.DeviceTypeComboBox.SelectedItem, Enums.DeviceType)
        End If

        ' Stays 0 under the same rules as the device type above.
        Dim selectedTransactionType As Enums.TransactionType = CType(0, Enums.TransactionType)
        If Me.TransactionTypeComboBox.SelectedIndex > 0 AndAlso TypeOf (Me.TransactionTypeComboBox.SelectedItem) Is Enums.TransactionType Then
            selectedTransactionType = CType(Me.TransactionTypeComboBox.SelectedItem, Enums.TransactionType)
        End If

        ' The class number is the selected class's value, not its index.
        Dim generalType As Integer = CInt(Me.GeneralTransactionTypeComboBox.SelectedValue)

        ' The Using block holds the wait cursor for the query and the grid update, and disposes it
        ' even if the call throws.
        Using New WaitCursor()
            Dim transactions As List(Of Transaction) = TransactionResponse.GetTransactions(Me.NewRadioButton.IsChecked, Me.FromDate.SelectedValue, Me.ToDate.SelectedValue, siteID, panelID, selectedDeviceType, Me.DeviceNameTextBox.Text, selectedTransactionType, generalType)

            ' An empty result still gets bound below, so the grid and count label are cleared as
            ' well as the user told.
            If transactions.Count = 0 Then
                MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("NoTransactionsFoundWithSearchCriteria", Nothing)), Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            End If

            Me.TransactionGridView.ItemsSource = transactions

            ' Newest transactions are shown first.
            Me.TransactionGridView.SortDescriptors.Add(New Telerik.Windows.Data.SortDescriptor() With {.Member = "Date", .SortDirection = ListSortDirection.Descending})
        End Using
    End Sub

    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        ' Guards against the event firing before the panel list exists or while the principal has
        ' no sites.
        If Me.PanelComboBox Is Nothing Then Exit Sub
        If CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites Is Nothing Then Exit Sub
        Dim senderComboBox As ComboBox = CType(sender, ComboBox)
        If senderComboBox Is Nothing Then Exit Sub

        Me.TransactionGridView.ItemsSource = Nothing

        ' The list is rebuilt from scratch: the "All" entry first, then the chosen site's panels.
        Me.PanelComboBox.Items.Clear()
        Me.PanelComboBox.Items.Add(New AllComboBoxItem() With {.Name = CStr(ResourceTools.LocalizationExtension.GetResource("All", Nothing))})

        If senderComboBox.SelectedIndex > 0 Then
            For Each sitePanel As Panel In Me.SitePanels
                ' `Is` compares references, so a panel matches only if its Parent is the very site
                ' object held by the combo box.
                If CType(sitePanel.Parent, Site) Is CType(senderComboBox.SelectedItem, Base) Then
                    Me.PanelComboBox.Items.Add(sitePanel)
                End If
            Next
        End If
        ' Resets to "All" so a panel from the previous site can never stay selected.
        Me.PanelComboBox.SelectedIndex = 0
    End Sub

    Private Sub DateRadioButton_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles DateRadioButton.Unchecked
        ' Leaving date mode puts the range back to today.
        SetDefaultDates()
    End Sub

    Private Sub TransactionGridView_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles TransactionGridView.MouseDoubleClick
        Dim selectedTransaction As Transaction = DirectCast(Me.TransactionGridView.SelectedItem, Transaction)

        If selectedTransaction IsNot Nothing Then
            Dim instructionWindow As New ResponseInstructionWindow()
            instructionWindow.DataContext = selectedTransaction
            instructionWindow.ShowDialog()

            ' Status is read after the dialog closes, so a completion made inside it takes effect
            ' here; in "New" mode the finished row leaves the grid.
            If Me.NewRadioButton.IsChecked AndAlso selectedTransaction.Status = Enums.TransactionStatus.Complete Then
                Me.TransactionGridView.Items.Remove(selectedTransaction)
            End If
        End If
    End Sub

    Private Sub CollectionViewSource_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        ' Keeps Camera out of the Transaction Class list.
        If CInt(e.Item) <> Enums.GeneralTransactionType.Camera Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    Private Sub CompleteAllButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CompleteAllButton.Click
        ' Refuses when the user has neither Master nor Administrator, or lacks
        ' Edit-TransactionResponse.
        If (Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso
            Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator")) OrElse
            Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-TransactionResponse") Then
            HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Me.Title), Me.Title)
            Exit Sub
        End If

        ' ClearAllAlarms needs one site's ID, so the "All" entry at index 0 is rejected.
        If Me.SiteComboBox.SelectedIndex = 0 Then
            HelperFunctions.DisplayErrorMessage(CType(ResourceTools.LocalizationExtension.GetResource("PleaseSelectSite", Nothing), String), Me.Title)
            Exit Sub
        End If

        Using New WaitCursor()
            TransactionResponse.ClearAllAlarms(CType(Me.SiteComboBox.SelectedItem, Site).ID)
            Me.TransactionGridView.ItemsSource = Nothing

            ' Only a date search is re-run; in "New" mode the grid stays empty after clearing.
            If Me.DateRadioButton.IsChecked = True Then
                GetTransactions()
            End If
        End Using
    End Sub

    Private Sub OnHoldButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles OnHoldButton.Click
        UpdateTransactions(Enums.TransactionStatus.OnHold)
    End Sub

    Private Sub CompleteButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CompleteButton.Click
        UpdateTransactions(Enums.TransactionStatus.Complete)
    End Sub

    Private Sub UpdateTransactions(newStatus As Enums.TransactionStatus)
        ' One role is enough here, unlike the checks for Complete All.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-TransactionResponse") Then
            Dim message As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Me.Title)
            MessageBox.Show(message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Using New WaitCursor()

            For Each item In Me.TransactionGridView.Items
                Dim gridTransaction As Transaction = DirectCast(item, Transaction)
                ' Completed transactions are left alone, so On Hold never reopens one; each other
                ' row is saved on its own.
                If gridTransaction.Status <> Enums.TransactionStatus.Complete Then
                    gridTransaction.Status = newStatus
                    gridTransaction.Save()
                End If
            Next

            ' In "New" mode every row is now complete, so the grid is emptied rather than left
            ' showing finished work.
            If Me.NewRadioButton.IsChecked AndAlso newStatus = Enums.TransactionStatus.Complete Then
                Me.TransactionGridView.ItemsSource = Nothing
            End If

            ' Refresh makes the grid show the changed statuses of the rows it still holds.
            Me.TransactionGridView.Items.Refresh()
        End Using
    End Sub

#End Region 'Control Events

End Class
