' Hosts the hardware setup page for one site, with tabs for ACUs, elevator banks, door groups,
' video devices and intrusion panels. Initialize wraps the given site in a SiteViewModel and sets
' it as the DataContext. It also resets the tab selection and shows or hides the add button
' according to the current principal's role, while Refresh reloads the site's hardware
' collections. ConfirmExit guards leaving the page: it inspects the selected tab's detail item
' and, if that item changed, asks whether to save, discard or stay, with Save doing the saving.
' New hardware is added from a popup list by mouse or from the split button by Enter; both set the
' view model's new hardware type and then close the popup. The keyboard handlers move selection
' through tabs and combo boxes with the arrow keys.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools.LocalizationExtension

Partial Public Class HardwareSetup
    Inherits Page
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Reloads each hardware collection of the bound site that already exists; collections still
    ''' Nothing are skipped, and a DataContext that is not a SiteViewModel makes this do nothing.
    ''' </summary>
    Public Sub Refresh()
        Dim site = TryCast(DataContext, SiteViewModel)

        If site IsNot Nothing Then
            If site.Site.Banks IsNot Nothing Then
                site.Site.Banks.Refresh(True)
            End If
            If site.Site.Panels IsNot Nothing Then
                site.Site.Panels.Refresh(True, True)
            End If
            If site.Site.VideoDevices IsNot Nothing Then
                site.Site.VideoDevices.Refresh(True)
            End If
            If site.Site.DoorGroups IsNot Nothing Then
                site.Site.DoorGroups.Refresh(True, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passing an empty tab name makes the private overload look up the currently selected tab
    ''' itself.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Return ConfirmExit("")
    End Function

    ''' <summary>
    ''' Returns True when leaving is allowed. Only the selected tab's item is checked, and only if
    ''' it is in the site's matching collection and WasModified. Yes returns Save's result, No rolls
    ''' the item back and allows exit, and Cancel returns False. An unloaded page, no site view
    ''' model, no detail item, an item not in the collection or an unknown tab name all allow exit.
    ''' </summary>
    Private Function ConfirmExit(ByVal tabName As String)
        Dim OK_to_exit = True

        'Since UserDetails doesn't have a save button target, check to see if an ACU is selected for assignment. It it is, prompt
        'user to save.
        If Me.IsLoaded Then
            ' Callers that already know the tab pass its name; otherwise the selected TabItem's
            ' Name is used, so the Case labels below must match the TabItem names.
            If String.IsNullOrEmpty(tabName) Then
                Dim selectedTab = CType(PanelTabs.SelectedItem, TabItem)
                If selectedTab IsNot Nothing Then
                    tabName = selectedTab.Name
                End If
            End If

            Dim TabsWithChangesList As New List(Of String)

            ' One caption is shared by every prompt below.
            Dim questionCaption As String = CStr(GetResource("ConfirmExit", Nothing))

            ' With no site bound there is nothing to compare against, so exit is allowed.
            If CType(DataContext, SiteViewModel) Is Nothing Then Return OK_to_exit

            Select Case tabName
                Case "ACUsTab"
                    Dim acuDetails = TryCast(UnitDetailsContent.DataContext, ACUViewModel)
                    If acuDetails Is Nothing Then Return OK_to_exit

                    Dim ACU = acuDetails.ACU
                    If ACU Is Nothing Then Return OK_to_exit

                    'Only accept modified existing ACUs, which may or may not have an Id by now
                    If Not CType(DataContext, SiteViewModel).Site.Panels.Contains(ACU) Then Return OK_to_exit
                    ' An unmodified ACU needs no prompt.
                    If Not ACU.WasModified Then Return OK_to_exit

                    ' The resource string is formatted with the item's name as its first argument.
                    Dim saveChangesToQuestion As String = String.Format(GetResource("SaveChangesToQuestion", Nothing), ACU.Name)

                    Dim messageBoxText = saveChangesToQuestion

                    ' Yes saves, No discards, and any other result, such as Cancel or closing the
                    ' box, blocks exit.
                    Dim Result As MessageBoxResult = MessageBox.Show(messageBoxText, questionCaption, System.Windows.MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                    Select Case Result
                        Case MessageBoxResult.Yes
                            ' The wait cursor is disposed as Return leaves the Using block, after
                            ' Save has finished.
                            Using New WaitCursor
                                'This save attempt could be recursive, but I don't anticipate the need.
                                Return Save(tabName)
                            End Using
                        Case MessageBoxResult.No
                            Using New WaitCursor
                                ' Rolling back leaves OK_to_exit True, so the caller may leave
                                ' with the item restored.
                                ACU.RejectChanges()
                            End Using
                        Case Else
                            OK_to_exit = False
                    End Select

                Case "ElevatorsTab"
                    ' The bank being edited is bankSetup's DataContext; a bank not yet in
                    ' Site.Banks gets no prompt.
                    Dim theBank = TryCast(bankSetup.DataContext, Bank)
                    If theBank Is Nothing Then Return OK_to_exit
                    If Not CType(DataContext, SiteViewModel).Site.Banks.Contains(theBank) Then Return OK_to_exit

                    If theBank.WasModified = True Then
                        Dim saveChangesToQuestion As String = String.Format(GetResource("SaveChangesToQuestion", Nothing), theBank.Name)

                        Dim messageBoxText = saveChangesToQuestion

                        Dim Result As MessageBoxResult = MessageBox.Show(messageBoxText, questionCaption, System.Windows.MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                        Select Case Result
                            Case MessageBoxResult.Yes
                                ' Here Save's result is stored and returned after the Using block,
                                ' which gives the same outcome as the other tabs returning inside
                                ' it.
                                Dim state As Boolean
                                Using New WaitCursor
                                    state = Save(tabName)
                                End Using
                                Return state
                            Case MessageBoxResult.No
                                Using New WaitCursor
                                    theBank.RejectChanges()
                                End Using
                            Case Else
                                OK_to_exit = False
                        End Select
                    End If

                Case "DoorGroupTab"
                    ' Door groups follow the same check: a detail item in Site.DoorGroups that
                    ' WasModified.
                    Dim theDoorGroup = TryCast(DoorGroup_Details.DataContext, DoorGroup)
                    If theDoorGroup Is Nothing Then Return OK_to_exit
                    If Not CType(DataContext, SiteViewModel).Site.DoorGroups.Contains(theDoorGroup) Then Return OK_to_exit

                    If theDoorGroup.WasModified = True Then
                        Dim saveChangesToQuestion As String = String.Format(GetResource("SaveChangesToQuestion", Nothing), theDoorGroup.Name)

                        Dim messageBoxText = saveChangesToQuestion

                        Dim Result As MessageBoxResult = MessageBox.Show(messageBoxText, questionCaption, System.Windows.MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                        Select Case Result
                            Case MessageBoxResult.Yes
                                Using New WaitCursor
                                    Return Save(tabName)
                                End Using
                            Case MessageBoxResult.No
                                Using New WaitCursor
                                    theDoorGroup.RejectChanges()
                                End Using
                            Case Else
                                OK_to_exit = False
                        End Select
                    End If

                Case "VideoDeviceTab"
                    ' Video devices are matched against Site.VideoDevices before prompting.
                    Dim theVideoDevice = TryCast(VideoDeviceDetailsContent.DataContext, VideoDevice)
                    If theVideoDevice Is Nothing Then Return OK_to_exit
                    If Not CType(DataContext, SiteViewModel).Site.VideoDevices.Contains(theVideoDevice) Then Return OK_to_exit

                    If theVideoDevice.WasModified Then
                        Dim saveChangesToQuestion As String = String.Format(GetResource("SaveChangesToQuestion", Nothing), theVideoDevice.Name)

                        Dim messageBoxText = saveChangesToQuestion

                        Dim Result As MessageBoxResult = MessageBox.Show(messageBoxText, questionCaption, System.Windows.MessageBoxButton.YesNoCancel, System.Windows.MessageBoxImage.Exclamation)
                        Select Case Result
                            Case MessageBoxResult.Yes
                                Using New WaitCursor
                                    Return Save(tabName)
                                End Using
                            Case MessageBoxResult.No
                                Using New WaitCursor
                                    theVideoDevice.RejectChanges()
                                End Using
                            Case Else
                                OK_to_exit = False
                        End Select
                    End If

                Case "IntrusionTab"
                    ' The intrusion unit is looked up in Site.Panels, the same collection the ACU
                    ' tab checks.
                    Dim theIntrusionDevice = TryCast(IntrusionSetupControl.DataContext, ICU)
                    If theIntrusionDevice Is Nothing Then Return OK_to_exit
                    If Not CType(DataContext, SiteViewModel).Site.Panels.Contains(theIntrusionDevice) Then Return OK_to_exit

                    If theIntrusionDevice.WasModified Then
                        Dim saveChangesToQuestion As String = String.Format(GetResource("SaveChangesToQuestion", Nothing), theIntrusionDevice.Name)

                        Dim messageBoxText = saveChangesToQuestion

                        Dim Result As MessageBoxResult = MessageBox.Show(messageBoxText, questionCaption, System.Windows.MessageBoxButton.YesNoCancel, System.Windows.MessageBoxImage.Exclamation)
                        Select Case Result
                            Case MessageBoxResult.Yes
                                Using New WaitCursor
                                    Return Save(tabName)
                                End Using
                            Case MessageBoxResult.No
                                Using New WaitCursor
                                    theIntrusionDevice.RejectChanges()
                                End Using
                            Case Else
                                OK_to_exit = False
                        End Select
                    End If

            End Select
        End If
        ' Reached when no prompt was needed (True), the user chose No (True) or the user cancelled
        ' (False).
        Return OK_to_exit
    End Function

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            ' The page manager handles site selection changes on behalf of this page; see
            ' SitesListing_SelectionChanged.
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' Every call builds a fresh SiteViewModel, so state held by the previous view model is no
    ''' longer bound to the page.
    ''' </summary>
    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(site)

        SitesListing.SelectedItem = site
        ' The hardware type list is filled only once, and it is taken from WindowContent's view
        ' model, not from the page's new one.
        If HardwareTypes.ItemsSource Is Nothing Then
            HardwareTypes.ItemsSource = CType(WindowContent.DataContext, SiteViewModel).HardwareDictionary
        End If

        Dim selectedi = PanelTabs.SelectedIndex
        ' Moving to -1 before 0 makes the selection really change even if tab 0 was already
        ' selected, so selection-changed handling runs again for the new site.
        PanelTabs.SelectedIndex = -1
        PanelTabs.SelectedIndex = 0
        ' When the current principal is not a ValvivioPrincipal, the Add button's visibility is
        ' left as it was.
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal IsNot Nothing Then
            If principal.IsInRole("Add-Hardware") Then
                AddPanel.Visibility = Windows.Visibility.Visible
            Else
                AddPanel.Visibility = Windows.Visibility.Collapsed
            End If
        End If
        PanelTabs.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The popup that hosted the last add-hardware list; it is set before each add so ClosePopup
    ''' knows which popup to close.
    ''' </summary>
    Private clickSenderPopup As System.Windows.Controls.Primitives.Popup
    ''' <summary>
    ''' Adds one item of the type clicked in the list. A lost database connection shows a message
    ''' instead of propagating, and the popup is closed either way; other exceptions propagate.
    ''' </summary>
    Private Sub HardwareTypes_PreviewMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        clickSenderPopup = CType(sender, FrameworkElement).ParentOfType(Of System.Windows.Controls.Primitives.Popup)()
        Dim listBox = CType(sender, ListBox)
        Dim viewModel = TryCast(DataContext, SiteViewModel)
        If viewModel IsNot Nothing Then
            Try
                viewModel.NewHardwareType = listBox.SelectedItem
                viewModel.AddNewHardware()
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CType(GetResource("DatabaseConnectionAddFail", Nothing), String), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

        ClosePopup()

    End Sub

    'Close dependent popup
    Private Sub ClosePopup()
        ' Called off the popup's UI thread, the method re-invokes itself synchronously through
        ' that dispatcher, so IsOpen is only set on the owning thread.
        If Me.clickSenderPopup.Dispatcher.CheckAccess Then
            Me.clickSenderPopup.IsOpen = False
        Else
            Me.clickSenderPopup.Dispatcher.Invoke(AddressOf ClosePopup, DispatcherPriority.Normal)
        End If
    End Sub

    ''' <summary>
    ''' The wait cursor stays up for as long as the page manager handles the site change.
    ''' </summary>
    Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Using New WaitCursor
            _pageManager.SitesListing_SelectionChanged(sender, e)
        End Using
    End Sub

    ''' <summary>
    ''' AndAlso means ConfirmExit is not called, and no prompt appears, when the database cannot be
    ''' reached. Once navigation is allowed, the handler removes itself so it does not check later
    ''' navigations.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        'Only allow navigation if the database can be connected, and confirm exit, if necessary.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
            Return
        End If
    End Sub


    ''' <summary>
    ''' Space opens the drop-down, and marking the event handled keeps the combo box's default Space
    ''' handling from running.
    ''' </summary>
    Private Sub SitesListing_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Space Then
            CType(sender, ComboBox).IsDropDownOpen = True
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Shared preview handler. Tab toggles a combo box's drop-down, and the arrow branches move
    ''' selection through late-bound calls on OriginalSource, which relies on Option Strict Off.
    ''' </summary>
    Private Sub ComboBox_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Tab AndAlso TypeOf (sender) Is ComboBox Then
            CType(sender, ComboBox).IsDropDownOpen = Not CType(sender, ComboBox).IsDropDownOpen
            e.Handled = True
        End If

        If e.Key = Key.Down Then
            Dim cb As ComboBox
            If e.OriginalSource.GetType = GetType(TabControl) Then
                ' Down on a TabControl clamps at the last tab; with 4 tabs at index 3, the index
                ' stays 3 and the key is consumed.
                If e.OriginalSource.SelectedIndex + 1 >= e.OriginalSource.Items.Count Then
                    e.OriginalSource.selectedindex = e.OriginalSource.items.count - 1
                    e.Handled = True
                Else
                    e.OriginalSource.SelectedIndex += 1
                    e.Handled = True
                End If
            ElseIf e.OriginalSource.GetType = GetType(ComboBox) Then
                If e.OriginalSource.selectedindex + 1 < e.OriginalSource.Items.Count Then
                    e.OriginalSource.selectedindex += 1
                    e.Handled = True
                End If
            ElseIf e.OriginalSource.GetType = GetType(ComboBoxItem) Then
                ' When focus is on an item inside an open drop-down, the owning ComboBox is found
                ' from that container and its selection is moved.
                cb = ItemsControl.ItemsControlFromItemContainer(CType(e.OriginalSource, DependencyObject))

                If cb.SelectedIndex + 1 < cb.Items.Count Then
                    cb.SelectedIndex += 1
                    e.Handled = True
                End If
            End If
        End If
        If e.Key = Key.Up Then
            Dim cb As ComboBox

            If e.OriginalSource.GetType = GetType(TabControl) Then
                ' Up on the first tab keeps index 0; on other tabs the key is left to default
                ' handling.
                If e.OriginalSource.selectedindex - 1 < 0 Then
                    e.OriginalSource.selectedindex = 0
                    e.Handled = True
                End If
            ElseIf e.OriginalSource.GetType = GetType(ComboBoxItem) Then
                cb = ItemsControl.ItemsControlFromItemContainer(CType(e.OriginalSource, DependencyObject))

                ' Selection stops at index 0, and the key is consumed only when the selection
                ' actually moved.
                If cb.SelectedIndex - 1 > -1 Then
                    cb.SelectedIndex -= 1
                    e.Handled = True
                End If
            ElseIf e.OriginalSource.GetType = GetType(ComboBox) Then
                If e.OriginalSource.selectedindex - 1 > 0 Then
                    e.OriginalSource.selectedIndex -= 1
                    e.Handled = True
                End If
            End If
        End If

        ' Enter on the split button adds hardware of the type selected in its drop-down content,
        ' the same path as the mouse handler, and finds the popup from that content.
        If e.Key = Key.Enter AndAlso sender.GetType Is GetType(RadSplitButton) Then
            clickSenderPopup = CType(sender.DropDownContent, FrameworkElement).ParentOfType(Of System.Windows.Controls.Primitives.Popup)()
            Dim viewModel = TryCast(DataContext, SiteViewModel)
            If viewModel IsNot Nothing Then
                Try
                    viewModel.NewHardwareType = sender.dropdowncontent.SelectedItem
                    viewModel.AddNewHardware()
                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(CType(GetResource("DatabaseConnectionAddFail", Nothing), String), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If

            ClosePopup()

            ' The event is marked handled so the Enter key goes no further.
            e.Handled = True
        End If


    End Sub

    ''' <summary>
    ''' Tab in the ACUs tab sends keyboard focus to the ACUPanelSetupTab inside the unit details'
    ''' TabControl instead of the next control in tab order.
    ''' </summary>
    Private Sub ACUsTab_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Key.Tab Then
            Dim parentSender = CType(sender, DependencyObject)
            Dim tabs = UnitDetailsContent.FindChildByType(Of TabControl)()
            Dim tab = CType(tabs.FindName("ACUPanelSetupTab"), TabItem)
            Keyboard.Focus(tab)

            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Focus is queued on the element's dispatcher instead of being set now, so it runs after
    ''' pending dispatcher work, and this call returns before focus moves.
    ''' </summary>
    Private Sub DelayedFocus(ByVal uiElement As UIElement)
        uiElement.Dispatcher.BeginInvoke(Sub() uiElement.Focus())
    End Sub

End Class
