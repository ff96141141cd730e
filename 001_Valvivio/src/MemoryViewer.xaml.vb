Imports System.ComponentModel
Imports System.Printing
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports Valvivio.ResourceTools

Partial Public Class MemView
    Implements INotifyPropertyChanged, IAuroraSetupControl

#Region "Private Member Variables"
    ''' <summary>
    ''' Row collection bound to MemoryGrid; it is disposed and rebuilt on each Loaded and released
    ''' on Unloaded, so it is Nothing only while the page is not loaded.
    ''' </summary>
    Private _memoryViewList As MemoryViewList
    ''' <summary>
    ''' Normal text color, used to restore a cell that was highlighted by an earlier search.
    ''' </summary>
    Private ForegroundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#DDDDDD"), Color))
    ''' <summary>
    ''' Text color for the first cell of a search match.
    ''' </summary>
    Private FoundBrush As New SolidColorBrush(CType(ColorConverter.ConvertFromString("#ffaa01"), Color))
    ''' <summary>
    ''' Accepts only a non-empty string made entirely of hex digits, such as "1A0" or "ff00";
    ''' anything with spaces, a prefix or other characters fails.
    ''' </summary>
    Private regex As New Regex("\A\b[0-9a-fA-F]+\b\Z")
    ''' <summary>
    ''' True while a byte search is active, so that CollectionChangedHandler re-checks each newly
    ''' arrived row against FindText.
    ''' </summary>
    Dim InSearchMode As Boolean
    ''' <summary>
    ''' Comma-joined search pattern of two-digit uppercase hex bytes, for example "0A,FF,03", built
    ''' by Search_Click.
    ''' </summary>
    Dim FindText As String
    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}
#End Region

#Region "Public Properties"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "AuroraPageManager"
    ''' <summary>
    ''' Must run before the page loads, because MemoryViewer_Loaded reads the Site back from this
    ''' SiteViewModel.
    ''' </summary>
    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub
    Private Sub MemoryViewer_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        'Used to unselect item if page is reloading
        PanelComboBox.SelectedIndex = -1

        ' Loaded can fire again when the page is revisited, so NavigationService_Navigating
        ' removes this handler once navigation away is allowed, which keeps handlers from
        ' stacking.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Dim site As Site = TryCast(DataContext, SiteViewModel).Site
        site.Panels.Refresh(False, False)

        Dim NoICUs As CollectionViewSource = FindResource("NoICUCVS")
        NoICUs.View.Refresh()

        ' A reload would otherwise leave the previous list bound and undisposed, so it is unbound
        ' and disposed before a fresh one is created.
        If _memoryViewList IsNot Nothing Then
            MemoryGrid.ItemsSource = Nothing
            _memoryViewList.Dispose()
            _memoryViewList = Nothing
        End If
        ' Unloaded removes this subscription, so each Loaded and Unloaded pair adds and removes
        ' exactly one handler.
        AddHandler CType(MemoryGrid.Items, Specialized.INotifyCollectionChanged).CollectionChanged, AddressOf CollectionChangedHandler
        ' The list is built with the current principal, cast with DirectCast, so a principal of
        ' another type throws here.
        _memoryViewList = New MemoryViewList(DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal))
        MemoryGrid.ItemsSource = _memoryViewList

        PanelComboBox.Focus()
    End Sub
    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SitesListing.SelectionChanged
        _pageManager.SitesListing_SelectionChanged(sender, e)

        ' Selecting the first panel raises PanelComboBox_SelectionChanged, which refreshes the
        ' bank list for that panel.
        PanelComboBox.SelectedIndex = 0
    End Sub
    Private Sub SitesListing_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles SitesListing.PreviewKeyDown
        If e.Key = Key.Space Then
            ' Space opens the drop-down, and marking the key handled stops the ComboBox from
            ' treating it as normal input.
            DirectCast(sender, ComboBox).IsDropDownOpen = True
            e.Handled = True
        End If
    End Sub

#End Region

#Region "Control Events"
    Private Sub GetMemory_Click(sender As Object, e As RoutedEventArgs) Handles GetMemory.Click
        ' Only the "Master" role may read memory; other users get the permission message and no
        ' request is sent.
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") = False Then
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim panel As Panel = TryCast(PanelComboBox.SelectedItem, Panel)

        If panel Is Nothing Then
            MessageBox.Show(String.Format(GetResource("PleaseSelectACU", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' A manual read ends any search in progress, so arriving rows are no longer checked for
        ' matches.
        InSearchMode = False
        If regex.IsMatch(MemoryLoc.Text) Then
            Try
                ' The start address may be at most FF00; for example "FF10" is 65296 and is
                ' rejected. Hex text that is too long for Int32 throws and is handled by the
                ' general Catch below.
                If Convert.ToInt32(MemoryLoc.Text, 16) > &HFF00 Then
                    MessageBox.Show(GetResource("MaxMemoryLocation", Nothing), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    'Clear old memory locations
                    _memoryViewList.RemoveAll()

                    ' The list is emptied first so that rows from the previous read do not mix
                    ' with the new ones.
                    panel.ViewMemory(SelectedBank.SelectedValue, Convert.ToInt32(MemoryLoc.Text, 16))

                End If
            Catch ex As System.Security.SecurityException
                MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                ' Any failure other than a permission error is logged with the full exception and
                ' reported using the panel's name.
                Dim strError As String = String.Format(GetResource("ViewMemoryFailed", Nothing), panel.Name)
                LogError(String.Format("{0}{1}{2}{1}{3}", "View Memory Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(strError, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else
            MessageBox.Show(GetResource("MemLocHex", Nothing), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub MemoryViewer_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        If _memoryViewList IsNot Nothing Then
            MemoryGrid.ItemsSource = Nothing
            _memoryViewList.Dispose()
            _memoryViewList = Nothing
        End If
        RemoveHandler CType(MemoryGrid.Items, Specialized.INotifyCollectionChanged).CollectionChanged, AddressOf CollectionChangedHandler
    End Sub

    Private Sub MemoryLoc_LostFocus(sender As Object, e As RoutedEventArgs) Handles MemoryLoc.LostFocus
        ' The address is shown as at least four uppercase hex digits; for example "a0" becomes
        ' "00A0". Longer text is left at its length.
        MemoryLoc.Text = MemoryLoc.Text.PadLeft(4, "0"c).ToUpper
    End Sub

    Private Sub NextMemory_Click(sender As Object, e As RoutedEventArgs) Handles NextMemory.Click
        InSearchMode = False
        NextMemoryLocation()
    End Sub
    ''' <summary>
    ''' Continues reading after the last row shown, using the same role, panel and hex checks as
    ''' GetMemory_Click; it is shared by the Next button and the search "not found" prompts.
    ''' </summary>
    Private Sub NextMemoryLocation()
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") = False Then
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim panel As Panel = TryCast(PanelComboBox.SelectedItem, Panel)
        If panel Is Nothing Then
            MessageBox.Show(String.Format(GetResource("PleaseSelectACU", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        If regex.IsMatch(MemoryLoc.Text) Then
            Try
                Dim location = Convert.ToInt32(MemoryLoc.Text, 16)
                ' With rows present, the typed address is ignored and the next block starts 10h
                ' past the last row's address; for example, a last row at "00F0" gives 0x100.
                If MemoryGrid.Items.Count > 0 Then
                    location = Convert.ToInt32((TryCast(MemoryGrid.Items.Item(MemoryGrid.Items.Count - 1), MemoryView)).MemLoc, 16) + &H10
                End If
                ' The limit is checked on the computed address, so paging stops once the next
                ' block would start beyond FF00.
                If location > &HFF00 Then
                    MessageBox.Show(GetResource("MaxMemoryLocation", Nothing), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    'Clear old memory locations
                    _memoryViewList.RemoveAll()
                    panel.ViewMemory(SelectedBank.SelectedValue, location)
                End If
            Catch ex As System.Security.SecurityException
                MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim strError As String = String.Format(GetResource("ViewMemoryFailed", Nothing), panel.Name)
                LogError(String.Format("{0}{1}{2}{1}{3}", "View Memory Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(strError, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else
            MessageBox.Show(GetResource("MemLocHex", Nothing), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub Print_Click(sender As Object, e As RoutedEventArgs) Handles Print.Click
        Dim panel As Panel = TryCast(PanelComboBox.SelectedItem, Panel)

        If panel Is Nothing Then
            MessageBox.Show(String.Format(GetResource("PleaseSelectACU", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim dlg As New ValvivioDialogWindow

        dlg.Title = GetResource("ValvivioAuroraReportViewer", Nothing)
        ' The report receives the live list, so it prints exactly the rows currently in the grid.
        dlg.Content = New ReportViewerPage(panel.Name, SelectedBank.SelectedValue, _memoryViewList)
        dlg.WindowStartupLocation = WindowStartupLocation.CenterOwner
        dlg.WindowState = WindowState.Maximized
        dlg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Normalises a search byte box: spaces are stripped, and non-empty text is padded to two
    ''' uppercase digits, so "a" becomes "0A"; empty text stays empty.
    ''' </summary>
    Private Sub SeachLostFocus(sender As Object, e As RoutedEventArgs)
        Dim caller As TextBox = TryCast(sender, TextBox)
        caller.Text = caller.Text.Replace(" ", "")
        If caller.Text <> "" Or caller.Text <> String.Empty Then
            caller.Text = caller.Text.PadLeft(2, "0"c).ToUpper
        End If
    End Sub

    Private Sub Search_Click(sender As Object, e As RoutedEventArgs) Handles Search.Click
        InSearchMode = True


        Dim st As String = String.Empty
        'remove formating of first cell.
        If MemoryGrid.CurrentCell IsNot Nothing Then
            ' Clears the highlight left by a previous match before searching again.
            CType(MemoryGrid.CurrentCell, Telerik.Windows.Controls.GridView.GridViewCell).Foreground = ForegroundBrush
        End If
        'get the search string
        FindText = Search1.Text.PadLeft(2, "0"c).ToUpper
        If Not String.IsNullOrWhiteSpace(Search2.Text) Then
            FindText = FindText + "," + Search2.Text.PadLeft(2, "0"c).ToUpper
        End If
        If Not String.IsNullOrWhiteSpace(Search3.Text) Then
            FindText = FindText + "," + Search3.Text.PadLeft(2, "0"c).ToUpper
        End If
        If Not String.IsNullOrWhiteSpace(Search4.Text) Then
            FindText = FindText + "," + Search4.Text.PadLeft(2, "0"c).ToUpper
        End If

        ' The whole grid is flattened into one string of three-character tokens, such as
        ' "01,0A,FF,"; a match therefore starts at a multiple of 3 and spans whole bytes across
        ' row boundaries.
        For Each lines As MemoryView In MemoryGrid.Items
            For Each cell In lines.Answer
                st = st & (cell.ToString.PadLeft(2, "0"c)) & ","
            Next
        Next

        If st IsNot Nothing Then
            If st.Contains(FindText) Then
                HighlightFirstCell(st.IndexOf(FindText))
            Else
                Dim msg As MessageBoxResult = MessageBox.Show(GetResource("SearchCriteriaNotFound", Nothing), Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                If msg = MessageBoxResult.Yes Then
                    ' Answering Yes moves to the next block with search mode still on, so
                    ' CollectionChangedHandler keeps looking as the new rows arrive.
                    NextMemoryLocation()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Converts a character offset in the flattened string into a 1-based byte number and then a
    ''' row of 16 bytes; for example, offset 51 gives 51/3+1 = 18, which is row 1, and HighlightCell
    ''' maps it to column 18-16 = 2.
    ''' </summary>
    Private Sub HighlightFirstCell(ByVal val As Integer)
        'find row and cell
        val = (val / 3) + 1
        ' The ranges cover 16 rows of 16 bytes, so byte numbers above 256 are not highlighted.
        Select Case val
            Case 1 To 16
                HighlightCell(0, val)
            Case 17 To 32
                HighlightCell(1, val)
            Case 33 To 48
                HighlightCell(2, val)
            Case 49 To 64
                HighlightCell(3, val)
            Case 65 To 80
                HighlightCell(4, val)
            Case 81 To 96
                HighlightCell(5, val)
            Case 97 To 112
                HighlightCell(6, val)
            Case 113 To 128
                HighlightCell(7, val)
            Case 129 To 144
                HighlightCell(8, val)
            Case 145 To 160
                HighlightCell(9, val)
            Case 161 To 176
                HighlightCell(10, val)
            Case 177 To 192
                HighlightCell(11, val)
            Case 193 To 208
                HighlightCell(12, val)
            Case 209 To 224
                HighlightCell(13, val)
            Case 225 To 240
                HighlightCell(14, val)
            Case 241 To 256
                HighlightCell(15, val)
        End Select


    End Sub
#End Region

#Region "Filter Sources"
    ''' <summary>
    ''' Removes ICU panels from the panel list; all other panels are shown.
    ''' </summary>
    Private Sub CollectionViewSource_Filter(sender As Object, e As FilterEventArgs)

        Dim panel As Panel = e.Item
        If TypeOf panel Is ICU Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If

    End Sub
    'Filter for valid banks
    Private Sub BanksCollectionViewSource_Filter(sender As Object, e As FilterEventArgs)

        ' With no panel selected, Accepted keeps its default of true, so every bank is listed.
        If Not TypeOf PanelComboBox.SelectedItem Is Panel Then
            Exit Sub
        End If

        ' Banks above 127 are listed only for panels with ExtendedMemory; for example, bank 128 is
        ' hidden on a panel without it.
        If Not TryCast(PanelComboBox.SelectedItem, Panel).ExtendedMemory AndAlso e.Item > 127 Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

    Private Sub PanelComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PanelComboBox.SelectionChanged

        DirectCast(sender.FindResource("BanksCVS"), CollectionViewSource).View.Refresh()
    End Sub
#End Region

    Private Sub CollectionChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        'looking for new records and search mode is active.  This checks the search criteria when a new record is created.
        If InSearchMode AndAlso sender.count > 0 And e.NewItems IsNot Nothing AndAlso e.NewItems.Count > 0 Then
            Dim st As String = String.Empty
            For Each lines As MemoryView In MemoryGrid.Items
                For Each cell In lines.Answer
                    st = st & (cell.ToString.PadLeft(2, "0"c)) & ","
                Next
            Next
            If st IsNot Nothing Then
                If st.Contains(FindText) Then
                    HighlightFirstCell(st.IndexOf(FindText))
                ElseIf sender.count = 16 Then
                    Dim msg As MessageBoxResult = MessageBox.Show(GetResource("SearchCriteriaNotFound", Nothing), Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                    If msg = MessageBoxResult.Yes Then
                        NextMemoryLocation()
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub HighlightCell(ByVal rowNo As Integer, ByVal val As Integer)
        ' Column indices run from 1 to 16 for a row's bytes, so column 0 is never targeted.
        MemoryGrid.CurrentCellInfo = New Telerik.Windows.Controls.GridViewCellInfo(MemoryGrid.Items.Item(rowNo), MemoryGrid.Columns(val - (rowNo * 16)))
        ' CurrentCell may be Nothing even after CurrentCellInfo is set, so the color is applied
        ' only when a cell is returned.
        If MemoryGrid.CurrentCell IsNot Nothing Then
            CType(MemoryGrid.CurrentCell, Telerik.Windows.Controls.GridView.GridViewCell).Foreground = FoundBrush
        End If
    End Sub

#Region "AuroraPageManager"
    Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        ' The page has no pending edits, so leaving it is never blocked by this check.
        Return True
    End Function
    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' Leaving is allowed only while the database can be reached; otherwise navigation is
        ' cancelled and the handler stays attached for the next attempt.
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub
#End Region

End Class
