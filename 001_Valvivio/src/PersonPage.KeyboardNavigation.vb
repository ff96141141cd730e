' Gives the person page its own keyboard behaviour from one KeyDown handler. Arrow keys move
' between visible tabs, along a ListBox of expanders and through ComboBox items. Space opens and
' closes combo boxes, and Enter or Space raises a Button's Click event. Tab, or Tab with a
' modifier (taken as moving backwards), walks a control order chosen per selected person tab. The
' larger tab sections build an ordered list from the current visual tree on every key press, find
' the entry holding focus and hand the neighbouring entry, or the tab header at the ends, to
' DelayedFocus. The many late-bound calls on Object values depend on the page being compiled with
' Option Strict off.
#Region "Imports"

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

#End Region

Partial Public Class PersonPage
    Inherits Page
    Implements INotifyPropertyChanged

#Region "Methods: Page Loading"

    ''' <summary>
    ''' Cases are tested one after another, and most set e.Handled only when they actually changed a
    ''' selection or a focus target, so a key they pass over still reaches WPF's default handling.
    ''' </summary>
    Private Sub Page_KeyDown(sender As Object, e As KeyEventArgs)
        ' Both are Object, so the member calls on them resolve at run time; item is also reused as
        ' the loop variable when the Credentials list is filtered further down.
        Dim item, itemdown As Object

        If e.Key = Key.Left Or e.Key = Key.Right Or e.Key = Key.Up Or e.Key = Key.Down Then
            '-------------------------------------------------------------------
            '   Check if focus is within the tabs, if so, deal with it...
            '-------------------------------------------------------------------
            If e.OriginalSource.GetType = GetType(TabItem) Then
                ' The step uses the parent's SelectedIndex, not the focused tab's own position.
                ' Example: with four tabs and index 2 selected, Left selects index 1 if that tab
                ' is visible; with index 0 selected, 0 - 1 = -1 fails the test and the key is left
                ' unhandled.
                If e.Key = Key.Left Or e.Key = Key.Up Then
                    'up or left is pressed
                    item = e.OriginalSource.Parent
                    If item.selectedIndex - 1 > -1 Then
                        ' A hidden neighbour stops the move instead of being skipped over, so
                        ' arrows never select a collapsed tab and the event stays unhandled.
                        If item.items(e.OriginalSource.parent.selectedindex - 1).isvisible = True Then
                            item.SelectedIndex = item.SelectedIndex - 1
                            e.Handled = True
                        End If
                    End If
                ElseIf e.Key = Key.Right Or e.Key = Key.Down Then
                    'down or right is pressed
                    itemdown = e.OriginalSource.Parent
                    ' The bound is Items.Count, so with three tabs and index 2 selected, 3 < 3
                    ' fails and Right or Down does nothing at the last tab.
                    If itemdown.selectedindex + 1 < itemdown.Items.Count Then
                        If itemdown.items(e.OriginalSource.parent.selectedindex + 1).isvisible = True Then
                            itemdown.SelectedIndex = itemdown.SelectedIndex + 1
                            e.Handled = True
                        End If
                    End If
                End If
            End If

            ' For an Expander inside a ListBox item, Up and Down move the enclosing ListBox's
            ' selection; the search for the ListBox starts at the Expander's visual parent and
            ' goes up.
            If e.OriginalSource.GetType = GetType(Controls.Expander) Then
                If e.Key = Key.Down Then
                    Dim itemOfListBoxDown As DependencyObject = VisualTreeHelper.GetParent(e.OriginalSource)
                    Dim parentListBox As ListBox = itemOfListBoxDown.GetVisualParent(Of ListBox)()
                    ' With nothing selected SelectedIndex is -1, so Down selects item 0 while Up
                    ' fails the >= 0 test; on the last item Down stops.
                    If parentListBox.SelectedIndex + 1 < parentListBox.Items.Count Then
                        parentListBox.SelectedIndex += 1
                        e.Handled = True
                    End If
                Else
                    If e.Key = Key.Up Then
                        Dim itemOfListBoxUp As DependencyObject = VisualTreeHelper.GetParent(e.OriginalSource)
                        Dim parentListBox As ListBox = itemOfListBoxUp.GetVisualParent(Of ListBox)()

                        If parentListBox.SelectedIndex - 1 >= 0 Then
                            parentListBox.SelectedIndex -= 1
                            e.Handled = True
                        End If
                    End If
                End If
            End If
        End If

        ' The late-bound IsDropDownOpen call on OriginalSource serves both the WPF and the Telerik
        ' combo box; the type test is an exact match, so derived types are not included.
        If e.OriginalSource.GetType = GetType(ComboBox) Or e.OriginalSource.GetType = GetType(RadComboBox) = True Then
            If e.Key = Key.Space Then
                e.OriginalSource.IsDropDownOpen = Not e.OriginalSource.IsDropDownOpen
                e.Handled = True
            End If
        End If


        If e.OriginalSource.GetType = GetType(ComboBoxItem) Then
            If e.Key = Key.Space Then
                ' When focus is on an item inside a dropdown, the owning ComboBox is found from
                ' the item container, so Space flips that list open or shut.
                Dim cBoxItem As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                cBoxItem.IsDropDownOpen = Not cBoxItem.IsDropDownOpen
                e.Handled = True
            End If

            'Up and down in combobox dropdown
            If e.Key = Key.Up Then
                ' Up and Down here change the owning ComboBox's SelectedIndex directly, one step
                ' at a time, and stop at 0 and at Items.Count - 1.
                Dim cBox As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                If cBox.SelectedIndex - 1 >= 0 Then
                    cBox.SelectedIndex = cBox.SelectedIndex - 1
                    e.Handled = True
                End If
            End If

            If e.Key = Key.Down Then
                Dim cBox As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                If cBox.SelectedIndex + 1 < cBox.Items.Count Then
                    cBox.SelectedIndex = cBox.SelectedIndex + 1
                    e.Handled = True
                End If
            End If
        End If

        ' Enter or Space on a control whose type is exactly Button raises its ClickEvent with the
        ' button as source, so its Click handlers run as if it had been clicked.
        If e.OriginalSource.GetType = GetType(Button) Then
            If e.Key = Key.Enter Or e.Key = Key.Space Then
                Dim btn As Button = e.OriginalSource
                Dim eventArgs As New Windows.RoutedEventArgs(Button.ClickEvent, btn)
                btn.RaiseEvent(eventArgs)

                eventArgs.Handled = True
            End If
        End If


        ' Custom Tab order applies only while keyboard focus is inside PersonTabs; any modifier
        ' held with Tab, not only Shift, is treated as moving backwards.
        If PersonTabs.IsKeyboardFocusWithin Then
            If e.Key = Key.Tab Then
                '-------------------------------------------------------------------
                '   Credentials Tab
                '-------------------------------------------------------------------
                If CredentialsTab.IsSelected AndAlso CredentialsTab.IsKeyboardFocusWithin Then
                    Dim tabControls As New ObservableCollection(Of Object)
                    Dim addCardButton As RadSplitButton = CredentialsTab.FindName("AddCredential")
                    Dim printCardButton As Button = CredentialsTab.FindName("PrintCredential")
                    Dim deleteCardButton As Button = CredentialsTab.FindName("DeleteCredential")
                    Dim cardBatchTextBox As TextBox = CredentialsTab.FindName("CardBatch")
                    Dim cardNumberTextBox As TextBox = CredentialsTab.FindName("CardNumber")
                    Dim cardPINNumberTextBox As TextBox = CredentialsTab.FindName("CardPin")
                    Dim cardPINNumberPasswordBox As PasswordBox = CredentialsTab.FindName("MaskedPINNumber")
                    Dim cardNameTextBox As TextBox = CredentialsTab.FindName("CredentialName")
                    Dim cloneCardButton As RadSplitButton = CredentialsTab.FindName("CloneCredential")
                    Dim previousCardButton As Button = CredentialsTab.FindName("PreviousCredential")
                    Dim cardPageSelectorCombobox As ComboBox = CredentialsTab.FindName("CredentialPageSelector")
                    Dim nextCardButton As Button = CredentialsTab.FindName("NextCredential")
                    Dim activeCardCheckbox As CheckBox = CredentialsTab.FindName("ActiveCheckBox")
                    ' Group toggle buttons and expanders
                    Dim groupAssignment As GroupBox = CredentialsTab.FindName("CredentialAssignment")
                    Dim turnstileGroupExpanders As New ObservableCollection(Of Expander)
                    Dim turnstileGroupToggles As New ObservableCollection(Of CheckBox)
                    ' Locate group expanders
                    For Each i In groupAssignment.ChildrenOfType(Of Expander)
                        turnstileGroupExpanders.Add(i)
                    Next
                    ' Locate group buttons
                    For Each i In groupAssignment.ChildrenOfType(Of CheckBox)
                        If i.Name = "CredentialSiteEnrollment" Then
                            turnstileGroupToggles.Add(i)
                        End If
                    Next

                    ' The list order is the Tab order: header buttons and card fields first, then
                    ' for each expander the expander, its CheckBox and, only when expanded, the
                    ' named fields inside its ItemsControl, then paging controls and the Active
                    ' check box last.
                    With tabControls
                        .Add(addCardButton)
                        .Add(printCardButton)
                        .Add(deleteCardButton)
                        .Add(cardBatchTextBox)
                        .Add(cardNumberTextBox)
                        .Add(cardPINNumberTextBox)
                        .Add(cardPINNumberPasswordBox)
                        .Add(cardNameTextBox)
                        For Each itm In groupAssignment.ChildrenOfType(Of Expander)
                            .Add(itm)
                            'Expander children
                            '   Groups checkbox of the expander
                            .Add(itm.FindChildByType(Of CheckBox))
                            ' A collapsed expander contributes just two entries, so the fields
                            ' inside it are never visited.
                            If itm.IsExpanded = True Then
                                Dim expanderItemsControl As ItemsControl = itm.FindChildByType(Of ItemsControl)
                                ' Now we can get the expander children from expanderItemsControl
                                With tabControls
                                    '   Groups checkbox
                                    .Add(CType(expanderItemsControl.FindName("Groups"), ItemsControl).FindChildByType(Of CheckBox))
                                    '   Is Temp toggle button
                                    .Add(expanderItemsControl.FindName("IsTemporary"))
                                    '   Valid From datepicker
                                    .Add(expanderItemsControl.FindName("ValidFromPicker"))
                                    '   Valid To datepicker
                                    .Add(expanderItemsControl.FindName("ValidToPicker"))
                                    '   Limited Uses
                                    .Add(expanderItemsControl.FindName("LimitedUses"))
                                    '   Temp Group combo box
                                    .Add(expanderItemsControl.FindName("TemporaryGroup"))
                                End With
                            End If
                        Next
                        .Add(cloneCardButton)
                        .Add(previousCardButton)
                        .Add(cardPageSelectorCombobox)
                        .Add(nextCardButton)
                        .Add(activeCardCheckbox)
                    End With
                    Dim tabControlsEnabled As New ObservableCollection(Of Object)
                    ' Entries are kept only if enabled and visible right now; an empty result
                    ' makes both loops below run zero times, so the handler reaches Exit Sub with
                    ' the key unhandled.
                    For Each item In tabControls
                        If item.isenabled = True AndAlso item.isvisible = True Then
                            tabControlsEnabled.Add(item)
                        End If
                    Next

                    ' Only exact IsFocused is tested, so focus held by a child of a listed
                    ' control, or outside the list, matches no entry and the scan runs down to
                    ' index 0.
                    If Not System.Windows.Input.Keyboard.Modifiers = ModifierKeys.None Then
                        ' Example: with five entries and entry 3 focused, i runs 4 then 3, and at
                        ' i = 3 entry 2 gets focus. Reaching i = 0 means the first entry is
                        ' focused or none matched; the focused element's ToString then picks the
                        ' target, normally the selected tab header.
                        For i As Integer = 0 + (tabControlsEnabled.Count - 1) To 0 Step -1
                            If i - 1 > -1 Then
                                If tabControlsEnabled(i).isfocused = True Then
                                    If tabControlsEnabled(i - 1).isenabled = True Then
                                        DelayedFocus(tabControlsEnabled(i - 1))
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                Else
                                    ' An entry that has become disabled since filtering marks the
                                    ' key handled, but the scan keeps looking for the focused
                                    ' entry.
                                    If tabControlsEnabled(i - 1).isenabled = False AndAlso (i - 1 > 0) Then
                                        e.Handled = True
                                    End If
                                End If
                            Else
                                If Keyboard.FocusedElement.ToString = "GroupActiveCheckBox" Then
                                    DelayedFocus(tabControlsEnabled(i - 1))
                                    e.Handled = True
                                    Exit Sub
                                Else
                                    DelayedFocus(PersonTabs.SelectedItem)
                                    e.Handled = True
                                    Exit Sub
                                End If
                            End If
                        Next
                    ElseIf e.Key = Key.Tab Then
                        ' From the Credentials tab header, Tab goes to the add-card button.
                        If CredentialsTab.IsFocused Then
                            DelayedFocus(addCardButton)
                        ElseIf PersonTabs.SelectedIndex = 0 Then

                            ' The forward scan runs only while the first tab of PersonTabs is
                            ' selected. A focused entry i sends focus to entry i + 1. Reaching the
                            ' last index means only it or nothing matched, so focus usually
                            ' returns to the tab header and Tab cycles within the tab.
                            For i As Integer = 0 To tabControlsEnabled.Count - 1
                                If i + 1 < tabControlsEnabled.Count Then
                                    If tabControlsEnabled(i).isfocused = True Then
                                        If tabControlsEnabled(i + 1).isenabled = True Then
                                            DelayedFocus(tabControlsEnabled(i + 1))
                                            e.Handled = True
                                            Exit Sub
                                        End If
                                    Else
                                        If tabControlsEnabled(i + 1).isenabled = False AndAlso i + 1 < tabControlsEnabled.Count Then
                                            e.Handled = True
                                        End If
                                    End If
                                Else
                                    If Keyboard.FocusedElement.ToString = "GroupActiveCheckBox" Then
                                        DelayedFocus(tabControlsEnabled(i + 1))
                                        e.Handled = True
                                        Exit Sub
                                    Else
                                        DelayedFocus(PersonTabs.SelectedItem)
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' Leaving here stops the other tab sections from reacting to the same key,
                    ' even when the Credentials branch handled nothing.
                    Exit Sub
                End If

                '-------------------------------------------------------------------
                '   OptionalFields Tab
                '-------------------------------------------------------------------
                If OptionalFieldsTab.IsSelected Then
                    If e.Key = Key.Tab = True Then
                        ' With no common optional field (only site fields, or none) the key is left to WPF.
                        If CommonOptionalFieldsItemsControl.ItemContainerGenerator.ContainerFromIndex(0) Is Nothing Then Exit Sub
                        ' From the header, Tab enters the first common optional field. The
                        ' ContentPresenter generated for item 0 is fetched and
                        ' OptionalFieldTextBox is found by name in its ContentTemplate, because
                        ' named elements inside a DataTemplate are only reachable that way.
                        If OptionalFieldsTab.IsFocused = True Then
                            ' Gets the datatemplate from the first custom field
                            Dim fieldPresenter As ContentPresenter = CommonOptionalFieldsItemsControl.ItemContainerGenerator.ContainerFromIndex(0)
                            Dim dtemp As DataTemplate = fieldPresenter.ContentTemplate
                            Dim element As UIElement = dtemp.FindName("OptionalFieldTextBox", fieldPresenter)
                            DelayedFocus(element)
                            e.Handled = True
                        Else
                            ' Here we need to move out of the optional fields tab
                            Dim firstOFText As TextBox = CommonOptionalFieldsItemsControl.ItemContainerGenerator.ContainerFromIndex(0).FindChildByType(Of TextBox)()
                            If firstOFText.IsFocused = True Then
                                ' The comparison with None is evaluated first and the result is
                                ' then compared with False, so the test is true when any modifier
                                ' is held.
                                If Keyboard.Modifiers = ModifierKeys.None = False Then
                                    DelayedFocus(OptionalFieldsTab)
                                    e.Handled = True
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                    '-------------------------------------------------------------------
                    '   General Info tab
                    '-------------------------------------------------------------------
                ElseIf GeneralInfoTab.IsSelected Then
                    ' General Info has two stops, the header and CommentTextBox. A modified Tab
                    ' from the comment box returns to the header; otherwise Tab goes to the
                    ' comment box when it is not focused and back to the header when it is, so a
                    ' modified Tab from the header also lands in the comment box.
                    If Not Keyboard.Modifiers = ModifierKeys.None Then
                        If CommentTextBox.IsFocused = True Then
                            DelayedFocus(GeneralInfoTab)
                            e.Handled = True
                            Exit Sub
                        End If
                    End If
                    If e.Key = Key.Tab Then
                        If Not CommentTextBox.IsFocused Then
                            DelayedFocus(CommentTextBox)
                            e.Handled = True
                            Exit Sub
                        Else
                            DelayedFocus(GeneralInfoTab)
                            e.Handled = True
                            Exit Sub
                        End If
                    End If
                    '-------------------------------------------------------------------
                    '   Site Enrolment Tab
                    '-------------------------------------------------------------------
                ElseIf SiteEnrolmentTab.IsSelected Then
                    ' Only cells of editable columns are stops, and only cells present in the
                    ' visual tree when the key arrives. The check box list is used only to pick
                    ' the first stop when entering from the header.
                    Dim allVisibleCheckBoxes = SiteEnrolmentGridView.ChildrenOfType(Of CheckBox)()
                    Dim allVisibleCells As New ObservableCollection(Of GridViewCell)
                    For Each t In SiteEnrolmentGridView.ChildrenOfType(Of GridViewCell)()
                        If t.Column.IsReadOnly = False Then allVisibleCells.Add(t)
                    Next

                    If Not System.Windows.Input.Keyboard.Modifiers = ModifierKeys.None Then

                        ' Backward: the cell that is focused or holds focus sends focus to the
                        ' cell before it. If no cell above index 0 matches, i reaches 0 and focus
                        ' goes to the tab header.
                        For i = allVisibleCells.Count - 1 To 0 Step -1
                            If (allVisibleCells(i).IsFocused = True Or allVisibleCells(i).IsKeyboardFocusWithin = True) AndAlso i - 1 > -1 Then
                                ' Dont focus on the grid container...
                                If CType(allVisibleCells(i - 1), ContentControl).Content.GetType = GetType(CheckBox) Then
                                    DelayedFocus(CType(allVisibleCells(i - 1), ContentControl).Content)
                                    e.Handled = True
                                    Exit Sub
                                Else
                                    DelayedFocus(allVisibleCells(i - 1))
                                    e.Handled = True
                                    Exit Sub
                                End If
                            Else
                                If i = 0 Then
                                    DelayedFocus(SiteEnrolmentTab)
                                    e.Handled = True
                                    Exit Sub
                                End If
                            End If
                        Next
                    ElseIf e.Key = Key.Tab Then
                        If SiteEnrolmentTab.IsFocused Then
                            DelayedFocus(allVisibleCheckBoxes(0))
                        ElseIf SiteEnrolmentTab.IsKeyboardFocusWithin Then
                            ' Example: three editable cells with focus in cell 1 moves focus to
                            ' cell 2; with focus in cell 2 the scan reaches i = 2, where 3 >= 3,
                            ' and focus returns to the header.
                            For i = 0 To allVisibleCells.Count - 1
                                If (allVisibleCells(i).IsFocused = True Or allVisibleCells(i).IsKeyboardFocusWithin = True) AndAlso i + 1 < allVisibleCells.Count Then
                                    ' Dont focus on the grid container...
                                    If CType(allVisibleCells(i + 1), ContentControl).Content.GetType = GetType(CheckBox) Then
                                        DelayedFocus(CType(allVisibleCells(i + 1), ContentControl).Content)
                                    Else
                                        DelayedFocus(allVisibleCells(i + 1))
                                    End If
                                    e.Handled = True
                                    Exit Sub
                                Else
                                    If i + 1 >= allVisibleCells.Count Then
                                        DelayedFocus(SiteEnrolmentTab)
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' As with Credentials, this exit keeps the remaining branches from running for
                    ' this key.
                    Exit Sub
                    '-------------------------------------------------------------------
                    '   Transactions Tab
                    '-------------------------------------------------------------------
                ElseIf TransactionsTab.IsSelected Then

                    ' Tab from the Transactions header always goes to IsLiveCheckBox, with or
                    ' without a modifier.
                    If TransactionsTab.IsFocused Then
                        DelayedFocus(IsLiveCheckBox)
                        e.Handled = True
                        Exit Sub
                    End If

                    ' Loads of controls...
                    Dim includeNotFoundCheckBox As CheckBox = TransactionsTab.FindName("IncludeNotFound")
                    Dim transRefreshButton As Button = TransactionsTab.FindName("TransRefresh")
                    Dim transactionGrid As DataGrid = TransactionsTab.FindName("TransactionsGrid")

                    ' There are four fixed stops in this order. The grid counts as a single stop,
                    ' and its rows are reached through the selection made when it is entered.
                    Dim tabControls As New ObservableCollection(Of Object)
                    With tabControls
                        .Add(IsLiveCheckBox)
                        .Add(IncludeNotFound)
                        .Add(transRefreshButton)
                        .Add(transactionGrid)
                    End With

                    ' Backward: the stop that is focused or holds focus passes focus to the
                    ' previous stop, and the first stop passes it to the header. If focus is in
                    ' none of them, the key is left to WPF.
                    If Not System.Windows.Input.Keyboard.Modifiers = ModifierKeys.None Then
                        For i As Integer = 0 + (tabControls.Count - 1) To 0 Step -1
                            If tabControls(i).isfocused = True Or tabControls(i).iskeyboardfocuswithin = True Then
                                If i - 1 > -1 Then
                                    DelayedFocus(tabControls(i - 1))
                                    e.Handled = True
                                    Exit Sub
                                Else
                                    DelayedFocus(TransactionsTab)
                                    e.Handled = True
                                    Exit Sub
                                End If
                            End If
                        Next
                    ElseIf e.Key = Key.Tab Then
                        For i As Integer = 0 To tabControls.Count - 1
                            ' The other stops must hold focus themselves, but the DataGrid also
                            ' matches when focus is inside it, because focus then sits on a row or
                            ' cell. Tab from within the grid, the last stop, returns focus to the
                            ' header.
                            If tabControls(i).isfocused = True Or (tabControls(i).GetType Is GetType(DataGrid) AndAlso tabControls(i).iskeyboardfocuswithin) Then
                                If i + 1 < tabControls.Count Then
                                    DelayedFocus(tabControls(i + 1))
                                    ' Entering a grid that has rows selects its first row and
                                    ' focuses that row's container; an empty grid keeps the focus.
                                    If tabControls(i + 1).GetType Is GetType(DataGrid) AndAlso transactionGrid.HasItems Then
                                        tabControls(i + 1).selectedindex = 0
                                        DelayedFocus(transactionGrid.ItemContainerGenerator.ContainerFromIndex(0))
                                    End If
                                    e.Handled = True
                                    Exit Sub
                                Else
                                    DelayedFocus(TransactionsTab)
                                    e.Handled = True
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If

                    '-------------------------------------------------------------------
                    '   Visits tab
                    '-------------------------------------------------------------------
                ElseIf Visits.IsSelected Then
                    ' Tab from the Visits header always goes to ScheduleVisit, whatever modifier
                    ' is held.
                    If Visits.IsFocused Then
                        DelayedFocus(ScheduleVisit)
                        e.Handled = True
                        Exit Sub
                    End If
                    Dim scheduledVisitGridViewCells = ScheduledVisitsGridView.ChildrenOfType(Of GridViewCell)()
                    ' If the scheduled visits grid shows no cells, no list is built and Tab is
                    ' left to WPF.
                    If scheduledVisitGridViewCells.Count > 0 Then
                        ' Loads of controls...
                        Dim scheduleVisitButton As Button = Visits.FindName("ScheduleVisit")
                        Dim addAttendeeButton As Button = Visits.FindName("ShowAddAttendeePopUp")
                        Dim removeAttendeeButton = AttendeesGroupBox.ChildrenOfType(Of Button)()
                        Dim visitCommentTextBox As TextBox = Visits.FindName("Comment")

                        ' Stop order: schedule button, grid cells with content, comment box,
                        ' add-attendee button, then the buttons under AttendeesGroupBox whose
                        ' content text is "Remove". Named controls that FindName does not return
                        ' are left out.
                        Dim tabControls As New ObservableCollection(Of Object)
                        With tabControls
                            .Add(scheduleVisitButton)
                            For Each gridCell In scheduledVisitGridViewCells
                                If gridCell.Content IsNot Nothing Then
                                    .Add(gridCell)
                                End If
                            Next
                            If Not IsNothing(visitCommentTextBox) Then .Add(visitCommentTextBox)
                            If Not IsNothing(addAttendeeButton) Then .Add(addAttendeeButton)
                            If Not IsNothing(removeAttendeeButton) Then
                                For Each rButton In removeAttendeeButton
                                    If rButton.Content.ToString = "Remove" Then
                                        .Add(rButton)
                                    End If
                                Next
                            End If
                        End With

                        ' Backward: a RadSplitButton neighbour gets focus on its Content rather
                        ' than on itself. Reaching i = 0 without a match above it returns focus to
                        ' the Visits header.
                        If Not System.Windows.Input.Keyboard.Modifiers = ModifierKeys.None Then
                            For i As Integer = 0 + (tabControls.Count - 1) To 0 Step -1
                                If i - 1 > -1 Then
                                    If tabControls(i).isfocused = True Or tabControls(i).iskeyboardfocuswithin = True Then
                                        If tabControls(i - 1).GetType Is GetType(RadSplitButton) Then
                                            DelayedFocus(tabControls(i - 1).content)
                                            e.Handled = True
                                            Exit Sub
                                        Else
                                            DelayedFocus(tabControls(i - 1))
                                            e.Handled = True
                                            Exit Sub
                                        End If
                                    End If
                                Else
                                    DelayedFocus(Visits)
                                    e.Handled = True
                                    Exit Sub
                                End If
                            Next
                        ElseIf e.Key = Key.Tab Then
                            For i As Integer = 0 To tabControls.Count - 1
                                If tabControls(i).isfocused = True Or tabControls(i).iskeyboardfocuswithin = True Then
                                    If i + 1 < tabControls.Count Then
                                        ' Forward: the next stop is used only when its Visibility
                                        ' is Visible. If it is hidden, neither branch runs and the
                                        ' scan continues, normally ending with the key unhandled;
                                        ' the last stop sends focus back to the header.
                                        If tabControls(i + 1).GetType Is GetType(RadSplitButton) AndAlso tabControls(i + 1).visibility = Visibility.Visible Then
                                            DelayedFocus(tabControls(i + 1).content)
                                            e.Handled = True
                                            Exit Sub
                                        ElseIf (i + 1 < tabControls.Count) AndAlso tabControls(i + 1).visibility = Visibility.Visible Then
                                            DelayedFocus(tabControls(i + 1))
                                            e.Handled = True
                                            Exit Sub
                                        End If
                                    Else
                                        DelayedFocus(Visits)
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#End Region

End Class
