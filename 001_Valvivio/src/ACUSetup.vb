' Gives the hardware setup page its own keyboard handling from one key handler. Enter or Space
' presses the button in a focused grid cell, arrow keys step the selection of a focused tab strip,
' expander list or combo box, Space opens combo boxes, Enter or Space clicks buttons, and Tab or
' Shift+Tab follow a hand-built order inside the ACUs tab. For Tab, the branch for the current ACU
' setup tab finds its controls by XAML name with FindName or by walking the visual tree with the
' Telerik ChildrenOfType helpers. It lists them in focus order, finds the entry that holds focus
' and passes the next entry to DelayedFocus, and setting e.Handled keeps WPF's own handling of the
' key from acting as well. The lists are rebuilt on every key press, so they follow the current
' visibility, enabled state, communication type and realized grid rows, and because many members
' are called on Object through late binding, the XAML names and control types used here must stay
' as written.
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Expression.Encoder.Devices
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.ImageEditor.StylusTools
Imports Telerik.Windows.Controls.ScheduleView.Calendar
Imports Valvivio.Aurora.View.Controls
Imports Valvivio.Aurora.DataAccess.DEPENDENCIES.ICAEntities
Imports System.Collections.ObjectModel
Imports System.Linq
Imports Valvivio.Aurora.Model.ICAEntities

Partial Public Class HardwareSetup
    Inherits Page
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Handles a key press on the page. The checks below are separate If blocks, so one key passes
    ''' through each of them in turn. Source types are compared with GetType =, an exact match, so a
    ''' control derived from one of the tested types does not match.
    ''' </summary>
    Private Sub HardwareSetup_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)

        ' Enter or Space in a Telerik grid cell presses the button inside that cell.
        ' OriginalSource is typed Object, so Column.DataControl is resolved at run time and yields
        ' the RadGridView that owns the cell's column.
        If e.OriginalSource.GetType = GetType(Telerik.Windows.Controls.GridView.GridViewCell) Then
            If e.Key = Key.Enter Or e.Key = Key.Space Then
                Dim gridView As Telerik.Windows.Controls.RadGridView = e.OriginalSource.Column.DataControl
                ' ChildrenOfType walks the grid's whole visual tree, so buttons in every realized
                ' row are visited; when the focused cell holds no button, nothing runs here.
                For Each element As Button In gridView.ChildrenOfType(Of Button)()
                    ' Only a button whose enclosing cell holds keyboard focus triggers a
                    ' delete; a button outside the cells (row details, the grid's own) is
                    ' passed over. e.Handled is left unset, so the key keeps routing after the
                    ' delete.
                    If Telerik.Windows.Controls.ParentOfTypeExtensions.ParentOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)(element)?.IsKeyboardFocusWithin Then
                        ' The key presses the button: its command runs with the row as its
                        ' CommandParameter (DeleteHardwareCommand on the All tab's grids, the
                        ' grid's DeleteIORule on an I/O rule row).
                        element.Command.Execute(element.CommandParameter)
                    End If
                Next
            End If
        End If

        ' The blocks inside test the source type and the key themselves, so only the four arrow
        ' keys on a focused TabItem or Expander take effect here.
        If (e.Key = Key.Left Or e.Key = Key.Right) Or Key.Up Or Key.Down Then
            ' On a focused TabItem, Left or Up selects the previous tab and Right or Down the next
            ' one; Parent is the owning TabControl, reached by late binding. At either end the
            ' index is left alone and e.Handled stays False, so WPF handles the key: with seven
            ' tabs at index 6, Right tests 6 + 1 < 7, which fails.
            If e.OriginalSource.GetType = GetType(TabItem) Then
                If (e.Key = Key.Left Or e.Key = Key.Up) Then
                    Dim _parent As Object = e.OriginalSource.Parent
                    If _parent.selectedIndex - 1 > -1 Then 'if we're not at the top.
                        _parent.SelectedIndex -= 1 'move the selection up
                        e.Handled = True
                    End If
                ElseIf (e.Key = Key.Right Or e.Key = Key.Down) Then
                    Dim _parent As Object = e.OriginalSource.Parent
                    ' Late-bound calls ignore the case of member names, so selectedindex here and
                    ' SelectedIndex on the next line reach the same property.
                    If _parent.selectedindex + 1 < _parent.Items.Count Then
                        _parent.SelectedIndex += 1 'move the selection down
                        e.Handled = True
                    End If
                End If
            End If
            ' A focused Expander is taken to sit inside a ListBox: Down and Up change that
            ' ListBox's SelectedIndex, found by walking visual parents upward from the expander's
            ' parent. Left and Right do nothing on an expander, and at the first or last item the
            ' key is not handled.
            If e.OriginalSource.GetType = GetType(Expander) Then
                If (e.Key = Key.Down) Then
                    Dim _listBox = ParentOfTypeExtensions.GetVisualParent(Of ListBox)(VisualTreeHelper.GetParent(e.OriginalSource))
                    If _listBox.SelectedIndex + 1 < _listBox.Items.Count Then
                        _listBox.SelectedIndex += 1
                        e.Handled = True 'this marks the event as handled so that the view doesnt scroll down
                    End If
                ElseIf (e.Key = Key.Up) Then
                    Dim _listBox = ParentOfTypeExtensions.GetVisualParent(Of ListBox)(VisualTreeHelper.GetParent(e.OriginalSource))
                    If _listBox.SelectedIndex - 1 >= 0 Then
                        _listBox.SelectedIndex -= 1
                        e.Handled = True
                    End If
                End If
            End If

        End If
        ' Space on a focused ComboBox or RadComboBox flips IsDropDownOpen through late binding, so
        ' the same line serves both control types; handling the key keeps the control from also
        ' getting the Space.
        If (e.OriginalSource.GetType = GetType(ComboBox) Or e.OriginalSource.GetType = GetType(Telerik.Windows.Controls.RadComboBox)) AndAlso e.Key = Key.Space Then
            e.OriginalSource.IsDropDownOpen = Not e.OriginalSource.IsDropDownOpen
            e.Handled = True
        End If
        ' With focus on an item inside an open drop-down, ItemsControlFromItemContainer gives the
        ' owning ComboBox. Space toggles the drop-down, and Up or Down change SelectedIndex
        ' directly, so the selection itself moves, not just focus among items. Up at index 0 and
        ' Down at the last index are not handled and fall to WPF.
        If e.OriginalSource.GetType = GetType(ComboBoxItem) Then
            If (e.Key = Key.Space) Then
                Dim combo As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                combo.IsDropDownOpen = Not combo.IsDropDownOpen
                e.Handled = True
            End If
            If e.Key = Key.Up Then
                Dim combo As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                If combo.SelectedIndex - 1 >= 0 Then
                    combo.SelectedIndex -= 1
                    e.Handled = True
                End If
            End If
            If e.Key = Key.Down Then
                Dim combo As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                If combo.SelectedIndex + 1 < combo.Items.Count Then
                    combo.SelectedIndex += 1
                    e.Handled = True
                End If
            End If
        End If
        ' Enter or Space on a Button raises the routed Click event directly on it and runs the
        ' Command bound to it, as the button's own OnClick does.
        If e.OriginalSource.GetType = GetType(Button) Then
            If e.Key = Key.Enter Or e.Key = Key.Space Then
                Dim btn As Button = CType(e.OriginalSource, Button)
                ' ClickEvent is raised on the button with the button as its source, so Click
                ' handlers on the button and on its ancestors run.
                Dim evnt = ButtonBase.ClickEvent
                Dim clickevent = New RoutedEventArgs(evnt, btn)
                btn.RaiseEvent(clickevent)
                ' The command receives the button's own CommandParameter, the same value the
                ' grid-cell path at the top passes.
                If btn.Command IsNot Nothing Then btn.Command.Execute(btn.CommandParameter)
                ' e is marked handled, so the button does not click a second time on the key.
                e.Handled = True
            End If
        End If

        ' Tab and Shift+Tab are handled only while the ACUs tab shows, per setup tab index: 0
        ' panel, 1 doors and readers, 2 outputs, 3 inputs, 4 I/O boards, 5 rules, 6 panel
        ' information. The elevators branch tests PanelTabs index 2, the Door Group tab, so it
        ' is never reached.
        If e.Key = Key.Tab AndAlso PanelTabs.SelectedItem Is ACUsTab Then
            ' Panel setup order: seven common fields, then the fields of the chosen link type
            ' appended from one of the three sub-lists. For SelectedIndex 1 (TCP) the order is
            ' Name, Serial number, Password, Status, GeoZone, Location, Communication, ComPort,
            ' IP, Comms server, Ping, eleven entries; any other index, such as -1 with nothing
            ' chosen, leaves only the first seven.
            If ACUSetupTab.SelectedIndex = 0 Then 'Panel setup
                Dim ACUPanel As New ObservableCollection(Of Object)
                Dim ACUPanelRS485 = New ObservableCollection(Of Object)
                Dim ACUPanelNIC = New ObservableCollection(Of Object)
                Dim ACUPanelDUN = New ObservableCollection(Of Object)

                ' Each control is found by its XAML name in AcuPanelSetup's namescope, so these
                ' names must match the XAML.
                Dim NameTextBox = CType(AcuPanelSetup.FindName("NameTextBox"), TextBox)
                Dim SerialNumberTextBox = CType(AcuPanelSetup.FindName("SerialNumberTextBox"), TextBox)
                Dim PasswordTextBox = CType(AcuPanelSetup.FindName("PasswordTextBox"), TextBox)
                Dim ThePanelStatus = CType(AcuPanelSetup.FindName("ThePanelStatus"), ComboBox)
                Dim GeoZoneComboBox = CType(AcuPanelSetup.FindName("GeoZoneComboBox"), ComboBox)
                Dim LocationTextBox = CType(AcuPanelSetup.FindName("LocationTextBox"), TextBox)
                Dim CommunicationComboBox = CType(AcuPanelSetup.FindName("CommunicationComboBox"), ComboBox)
                Dim BaudComboBox = CType(AcuPanelSetup.FindName("BaudComboBox"), ComboBox)
                Dim IPTextBox = CType(AcuPanelSetup.FindName("IPTextBox"), TextBox)
                Dim ReverseComboBox = CType(AcuPanelSetup.FindName("ReverseComboBox"), ComboBox)
                Dim ComPortTextBox = CType(AcuPanelSetup.FindName("ComPortTextBox"), TextBox)
                Dim CommsServerComboBox = CType(AcuPanelSetup.FindName("CommsServerComboBox"), ComboBox)
                Dim PingPanel = CType(AcuPanelSetup.FindName("PingPanel"), Button)
                Dim ClearMasterPanel = CType(AcuPanelSetup.FindName("ClearMasterPanel"), Button)
                Dim TargetIPTextBox = CType(AcuPanelSetup.FindName("TargetIPTextBox"), TextBox)
                Dim FailureComsIPTextBox = CType(AcuPanelSetup.FindName("FailureComsIPTextBox"), TextBox)

                ACUPanel.Add(NameTextBox)
                ACUPanel.Add(SerialNumberTextBox)
                ACUPanel.Add(PasswordTextBox)
                ACUPanel.Add(ThePanelStatus)
                ACUPanel.Add(GeoZoneComboBox)
                ACUPanel.Add(LocationTextBox)
                ACUPanel.Add(CommunicationComboBox)

                ' ComPortTextBox and CommsServerComboBox sit in more than one sub-list, but only
                ' one sub-list is appended, so each control appears at most once in the final
                ' order.
                ACUPanelRS485.Add(BaudComboBox)
                ACUPanelRS485.Add(ComPortTextBox)
                ACUPanelRS485.Add(CommsServerComboBox)

                ACUPanelNIC.Add(ComPortTextBox)
                ACUPanelNIC.Add(IPTextBox)
                ACUPanelNIC.Add(CommsServerComboBox)
                ACUPanelNIC.Add(PingPanel)

                ACUPanelDUN.Add(ComPortTextBox)
                ACUPanelDUN.Add(ReverseComboBox)
                ACUPanelDUN.Add(ClearMasterPanel)
                ACUPanelDUN.Add(TargetIPTextBox)
                ACUPanelDUN.Add(FailureComsIPTextBox)
                ACUPanelDUN.Add(CommsServerComboBox)

                ' The index picks the link type as the case labels mark: 0 RS, 1 TCP, 2 DUN.
                Select Case CommunicationComboBox.SelectedIndex
                    Case 0 'RS
                        For Each element In ACUPanelRS485
                            ACUPanel.Add(element)
                        Next
                    Case 1 'TCP
                        For Each element In ACUPanelNIC
                            ACUPanel.Add(element)
                        Next
                    Case 2 'DUN
                        For Each element In ACUPanelDUN
                            ACUPanel.Add(element)
                        Next
                End Select

                ' Modifiers is read live from the keyboard, not from e; And with
                ' ModifierKeys.Shift gives a nonzero value, taken as True, whenever Shift is held,
                ' whatever other modifiers are also down.
                If Keyboard.Modifiers And ModifierKeys.Shift Then

                    ' Shift+Tab on the Panel tab header wraps to the last entry of the list, for
                    ' TCP the Ping button.
                    If ACUPanelSetupTab.IsFocused Then
                        DelayedFocus(ACUPanel(ACUPanel.Count - 1))
                        e.Handled = True
                        Exit Sub
                    End If
                    ' Matching uses IsFocused, which is true only for the element itself, so focus
                    ' inside part of a control's template does not match and the key falls through
                    ' unhandled. With the TCP list, focus on IP (index 8) moves to ComPort (index
                    ' 7). Focus ends on ACUSetupTab.Items(0), the Panel tab header, when the
                    ' focused entry is the first one or its predecessor is not Visible.
                    For i As Integer = ACUPanel.Count - 1 To 0 Step -1
                        If ACUPanel(i).IsFocused = True Then
                            If ((i - 1) > -1) Then
                                If ACUPanel(i - 1).visibility = Visibility.Visible Then
                                    DelayedFocus(ACUPanel(i - 1))
                                    e.Handled = True
                                    Exit Sub
                                Else
                                    ACUSetupTab.Items(1).focus()
                                    e.Handled = True
                                End If
                            End If
                            ACUSetupTab.Items(0).focus()
                            e.Handled = True
                            Exit Sub
                        End If
                    Next

                ElseIf e.Key = Key.Tab Then
                    ' Tab on the Panel tab header enters the list at the name box.
                    If ACUPanelSetupTab.IsFocused Then
                        DelayedFocus(NameTextBox)
                        e.Handled = True
                        Exit Sub
                    End If
                    ' The forward mirror of the Shift loop: with the TCP list, Tab on Ping (index
                    ' 10, the last) finds no index 11 and sends focus to the Panel tab header, as
                    ' does a successor that is not Visible.
                    For i As Integer = 0 To ACUPanel.Count - 1 Step 1
                        If ACUPanel(i).IsFocused = True Then
                            If ((i + 1) < ACUPanel.Count) Then
                                If ACUPanel(i + 1).visibility = Visibility.Visible Then
                                    DelayedFocus(ACUPanel(i + 1))
                                    e.Handled = True
                                    Exit Sub
                                Else
                                    ACUSetupTab.Items(1).focus()
                                    e.Handled = True
                                End If
                            End If
                            ACUSetupTab.Items(0).focus()
                            e.Handled = True
                            Exit Sub
                        End If
                    Next
                End If

            ElseIf ACUSetupTab.SelectedIndex = 1 Then 'Doors setup
                ' The active door is the first expander that is expanded or focused. With none
                ' (no doors, or all collapsed) the key is left to WPF.
                Dim doorExpanders = doorsSetup.ChildrenOfType(Of Expander)()
                Dim expander As Expander = Nothing
                For Each Item As Expander In doorExpanders
                    If Item.IsExpanded OrElse Item.IsFocused Then
                        expander = Item
                        Exit For
                    End If
                Next
                If expander Is Nothing Then Exit Sub

                ' A door picked only because its header has focus is expanded before its content
                ' is searched.
                If expander.IsExpanded = False Then
                    expander.IsExpanded = True
                End If
                ' The first TabControl under the expander holds the door's inner tabs: index 0
                ' shows the door parameters and index 1 the reader set-up handled further down.
                ' Focus on a ListBoxItem selects this parameters branch whatever inner tab is
                ' shown.
                Dim tabControl As TabControl = expander.FindChildByType(Of TabControl)()
                Dim ACUPanel As New ObservableCollection(Of Object)
                If tabControl.SelectedIndex = 0 Or e.OriginalSource.GetType = GetType(ListBoxItem) Then 'TabItem "DoorParametersSection"
                    Dim expanderTabs As New ObservableCollection(Of Object)

                    Dim tabItem = CType(tabControl.FindName("DoorParametersSection"), TabItem)
                    Dim tabExpanders = tabItem.ChildrenOfType(Of Expander)()
                    Dim dualCustody = CType(tabControl.FindName("DoorDualCustodyParameters"), TabItem)
                    Dim DoorNameTextBox = CType(tabItem.FindName("DoorNameTextBox"), TextBox)
                    Dim OperationModeComboBox = CType(tabItem.FindName("OperationModeComboBox"), ComboBox)
                    Dim RelayUnlockTimeComboBox = CType(tabItem.FindName("RelayUnlockTimeComboBox"), ComboBox)
                    Dim ForcedEntryOutputComboBox = CType(tabItem.FindName("ForcedEntryOutputComboBox"), ComboBox)
                    Dim AccessibilityTimerComboBox = CType(tabItem.FindName("AccessibilityTimerComboBox"), ComboBox)
                    Dim DoorHeldOpenComboBox = CType(tabItem.FindName("DoorHeldOpenComboBox"), FrameworkElement)
                    Dim AccessibilityDoorHeldComboBox = CType(tabItem.FindName("AccessibilityDoorHeldComboBox"), ComboBox)
                    Dim AlarmHeldOpenComboBox = CType(tabItem.FindName("AlarmHeldOpenComboBox"), ComboBox)
                    ' The reader grid and the anti-passback controls come from doorsSetup's own
                    ' namescope, not from inside the chosen expander.
                    Dim ReaderSetup = CType(doorsSetup.FindName("DoorReaderAssignmentGrid"), Telerik.Windows.Controls.RadGridView)
                    Dim readerAssignmentCells = ReaderSetup.ChildrenOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)()
                    Dim apModeComboBox As Object = doorsSetup.FindName("AntiPassbackModeComboBox")
                    Dim apBegGroupComboBox As Object = doorsSetup.FindName("apBegGroupComboBox")
                    Dim apEndGroupComboBox As Object = doorsSetup.FindName("apEndGroupComboBox")
                    Dim apClearGroupComboBox As Object = doorsSetup.FindName("ClearGroupRange")
                    Dim apTimeValuesComboBox = doorsSetup.FindName("apTimeValuesComboBox")
                    Dim apGlobalExecAccessCheckBox As Object = doorsSetup.FindName("GlobalExecAccessCheckBox")
                    ' Forward order: the expander, the inner tab item in view (the parameters tab
                    ' when index 0 is selected, otherwise the dual custody tab), eight door
                    ' fields, the editable cells of the reader grid, the anti-passback fields, and
                    ' the time-values combo last.
                    expanderTabs.Add(expander)
                    If tabControl.SelectedIndex = 0 Then
                        expanderTabs.Add(tabItem)
                    Else
                        expanderTabs.Add(dualCustody)
                    End If
                    expanderTabs.Add(DoorNameTextBox)
                    expanderTabs.Add(OperationModeComboBox)
                    expanderTabs.Add(RelayUnlockTimeComboBox)
                    expanderTabs.Add(ForcedEntryOutputComboBox)
                    expanderTabs.Add(AccessibilityTimerComboBox)
                    expanderTabs.Add(DoorHeldOpenComboBox)
                    expanderTabs.Add(AccessibilityDoorHeldComboBox)
                    expanderTabs.Add(AlarmHeldOpenComboBox)
                    For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In readerAssignmentCells
                        If cell.DataColumn.IsReadOnly = False Then
                            expanderTabs.Add(cell)
                        End If
                    Next
                    expanderTabs.Add(apModeComboBox)
                    expanderTabs.Add(apBegGroupComboBox)
                    expanderTabs.Add(apEndGroupComboBox)
                    expanderTabs.Add(apClearGroupComboBox)
                    expanderTabs.Add(apGlobalExecAccessCheckBox)

                    ' SelectedValue is compared with the enum through late binding; the
                    ' time-values combo joins the order only in Timed mode.
                    If apModeComboBox.SelectedValue = Enums.AntiPassbackMode.Timed Then
                        expanderTabs.Add(apTimeValuesComboBox)
                    End If

                    If Keyboard.Modifiers And ModifierKeys.Shift Then

                        ' Shift+Tab on the Doors tab header puts focus on the door's expander.
                        If DoorsSetupTab.IsFocused Then
                            expander.Focus()
                            e.Handled = True
                            Exit Sub
                        End If

                        ' Shift+Tab works on the list reversed and filtered to entries that are
                        ' Visible and enabled, with grid cells kept whatever their state. Stepping
                        ' forward in the reversed list moves backward through the controls, so
                        ' entry i + 1 is the control before the focused one.
                        If tabControl.SelectedIndex = 0 Then
                            For Each element In expanderTabs.Reverse.Where(Function(t) (t.visibility = Visibility.Visible AndAlso t.isEnabled) OrElse t.GetType = GetType(Telerik.Windows.Controls.GridView.GridViewCell))
                                ACUPanel.Add(element)
                            Next

                            For i As Integer = 0 To ACUPanel.Count - 1 Step 1
                                If ACUPanel(i).isFocused = True Then
                                    ' Only entries with i + 1 below Count - 1 are used as targets.
                                    ' With 20 filtered entries, focus at i = 17 moves to entry 18;
                                    ' when the loop reaches i = 18 without a match, the Else below
                                    ' sends focus to the selected setup tab header, so the last
                                    ' two reversed entries, the tab item and the expander, are not
                                    ' reached by this loop.
                                    If (((i + 1) < ACUPanel.Count - 1)) Then
                                        DelayedFocus(ACUPanel(i + 1))
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                End If
                                If ((i + 1 < ACUPanel.Count - 1)) Then
                                    Try
                                        ' IsKeyboardFocusWithin also catches focus inside an
                                        ' entry, such as an editor within a grid cell; an
                                        ' exception from the late-bound call is swallowed and the
                                        ' scan goes on.
                                        If ACUPanel(i).IsKeyboardFocusWithin = True Then
                                            DelayedFocus(ACUPanel(i + 1))
                                            e.Handled = True
                                            Exit Sub
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Else
                                    ACUSetupTab.SelectedItem.focus()
                                    e.Handled = True
                                    Exit Sub
                                End If
                            Next
                        End If
                        ' Shift+Tab is marked handled even when no entry matched, so WPF's own
                        ' reverse traversal never runs on the door parameters.
                        e.Handled = True

                    ElseIf e.Key = Key.Tab Then
                        ' The first ToggleButton under the inner tab control is added as the last
                        ' Tab stop of the parameters order.
                        Dim expanderToggleButton = tabControl.FindChildByType(Of ToggleButton)()
                        ' Before the list is consulted, Tab on the Doors tab header (item 1) goes
                        ' to the expander, and Tab on the expander goes to the first inner tab
                        ' item.
                        If ACUSetupTab.Items(1).isfocused = True Then '1 = Doors setup tab
                            DelayedFocus(expander)
                            e.Handled = True
                            Exit Sub
                        Else

                            If expander.IsFocused Then
                                DelayedFocus(tabControl.Items(0))
                                e.Handled = True
                                Exit Sub
                            End If
                        End If


                        If tabControl.SelectedIndex = 0 Then

                            expanderTabs.Add(expanderToggleButton)
                            For Each element In expanderTabs
                                ACUPanel.Add(element)
                            Next
                            ' For the focused entry, Tab moves to the next entry only if it is
                            ' Visible and enabled; otherwise the loop goes on without a move.
                            ' Focus on the last entry goes back to the Doors tab header. When
                            ' focus is inside the reader grid, its current cell stands in for the
                            ' focused entry and Tab moves to the entry after it, or to the Doors
                            ' tab header if that entry is disabled.
                            For i As Integer = 0 To ACUPanel.Count - 1 Step 1
                                If ACUPanel(i).IsFocused = True Then
                                    If (((i + 1) < ACUPanel.Count)) Then
                                        If (ACUPanel(i + 1).visibility = Visibility.Visible AndAlso ACUPanel(i + 1).isEnabled = True) Then
                                            'the element has to be VISIBLE and ENABLED!
                                            DelayedFocus(ACUPanel(i + 1))
                                            e.Handled = True
                                            Exit Sub
                                        End If
                                    Else
                                        ACUSetupTab.Items(1).focus()
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                Else
                                    If ReaderSetup.IsKeyboardFocusWithin = True AndAlso ACUPanel(i).GetType = GetType(Telerik.Windows.Controls.GridView.GridViewCell) AndAlso ACUPanel(i).isCurrent = True Then
                                        If ACUPanel(i + 1).isEnabled = False AndAlso ACUPanel(i).GetType = GetType(Telerik.Windows.Controls.GridView.GridViewCell) Then

                                            ACUSetupTab.Items(1).focus()
                                            e.Handled = True
                                            Exit Sub
                                        End If
                                        DelayedFocus(ACUPanel(i + 1))
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                            ' With no match, focus goes to the door's parameters tab item.
                            If e.Handled = False Then
                                DelayedFocus(tabItem)
                                e.Handled = True
                                Exit Sub
                            End If
                        End If

                    End If
                ElseIf tabControl.SelectedIndex = 1 Or e.OriginalSource.GetType = GetType(ListBoxItem) Then 'Reader setup
                    Dim readerTabs As New ObservableCollection(Of Object)
                    Dim readerGroup As Object = doorsSetup.FindName("ReaderAssignmentGroupBox")
                    ' Here the reader grid is found through ReaderAssignmentGroupBox rather than
                    ' on doorsSetup directly.
                    Dim ReaderSetup = CType(readerGroup.FindName("DoorReaderAssignmentGrid"), Telerik.Windows.Controls.RadGridView)
                    Dim assignedDoorComboBox As Object = readerGroup.FindName("AssignedDoorComboBox")
                    Dim directionComboBox As Object = readerGroup.FindName("DirectionComboBox")
                    Dim antiPassbackComboBox As Object = readerGroup.FindName("AntiPassbackCheckBox")
                    Dim RTECheckBox = readerGroup.FindName("RTECheckBox")
                    Dim dualCustody = tabControl.FindName("DoorDualCustodyParameters")
                    Dim readerAssignmentCells = ReaderSetup.ChildrenOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)()
                    Dim firmwareCheckBox = expander.FindChildByType(Of CheckBox)()
                    Dim readers = expander.ChildrenOfType(Of ComboBox)()
                    Dim readerButtons = expander.ChildrenOfType(Of Button)()
                    ' Combos and buttons are taken by position in the order ChildrenOfType returns
                    ' them, so the expander must hold at least ten ComboBoxes and three Buttons,
                    ' and their place in the visual tree decides which one becomes
                    ' readerComboBox1.
                    Dim readerComboBox1 = readers(0)
                    Dim readerComboBox2 = readers(1)
                    Dim readerComboBox3 = readers(2)
                    Dim readerComboBox4 = readers(3)
                    Dim readerComboBox5 = readers(4)
                    Dim readerComboBox6 = readers(5)
                    Dim readerComboBox7 = readers(6)
                    Dim readerComboBox8 = readers(7)
                    Dim readerComboBox9 = readers(8)
                    Dim readerComboBox10 = readers(9)
                    Dim readerButton1 = readerButtons(0)
                    Dim readerButton2 = readerButtons(1)
                    Dim readerButton3 = readerButtons(2)
                    Dim apModeComboBox As Object = doorsSetup.FindName("AntiPassbackModeComboBox")
                    Dim apBegGroupComboBox As Object = doorsSetup.FindName("apBegGroupComboBox")
                    Dim apEndGroupComboBox As Object = doorsSetup.FindName("apEndGroupComboBox")
                    Dim apClearGroupComboBox As Object = doorsSetup.FindName("ClearGroupRange")
                    Dim apTimeValuesComboBox = doorsSetup.FindName("apTimeValuesComboBox")
                    Dim apGlobalExecAccessCheckBox As Object = doorsSetup.FindName("GlobalExecAccessCheckBox")

                    readerTabs.Add(dualCustody)
                    readerTabs.Add(firmwareCheckBox)
                    readerTabs.Add(readerComboBox1)
                    readerTabs.Add(readerComboBox2)
                    readerTabs.Add(readerComboBox3)
                    readerTabs.Add(readerComboBox4)
                    readerTabs.Add(readerComboBox5)
                    readerTabs.Add(readerComboBox6)
                    readerTabs.Add(readerButton1)
                    readerTabs.Add(readerComboBox7)
                    readerTabs.Add(readerComboBox8)
                    readerTabs.Add(readerButton2)
                    readerTabs.Add(readerComboBox9)
                    readerTabs.Add(readerComboBox10)
                    readerTabs.Add(readerButton3)
                    For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In readerAssignmentCells
                        If cell.DataColumn.IsReadOnly = False Then
                            readerTabs.Add(cell)
                        End If
                    Next
                    readerTabs.Add(apModeComboBox)
                    readerTabs.Add(apBegGroupComboBox)
                    readerTabs.Add(apEndGroupComboBox)
                    readerTabs.Add(apClearGroupComboBox)
                    readerTabs.Add(apGlobalExecAccessCheckBox)
                    If apModeComboBox.SelectedValue = Enums.AntiPassbackMode.Timed Then
                        readerTabs.Add(apTimeValuesComboBox)
                    End If

                    ' Shift+Tab uses the same reversed, filtered list and the same focused and
                    ' focus-within tests as on the parameters tab, but with no fall-back to the
                    ' tab header; while the reader tab is shown the key is always marked handled.
                    If Keyboard.Modifiers And ModifierKeys.Shift Then
                        If DoorsSetupTab.IsFocused Then
                            expander.Focus()
                            e.Handled = True
                            Exit Sub
                        End If
                        If tabControl.SelectedIndex = 1 Then
                            For Each element In readerTabs.Reverse.Where(Function(t) (t.visibility = Visibility.Visible AndAlso t.isEnabled) OrElse t.GetType = GetType(Telerik.Windows.Controls.GridView.GridViewCell))
                                ACUPanel.Add(element)
                            Next

                            For i As Integer = 0 To ACUPanel.Count - 1 Step 1
                                If ACUPanel(i).isFocused = True Then
                                    If (((i + 1) < ACUPanel.Count - 1)) Then
                                        DelayedFocus(ACUPanel(i + 1))
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                End If
                                Try
                                    If ACUPanel(i).IsKeyboardFocusWithin = True Then
                                        DelayedFocus(ACUPanel(i + 1))
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                            e.Handled = True
                        End If

                    ElseIf e.Key = Key.Tab Then
                        ' Tab on the Doors tab header goes to the expander, and Tab on the
                        ' expander goes to the dual custody tab item.
                        If DoorsSetupTab.IsFocused Then
                            expander.Focus()
                            e.Handled = True
                            Exit Sub
                        Else

                            If expander.IsFocused Then
                                dualCustody.focus()
                                e.Handled = True
                                Exit Sub
                            End If
                        End If
                        If tabControl.SelectedIndex = 1 Then
                            For Each element In readerTabs
                                ACUPanel.Add(element)
                            Next
                            ' While the reader grid does not hold focus, the focused entry hands
                            ' Tab on by two rules: a next entry that is Visible and enabled takes
                            ' focus; a next entry that is Visible but disabled starts a scan for
                            ' the first enabled entry after it. With reader combo 5 focused, combo
                            ' 6 disabled and button 1 enabled, the scan from j = i passes combo 6
                            ' and focuses button 1.
                            For i As Integer = 0 To ACUPanel.Count - 1 Step 1
                                If ((i + 1) < ACUPanel.Count) AndAlso (ACUPanel(i + 1).visibility = Visibility.Visible) _
                                    AndAlso (ACUPanel(i + 1).isEnabled = True) _
                                    AndAlso Not ReaderSetup.IsKeyboardFocusWithin AndAlso ACUPanel(i).isFocused = True Then
                                    DelayedFocus(ACUPanel(i + 1))
                                    e.Handled = True
                                    Exit Sub
                                ElseIf ((i + 1) < ACUPanel.Count) _
                                    AndAlso (ACUPanel(i + 1).visibility = Visibility.Visible) _
                                    AndAlso (ACUPanel(i + 1).isEnabled = False) _
                                    AndAlso Not ReaderSetup.IsKeyboardFocusWithin AndAlso ACUPanel(i).isfocused = True Then
                                    For j As Integer = i To ACUPanel.Count - 1
                                        If ((j + 1) < ACUPanel.Count) AndAlso (ACUPanel(j + 1).isEnabled = True) Then
                                            DelayedFocus(ACUPanel(j + 1))
                                            e.Handled = True
                                            Exit Sub
                                        End If
                                    Next
                                Else
                                    ' Inside the reader grid the current cell stands for the
                                    ' focus: Tab goes to the entry after it, or to the Doors tab
                                    ' header when that entry is disabled. With focus outside the
                                    ' grid, reaching the last index without a match sends focus to
                                    ' the selected setup tab header.
                                    If ReaderSetup.IsKeyboardFocusWithin Then
                                        If ACUPanel(i).GetType = GetType(Telerik.Windows.Controls.GridView.GridViewCell) AndAlso ACUPanel(i).isCurrent = True Then
                                            If ACUPanel(i + 1).isEnabled = False AndAlso ACUPanel(i).GetType = GetType(Telerik.Windows.Controls.GridView.GridViewCell) Then
                                                ACUSetupTab.Items(1).focus()
                                                e.Handled = True
                                                Exit Sub
                                            End If
                                            DelayedFocus(ACUPanel(i + 1))
                                            e.Handled = True
                                            Exit Sub
                                        End If
                                    ElseIf i = ACUPanel.Count - 1 Then
                                        ACUSetupTab.SelectedItem.focus()
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If

                    End If
                End If
            ElseIf ACUSetupTab.SelectedIndex = 2 Then 'Auxiliary outputs
                ' Tab order is the grid's editable cells in visual order. Only cells now in
                ' the visual tree are found, so rows the grid has not realized are not in the
                ' order. With no cell the key is left to WPF.
                Dim auxOutputs As AuxiliaryOutputsSetup = auxiliaryOutputsSetup
                Dim AuxOutputGrid = CType(auxOutputs.FindName("AuxiliaryOutputsSetupGrid"), Telerik.Windows.Controls.RadGridView)
                Dim AuxOutputCells = New ObservableCollection(Of Telerik.Windows.Controls.GridView.GridViewCell)
                For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In AuxOutputGrid.ChildrenOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)()
                    If cell.Column.IsReadOnly = False Then
                        AuxOutputCells.Add(cell)
                    End If
                Next
                If AuxOutputCells.Count = 0 Then Exit Sub

                ' Shift+Tab matches by IsKeyboardFocusWithin, so focus in a cell's editor counts;
                ' the cell before it in visual order takes focus. Focus within the first cell, the
                ' last one reversed, returns to the Outputs tab header, and when no cell holds
                ' focus the key is left unhandled.
                If Keyboard.Modifiers And ModifierKeys.Shift Then
                    Dim AuxCellsReversed = New ObservableCollection(Of Telerik.Windows.Controls.GridView.GridViewCell)
                    For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In AuxOutputCells.Reverse.Where(Function(t) (t.Column.IsReadOnly = False))
                        AuxCellsReversed.Add(cell)
                    Next
                    For i As Integer = 0 To AuxCellsReversed.Count - 1 Step 1
                        If AuxCellsReversed(i).IsKeyboardFocusWithin = True Then
                            If (((i + 1) < AuxCellsReversed.Count)) Then
                                DelayedFocus(AuxCellsReversed(i + 1))
                                e.Handled = True
                                Exit Sub
                            Else
                                ACUSetupTab.SelectedItem.focus()
                                e.Handled = True
                                Exit Sub
                            End If
                        End If
                    Next
                ElseIf e.Key = Key.Tab Then
                    ' Tab on the Outputs header focuses the first editable cell and opens it
                    ' for editing.
                    If ACUSetupTab.Items(2).IsFocused = True Then
                        ' The first cell is focused directly and put in edit mode at once, while
                        ' the other moves here go through DelayedFocus.
                        AuxOutputCells(0).focus()
                        AuxOutputCells.Item(0).IsInEditMode = True
                        e.Handled = True
                        Exit Sub
                    Else
                        ' Tab follows the grid's current cell (IsCurrent) rather than keyboard
                        ' focus, and the loop runs to Count. With four cells and cell 1 current,
                        ' cell 2 gets focus; with cell 3, the last, current, or none current,
                        ' indices 3 and 4 fall to the Else and focus the Outputs tab header.
                        For i As Integer = 0 To AuxOutputCells.Count Step 1
                            If (((i + 1) < AuxOutputCells.Count)) Then
                                If AuxOutputCells(i).IsCurrent Then
                                    DelayedFocus(AuxOutputCells(i + 1))
                                    e.Handled = True
                                    Exit For
                                End If
                            Else
                                ACUSetupTab.SelectedItem.Focus()
                                e.Handled = True
                            End If
                        Next

                        ' Tab is handled on the Outputs tab whatever the loop found, so WPF's own
                        ' Tab traversal never runs here.
                        e.Handled = True
                    End If
                    Exit Sub

                End If

            ElseIf ACUSetupTab.SelectedIndex = 3 Then 'Inputs
                ' Same scheme as Outputs, applied to InputsSetupGrid: Shift+Tab by focus within a
                ' cell, Tab by the grid's current cell, and both fall back to the Inputs tab
                ' header.
                Dim Inputs As InputsSetup = inputsSetup
                Dim InputsGrid = CType(Inputs.FindName("InputsSetupGrid"), Telerik.Windows.Controls.RadGridView)
                Dim InputCells = New ObservableCollection(Of Telerik.Windows.Controls.GridView.GridViewCell)
                For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In InputsGrid.ChildrenOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)()
                    If cell.Column.IsReadOnly = False Then
                        InputCells.Add(cell)
                    End If
                Next
                If InputCells.Count = 0 Then Exit Sub

                If Keyboard.Modifiers And ModifierKeys.Shift Then

                    Dim InputCellsReversed = New ObservableCollection(Of Telerik.Windows.Controls.GridView.GridViewCell)
                    For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In InputCells.Reverse.Where(Function(t) (t.Column.IsReadOnly = False))
                        InputCellsReversed.Add(cell)
                    Next
                    For i As Integer = 0 To InputCellsReversed.Count - 1 Step 1
                        If InputCellsReversed(i).IsKeyboardFocusWithin = True Then
                            If (((i + 1) < InputCellsReversed.Count)) Then
                                DelayedFocus(InputCellsReversed(i + 1))
                                e.Handled = True
                                Exit Sub
                            Else
                                ACUSetupTab.SelectedItem.focus()
                                e.Handled = True
                                Exit Sub
                            End If
                        End If
                    Next
                ElseIf e.Key = Key.Tab Then
                    ' Tab on the Inputs header focuses the first editable cell and opens it
                    ' for editing.
                    If ACUSetupTab.Items(3).IsFocused = True Then
                        InputCells(0).focus()
                        InputCells.Item(0).IsInEditMode = True
                        e.Handled = True
                        Exit Sub
                    Else
                        ' With three editable cells and cell 0 current, Tab focuses cell 1; with
                        ' cell 2 current the loop reaches the Else and focus goes to the Inputs
                        ' tab header.
                        For i As Integer = 0 To InputCells.Count Step 1
                            If (((i + 1) < InputCells.Count)) Then
                                If InputCells(i).IsCurrent Then
                                    DelayedFocus(InputCells(i + 1))
                                    e.Handled = True
                                    Exit For
                                End If
                            Else
                                ACUSetupTab.SelectedItem.Focus()
                                e.Handled = True
                            End If
                        Next
                        e.Handled = True
                    End If
                    Exit Sub
                End If

            ElseIf ACUSetupTab.SelectedIndex = 4 Then 'IOCBs
                ' The I/O board tab has three inner tabs: 0 inputs grid, 1 outputs grid, 2
                ' rules grid. Tab on an inner tab header goes to its grid's first editable cell;
                ' with none the key is left to WPF.
                Dim iocbIOCells As New ObservableCollection(Of Telerik.Windows.Controls.GridView.GridViewCell)
                Dim iocbs As IOCBsSetup = iocbsSetup
                ' The first TabControl inside IOCBsSetup holds the three inner tabs.
                Dim iocbTabControl = iocbs.FindChildByType(Of TabControl)()
                ' Tab or Shift+Tab on the I/O boards tab header moves to the first inner tab
                ' header.
                If ACUSetupTab.SelectedIndex = 4 AndAlso ACUSetupTab.Items(4).IsFocused = True Then
                    iocbTabControl.Items(0).Focus()
                    e.Handled = True
                ElseIf ACUSetupTab.SelectedIndex = 4 AndAlso iocbTabControl.SelectedIndex = 0 AndAlso iocbTabControl.Items(0).IsFocused = True Then
                    If (Keyboard.Modifiers And ModifierKeys.Shift) Then
                    ElseIf e.Key = Key.Tab Then
                        Dim iocbInputs = CType(iocbs.FindName("IOCBInputsGrid"), Telerik.Windows.Controls.RadGridView)
                        For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In iocbInputs.ChildrenOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)()
                            If cell.Column.IsReadOnly = False Then
                                iocbIOCells.Add(cell)
                            End If
                        Next
                        If iocbIOCells.Count = 0 Then Exit Sub
                        DelayedFocus(iocbIOCells(0))
                    End If
                    e.Handled = True
                ElseIf ACUSetupTab.SelectedIndex = 4 AndAlso iocbTabControl.SelectedIndex = 1 AndAlso iocbTabControl.Items(1).IsFocused = True Then
                    If (Keyboard.Modifiers And ModifierKeys.Shift) Then
                    ElseIf e.Key = Key.Tab Then
                        Dim iocbOutputs = CType(iocbs.FindName("IOCBOutputsGrid"), Telerik.Windows.Controls.RadGridView)
                        For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In iocbOutputs.ChildrenOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)()
                            If cell.Column.IsReadOnly = False Then
                                iocbIOCells.Add(cell)
                            End If
                        Next
                        If iocbIOCells.Count = 0 Then Exit Sub
                        DelayedFocus(iocbIOCells(0))
                    End If
                    e.Handled = True

                ElseIf ACUSetupTab.SelectedIndex = 4 AndAlso iocbTabControl.SelectedIndex = 2 AndAlso iocbTabControl.Items(2).IsFocused = True Then
                    ' On the rules inner tab header, Shift+Tab exits unhandled, unlike on the
                    ' other two inner tabs, and WPF takes it.
                    If (Keyboard.Modifiers And ModifierKeys.Shift) Then
                        Exit Sub
                    ElseIf e.Key = Key.Tab Then
                        Dim iocbRules = CType(iocbs.FindName("IOCBRules"), Telerik.Windows.Controls.RadGridView)
                        For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In iocbRules.ChildrenOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)()
                            If cell.Column.IsReadOnly = False Then
                                iocbIOCells.Add(cell)
                            End If
                        Next
                        If iocbIOCells.Count = 0 Then Exit Sub
                        DelayedFocus(iocbIOCells(0))
                    End If
                    e.Handled = True
                Else
                    ' With focus elsewhere in the board tab, the selected inner tab's Content must
                    ' be the RadGridView itself, since the cells are gathered from it directly.
                    Dim _grid = CType(iocbTabControl.SelectedItem.Content, Telerik.Windows.Controls.RadGridView)
                    For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In _grid.ChildrenOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)()
                        If cell.Column.IsReadOnly = False Then
                            iocbIOCells.Add(cell)
                        End If
                    Next
                    ' Both loops run to Count and do not stop at a match: each index whose
                    ' successor exists and whose cell is current sends focus to the successor, and
                    ' the last two indices focus a header, the setup tab header from the rules
                    ' inner tab and the inner tab header from the inputs or outputs tab.
                    If (Keyboard.Modifiers And ModifierKeys.Shift) Then
                        Dim reverseList = iocbIOCells.Reverse
                        For i As Integer = 0 To reverseList.Count Step 1
                            If (i + 1) < iocbIOCells.Count Then
                                If reverseList(i).IsCurrent = True Then
                                    DelayedFocus(reverseList(i + 1))
                                    e.Handled = True
                                End If
                            Else
                                If iocbTabControl.SelectedIndex = 2 Then
                                    ACUSetupTab.SelectedItem.focus()
                                    e.Handled = True
                                Else
                                    iocbTabControl.SelectedItem.focus()
                                    e.Handled = True
                                End If
                            End If
                        Next
                    ElseIf e.Key = Key.Tab Then
                        For i As Integer = 0 To iocbIOCells.Count Step 1
                            If (i + 1) < iocbIOCells.Count Then
                                If iocbIOCells(i).IsCurrent = True Then
                                    DelayedFocus(iocbIOCells(i + 1))
                                    e.Handled = True
                                End If
                            Else
                                If iocbTabControl.SelectedIndex = 2 Then
                                    ACUSetupTab.SelectedItem.focus()
                                    e.Handled = True
                                Else
                                    iocbTabControl.SelectedItem.focus()
                                    e.Handled = True
                                End If
                            End If
                        Next
                        ' Tab is always marked handled in a board grid, so WPF's own Tab traversal
                        ' never runs there.
                        e.Handled = True
                    End If
                End If

            ElseIf ACUSetupTab.SelectedIndex = 5 Then 'Rules
                ' Rules order: the add button, the alarm-tripped and held-open check boxes, then
                ' every cell the rules grid has realized, read-only ones included, unlike the
                ' other grids here.
                Dim globalRuleSetup As GlobalIORuleSetup
                globalRuleSetup = Me.globalIORuleSetup
                Dim addRuleButton = CType(globalRuleSetup.FindName("AddIORule"), Button)
                Dim alarmTrippedCheckBox = CType(globalRuleSetup.FindName("AlarmTrippedCheckBox"), CheckBox)
                Dim heldOpenCheckBox = CType(globalRuleSetup.FindName("HeldOpenCheckBox"), CheckBox)
                Dim ruleGrid = globalRuleSetup.FindName("GlobalIORules")
                Dim ruleCells = CType(ruleGrid, Telerik.Windows.Controls.RadGridView).ChildrenOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)()
                Dim ACUrules = New ObservableCollection(Of Object)
                ACUrules.Add(addRuleButton)
                ACUrules.Add(alarmTrippedCheckBox)
                ACUrules.Add(heldOpenCheckBox)
                For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In ruleCells
                    ACUrules.Add(cell)
                Next

                ' The header check comes before the Shift test, so Shift+Tab on the Rules tab
                ' header also lands on the add button.
                If ACUSetupTab.Items(5).IsFocused = True Then 'Tab then focus goes to add rule button
                    DelayedFocus(addRuleButton)
                    e.Handled = True
                    Exit Sub
                End If

                If (Keyboard.Modifiers And ModifierKeys.Shift) Then
                    Dim reverseCollection = New ObservableCollection(Of Object)
                    ' Each pass fills reverseCollection from the reversed list filtered to
                    ' enabled, Visible entries; the inner loop then moves focus to the entry after
                    ' the focused one in reversed order, which is the control before it. An entry
                    ' that only contains focus passes it on while x + 1 is below Count - 1. The
                    ' first index failing both tests from x = Count - 2 on sends focus to the
                    ' Rules tab header, so with any entries the inner loop always exits.
                    For i As Integer = ACUrules.Count To 0 Step -1
                        For Each item In ACUrules.Reverse().Where(Function(t) (t.isEnabled = True AndAlso t.visibility = Visibility.Visible))
                            reverseCollection.Add(item)
                        Next
                        For x As Integer = 0 To reverseCollection.Count - 1 Step 1
                            If reverseCollection(x).isFocused = True AndAlso (x + 1) < reverseCollection.Count Then
                                DelayedFocus(reverseCollection(x + 1))
                                e.Handled = True
                                Exit Sub
                            ElseIf (x + 1 < reverseCollection.Count - 1) Then
                                Try
                                    If reverseCollection(x).IsKeyboardFocusWithin = True Then
                                        DelayedFocus(reverseCollection(x + 1))
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                Catch ex As Exception

                                End Try
                            Else
                                ACUSetupTab.SelectedItem.focus()
                                e.Handled = True
                                Exit Sub
                            End If
                        Next
                    Next

                ElseIf e.Key = Key.Tab Then
                    ' IndexOf(ACUrules.Last) is Count - 1, so the loop covers each entry. An entry
                    ' containing focus passes it to its successor, entries without focus only mark
                    ' the key handled, and reaching the last index sends focus to the Rules tab
                    ' header. With the three fixed controls and six cells, focus in the third cell
                    ' (index 5) moves to index 6, and focus in the last cell or outside the list
                    ' ends on the header.
                    For i As Integer = 0 To ACUrules.IndexOf(ACUrules.Last)
                        If (i + 1) < ACUrules.Count AndAlso ACUrules(i).iskeyboardfocuswithin = True Then
                            DelayedFocus(ACUrules(i + 1))
                            e.Handled = True
                            Exit Sub
                        ElseIf ((i + 1) < ACUrules.Count) AndAlso ACUrules(i).IsKeyboardFocusWithin = False Then
                            e.Handled = True
                        Else
                            ACUSetupTab.SelectedItem.focus()
                            e.Handled = True
                            Exit Sub
                        End If
                    Next
                End If

            ElseIf ACUSetupTab.SelectedIndex = 6 Then 'ACU information
                ' ACU information order: four combos from ACUInformationSetup, then seven controls
                ' from JumperSetup, eleven entries in all.
                Dim ACUInfo As ACUInformationSetup = Me.ACUInformationSetup
                Dim ACUs = New ObservableCollection(Of Object)
                Dim powerFailureComboBox = ACUInfo.FindName("PowerFailureComboBox")
                Dim timeDelayComboBox = ACUInfo.FindName("TimeDelayComboBox")
                Dim invalidCredOutputComboBox = ACUInfo.FindName("InvalidCredOutputComboBox")
                Dim keypadDuressComboBox = ACUInfo.FindName("KeypadDuressComboBox")
                Dim jumper As JumperSetup = Me.JumperSetup
                Dim cardCountdownCheckBox = jumper.FindName("CardCountdownCheckBox")
                Dim readerLEDEnabledCheckBox = jumper.FindName("ReaderLEDEnabledCheckBox")
                Dim readerLEDCheckBox = jumper.FindName("ReaderLEDCheckBox")
                Dim extendedEntryCheckbox = jumper.FindName("ExtendedEntryCheckBox")
                Dim lockoutSkipCheckbox = jumper.FindName("LockoutSkipCheckBox")
                Dim supervisionModeComboBox = jumper.FindName("SupervisionModeComboBox")
                Dim readerJumpersComboBox = jumper.FindName("ReaderJumpersComboBox")
                ACUs.Add(powerFailureComboBox)
                ACUs.Add(timeDelayComboBox)
                ACUs.Add(invalidCredOutputComboBox)
                ACUs.Add(keypadDuressComboBox)
                ACUs.Add(cardCountdownCheckBox)
                ACUs.Add(readerLEDEnabledCheckBox)
                ACUs.Add(readerLEDCheckBox)
                ACUs.Add(extendedEntryCheckbox)
                ACUs.Add(lockoutSkipCheckbox)
                ACUs.Add(supervisionModeComboBox)
                ACUs.Add(readerJumpersComboBox)

                ' Backward scan from the last entry: a focused entry above index 0 passes focus to
                ' the one before it, an entry that only contains focus does so from index 2
                ' upward, and reaching index 0 sends focus to the setup tab header, so Shift+Tab
                ' always exits here. Focus on the reader jumpers combo (index 10) moves to the
                ' supervision mode combo (index 9).
                If (Keyboard.Modifiers And ModifierKeys.Shift) Then
                    For i As Integer = ACUs.Count - 1 To 0 Step -1
                        If ACUs(i).isFocused = True AndAlso ((i - 1 < ACUs.Count) AndAlso i - 1 > -1) Then
                            DelayedFocus(ACUs(i - 1))
                            e.Handled = True
                            Exit Sub
                        ElseIf ACUs(i).IsKeyboardFocusWithin = True AndAlso ((i - 1 > 0)) Then
                            DelayedFocus(ACUs(i - 1))
                            e.Handled = True
                            Exit Sub
                        ElseIf (i) - 1 < 0 Then
                            ACUSetupTab.SelectedItem.focus()
                            e.Handled = True
                            Exit Sub
                        End If
                    Next
                End If
                ' Because the Shift loop always exits, this block sees only a plain Tab. Tab on
                ' the ACU information tab header goes straight to the power failure combo with
                ' Focus, not DelayedFocus.
                If e.Key = Key.Tab Then
                    If ACUSetupTab.Items(6).IsFocused = True Then 'Tab then focus goes to the power failure box
                        powerFailureComboBox.focus()
                        e.Handled = True
                        Exit Sub
                    End If
                    ' Tab moves from the entry that IsFocused to the next one: focus on the time
                    ' delay combo (index 1) moves to the invalid credential output combo (index
                    ' 2). Focus on the last entry, or on a control not in the list, ends on the
                    ' setup tab header when the loop reaches index 10.
                    For i As Integer = 0 To ACUs.Count - 1 Step 1
                        If (i + 1) < ACUs.Count AndAlso ACUs(i).isfocused = True Then
                            DelayedFocus(ACUs(i + 1))
                            e.Handled = True
                            Exit Sub
                        ElseIf ((i + 1) < ACUs.Count) AndAlso ACUs(i).isfocused = False Then
                            e.Handled = True
                        Else
                            ACUSetupTab.SelectedItem.focus()
                            e.Handled = True
                            Exit Sub
                        End If
                    Next
                End If
            ElseIf PanelTabs.SelectedIndex = 2 Then 'Elevators
                ' The elevator order is found through nested namescopes: bank setup, the panel
                ' list, the ECU setup and its detail tabs, whose selected index picks the panel
                ' fields, the destination-floor combos or the jumper controls; the floor grid's
                ' editable cells come last.
                Dim ACUPanel = New ObservableCollection(Of Object)
                Dim SelectedExpandedPanels = New ObservableCollection(Of Object)
                Dim elevatorTab As TabItem = ElevatorsTab

                Dim AddBankButton = CType(elevatorTab.FindName("AddBankButton"), Button)
                Dim ELEVATORsBankListing = CType(elevatorTab.FindName("ElevatorBankListing"), ComboBox)
                Dim ELEVATORsTabContent As ElevatorBankSetup = CType(elevatorTab.FindName("bankSetup"), ElevatorBankSetup)
                Dim ELEVATORsPanelList = ELEVATORsTabContent.FindName("ElevatorsTabContent")
                Dim ELEVATORsPanelListing = ELEVATORsPanelList.findname("ElevatorPanelsListing")
                Dim ECUSetup = ELEVATORsPanelList.findName("ecuSetup")
                Dim ElevatorPanelTabs = CType(ECUSetup.findName("ElevatorPanelDetails"), TabControl)
                Dim ECUInformationTab = CType(ElevatorPanelTabs.FindName("ECUInformationTab"), TabItem)
                Dim ECUSetupGrid = CType(ECUInformationTab.FindName("ECUSetupGrid"), Grid)
                Dim ECUPanel As PanelSetup = CType(ECUSetupGrid.FindName("EcuPanelSetup"), PanelSetup)

                Dim NameTextBox = CType(ECUPanel.FindName("NameTextBox"), TextBox)
                Dim SerialNumberTextBox = CType(ECUPanel.FindName("SerialNumberTextBox"), TextBox)
                Dim PasswordTextBox = CType(ECUPanel.FindName("PasswordTextBox"), TextBox)
                Dim ThePanelStatus = CType(ECUPanel.FindName("ThePanelStatus"), ComboBox)
                Dim GeoZoneComboBox = CType(ECUPanel.FindName("GeoZoneComboBox"), ComboBox)
                Dim LocationTextBox = CType(ECUPanel.FindName("LocationTextBox"), TextBox)
                Dim CommunicationComboBox = CType(ECUPanel.FindName("CommunicationComboBox"), ComboBox)
                Dim ChangeBank = CType(ECUInformationTab.FindName("ChangeBank"), Button)
                Dim BankNameTextBox = CType(ELEVATORsTabContent.FindName("BankNameTextBox"), TextBox)
                Dim floorsButton = ELEVATORsTabContent.FindName("ViewFloors")
                Dim BankGridDockPanel = CType(ELEVATORsTabContent.FindName("BankGridDockPanel"), DockPanel)
                Dim GridView = floorsButton.FindName("FloorsGridView")
                ' The floor grid is found under the ViewFloors element, and its cells come from
                ' the visual tree like the other grids'.
                Dim floorCells = CType(GridView, Telerik.Windows.Controls.RadGridView).ChildrenOfType(Of Telerik.Windows.Controls.GridView.GridViewCell)

                ACUPanel.Add(elevatorTab)
                ACUPanel.Add(AddBankButton)
                ACUPanel.Add(ELEVATORsBankListing)
                ACUPanel.Add(ELEVATORsPanelList)

                ACUPanel.Add(ElevatorPanelTabs)
                ACUPanel.Add(ECUInformationTab)

                If ElevatorPanelTabs.SelectedIndex = 0 Then 'Panel setup
                    ACUPanel.Add(NameTextBox)
                    ACUPanel.Add(SerialNumberTextBox)
                    ACUPanel.Add(PasswordTextBox)
                    ACUPanel.Add(ThePanelStatus)
                    ACUPanel.Add(GeoZoneComboBox)
                    ACUPanel.Add(LocationTextBox)
                    ACUPanel.Add(CommunicationComboBox)
                    If CommunicationComboBox.SelectedIndex = 0 Then 'RS
                        Dim BaudComboBox = CType(ECUPanel.FindName("BaudComboBox"), ComboBox)
                        ACUPanel.Add(BaudComboBox)
                        Dim ComPortTextBox = CType(ECUPanel.FindName("ComPortTextBox"), TextBox)
                        ACUPanel.Add(ComPortTextBox)
                        Dim CommsServerComboBox = CType(ECUPanel.FindName("CommsServerComboBox"), ComboBox)
                        ACUPanel.Add(CommsServerComboBox)
                    ElseIf CommunicationComboBox.SelectedIndex = 1 Then 'TCP
                        Dim ComPortTextBox = CType(ECUPanel.FindName("ComPortTextBox"), TextBox)
                        ACUPanel.Add(ComPortTextBox)
                        Dim IPTextBox = CType(ECUPanel.FindName("IPTextBox"), TextBox)
                        ACUPanel.Add(IPTextBox)
                        Dim CommsServerComboBox = CType(ECUPanel.FindName("CommsServerComboBox"), ComboBox)
                        ACUPanel.Add(CommsServerComboBox)
                    ElseIf CommunicationComboBox.SelectedIndex = 2 Then 'DUN
                        Dim ComPortTextBox = CType(ECUPanel.FindName("ComPortTextBox"), TextBox)
                        ACUPanel.Add(ComPortTextBox)
                        Dim ReverseComboBox = CType(ECUPanel.FindName("ReverseComboBox"), ComboBox)
                        ACUPanel.Add(ReverseComboBox)
                        Dim ClearMasterPanel = CType(ECUPanel.FindName("ClearMasterPanel"), Button)
                        ACUPanel.Add(ClearMasterPanel)
                        Dim TargetIPTextBox = CType(ECUPanel.FindName("TargetCommsIPAddress"), TextBox)
                        ACUPanel.Add(TargetIPTextBox)
                        Dim FailureComsIPTextBox = CType(ECUPanel.FindName("FailureComsIPTextBox"), TextBox)
                        ACUPanel.Add(FailureComsIPTextBox)
                        Dim CommsServerComboBox = CType(ECUPanel.FindName("CommsServerComboBox"), ComboBox)
                        ACUPanel.Add(CommsServerComboBox)
                    End If
                    Dim firmwareDockPanel = CType(ECUPanel.FindName("FirmwareAndPing"), DockPanel)
                    Dim pingPanelButton = CType(firmwareDockPanel.FindName("PingPanel"), Button)
                    ' The ping and change-bank buttons join the order only while enabled and
                    ' Visible.
                    If pingPanelButton.IsEnabled AndAlso pingPanelButton.Visibility = Visibility.Visible Then
                        ACUPanel.Add(pingPanelButton)
                    End If
                    If ChangeBank.IsEnabled AndAlso ChangeBank.Visibility = Visibility.Visible Then
                        ACUPanel.Add(ChangeBank)
                    End If
                    ACUPanel.Add(BankNameTextBox)

                ElseIf ElevatorPanelTabs.SelectedIndex = 1 Then 'Destination floors
                    ' On the destination floors and jumpers tabs, the selected detail tab item is
                    ' the first stop after the detail tab control.
                    ACUPanel.Add(ElevatorPanelTabs.SelectedItem)

                    Dim elevatorStackPanel = CType(ElevatorPanelTabs.FindName("ElevatorStackPanel"), StackPanel)
                    Dim floorSelectionTimeButton = CType(elevatorStackPanel.FindName("FloorSelectionTimeButton"), ComboBox)
                    ACUPanel.Add(floorSelectionTimeButton)
                    Dim phoneSelectionTimeButton = CType(elevatorStackPanel.FindName("PhoneSelectionTimeButton"), ComboBox)
                    ACUPanel.Add(phoneSelectionTimeButton)
                ElseIf ElevatorPanelTabs.SelectedIndex = 2 Then 'Jumpers

                    ACUPanel.Add(ElevatorPanelTabs.SelectedItem)
                    Dim jump As JumperSetup = CType(ElevatorPanelTabs.FindName("jmprSetup"), JumperSetup)
                    Dim cardCountdownCheckBox = CType(jump.FindName("CardCountdownCheckBox"), CheckBox)
                    ACUPanel.Add(cardCountdownCheckBox)
                    Dim readerLEDEnabledCheckBox = CType(jump.FindName("ReaderLEDEnabledCheckBox"), CheckBox)
                    ACUPanel.Add(readerLEDEnabledCheckBox)
                    Dim readerLEDCheckBox = CType(jump.FindName("ReaderLEDCheckBox"), CheckBox)
                    ACUPanel.Add(readerLEDCheckBox)
                    Dim extendedEntryCheckbox = CType(jump.FindName("ExtendedEntryCheckBox"), CheckBox)
                    ' Jumper controls beyond the first three are added only when found and
                    ' Visible.
                    If extendedEntryCheckbox IsNot Nothing AndAlso extendedEntryCheckbox.Visibility = Visibility.Visible Then
                        ACUPanel.Add(extendedEntryCheckbox)
                    End If
                    Dim lockoutSkipCheckbox = CType(jump.FindName("LockoutSkipCheckBox"), CheckBox)
                    If lockoutSkipCheckbox IsNot Nothing AndAlso lockoutSkipCheckbox.Visibility = Visibility.Visible Then
                        ACUPanel.Add(lockoutSkipCheckbox)
                    End If
                    Dim comsCheckbox = CType(jump.FindName("IOCBCommsCheckBox"), CheckBox)
                    If comsCheckbox IsNot Nothing AndAlso comsCheckbox.Visibility = Visibility.Visible Then
                        ACUPanel.Add(comsCheckbox)
                    End If
                    Dim supervisionModeComboBox = CType(jump.FindName("SupervisionModeComboBox"), ComboBox)
                    If supervisionModeComboBox IsNot Nothing AndAlso supervisionModeComboBox.Visibility = Visibility.Visible Then
                        ACUPanel.Add(supervisionModeComboBox)
                    End If
                    Dim readerJumpersComboBox = CType(jump.FindName("ReaderJumpersComboBox"), ComboBox)
                    If readerJumpersComboBox IsNot Nothing AndAlso readerJumpersComboBox.Visibility = Visibility.Visible Then
                        ACUPanel.Add(readerJumpersComboBox)
                    End If
                    ACUPanel.Add(BankNameTextBox)

                End If

                ' Floor cells are appended after the detail tab's own entries.
                For Each cell As Telerik.Windows.Controls.GridView.GridViewCell In floorCells
                    If cell.DataColumn.IsReadOnly = False Then
                        ACUPanel.Add(cell)
                    End If
                Next

                ' Only enabled, Visible entries remain. The focused one passes focus to the next
                ' when i + 1 is below Count - 1; with no match, e.Handled stays False and WPF
                ' takes the Tab.
                For Each item In ACUPanel.Where(Function(t) (t.isEnabled = True AndAlso t.visibility = Visibility.Visible))
                    SelectedExpandedPanels.Add(item)
                Next

                For i As Integer = 0 To SelectedExpandedPanels.Count - 1 Step 1
                    If SelectedExpandedPanels(i).isFocused = True AndAlso (i + 1) < SelectedExpandedPanels.Count - 1 Then
                        DelayedFocus(SelectedExpandedPanels(i + 1))
                        e.Handled = True
                        Exit Sub
                    End If
                Next

            End If

        End If

    End Sub
End Class
