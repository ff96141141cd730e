' Code-behind for a view that assigns transaction types to devices: it reads a TransactionSettings
' object from the DataContext and adds or removes its DeviceTransactions as the user ticks or
' unticks boxes in DeviceTransactionListBox. Ticking and unticking only act while AddToggleButton
' is checked, and the device comes from PanelComboBox or DeviceComboBox. Two flags share state
' between the handlers: one keeps programmatic ticking from creating entries twice, and the other
' keeps programmatic unticking from removing entries. Changing a combo selection or closing the
' popup unticks every box, so the boxes only ever show the current device's choices.
Imports System.Windows.Controls

Public Class AssignDevicesAndTransactions

#Region "Private Members"
    ''' <summary>
    ''' Set while Checked is ticking extra boxes itself, so the Checked events those boxes raise
    ''' return early instead of calling Create again.
    ''' </summary>
    Private addingTransactions As Boolean = False

    ''' <summary>
    ''' Set while the boxes are unticked because another device was picked, so no assignment is removed.
    ''' </summary>
    Private clearingTransactions As Boolean = False

#End Region

    ''' <summary>
    ''' Whether the signed-in user may assign transactions: saving event settings asks for the
    ''' Edit-EventSettings role.
    ''' </summary>
    Public ReadOnly Property IsAddAllowed As Boolean
        Get
            ' Reads the thread's current principal each time the getter runs, so a bound IsEnabled
            ' only changes when its binding is re-read, as UpdatePermissionBindings does.
            Return System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-EventSettings")
        End Get
    End Property

    Private Sub AssignDevicesAndTransactions_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Re-reads the permission bindings once the view is loaded, so they reflect the principal
        ' at that point.
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' UpdateTarget pulls the current source value into IsEnabled without rebuilding the
        ' binding.
        AddToggleButton.GetBindingExpression(IsEnabledProperty).UpdateTarget()

        Dim itemsSource As IEnumerable = TryCast(DeviceGridView.ItemsSource, IEnumerable)
        If itemsSource IsNot Nothing Then
            Dim item As Object
            For Each item In itemsSource
                ' Only generated rows have a container, and only rows that bind IsEnabled are re-read;
                ' the others are skipped.
                Dim row As Telerik.Windows.Controls.GridView.GridViewRow = TryCast(DeviceGridView.ItemContainerGenerator.ContainerFromItem(item), Telerik.Windows.Controls.GridView.GridViewRow)
                If row IsNot Nothing AndAlso row.GetBindingExpression(IsEnabledProperty) IsNot Nothing Then
                    row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub

#Region "Popup"
    ''' <summary>
    ''' Clearing both combos raises their SelectionChanged handlers, which untick every box, so an
    ''' add session starts with no device and an empty list.
    ''' </summary>
    Private Sub AddToggleButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AddToggleButton.Click
        ' If checked then clear combo box selections
        If AddToggleButton.IsChecked Then
            PanelComboBox.SelectedItem = Nothing
            DeviceComboBox.SelectedItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The button's DataContext is the grid row's DeviceTransaction. A failed cast, a missing
    ''' TransactionSettings or a declined confirmation each end the method without a change.
    ''' </summary>
    Private Sub DeleteButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim tempBtn As Button = TryCast(sender, Button)

        If tempBtn Is Nothing Then
            Exit Sub
        End If

        Dim tempDeviceTransaction As DeviceTransaction = TryCast(tempBtn.DataContext, Valvivio.DeviceTransaction)

        If tempDeviceTransaction Is Nothing Then
            Exit Sub
        End If

        If Not HelperFunctions.ConfirmDelete(tempDeviceTransaction.Device.Name, Utils.GetEnumResource(tempDeviceTransaction.TransactionType), CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("EventSetup", Nothing)), False) Then
            Exit Sub
        End If

        Dim tempTransactionSettings As TransactionSettings = TryCast(Me.DataContext, TransactionSettings)
        If tempTransactionSettings Is Nothing Then
            Exit Sub
        End If

        tempTransactionSettings.DeviceTransactions.Remove(tempDeviceTransaction)
    End Sub

    Private Sub TransactionCheckBox_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Boxes ticked outside add mode, such as during loading, create nothing.
        If Not AddToggleButton.IsChecked Then
            Exit Sub
        End If
        ' Skips the ticks that the group loops below set on other boxes.
        If addingTransactions Then
            Exit Sub
        End If

        Dim tempTransactionSettings As TransactionSettings = TryCast(Me.DataContext, TransactionSettings)
        If tempTransactionSettings Is Nothing Then
            Exit Sub
        End If

        Dim tempDevice As Device

        ' Uses the panel's selection only when both combos have a selection, the device combo's
        ' item is a ComboBoxItem and both show the same text. In every other case the device
        ' combo's selection is used.
        If Not PanelComboBox.SelectedItem Is Nothing AndAlso _
            Not DeviceComboBox.SelectedItem Is Nothing AndAlso _
            TypeOf DeviceComboBox.SelectedItem Is ComboBoxItem AndAlso _
            PanelComboBox.Text = DeviceComboBox.Text Then

            tempDevice = DirectCast(PanelComboBox.SelectedItem, Device)
        Else
            tempDevice = DirectCast(DeviceComboBox.SelectedItem, Device)
        End If

        '  Get device from combobox
        If tempDevice Is Nothing Then
            HelperFunctions.DisplayErrorMessage(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("SelectDevice", Nothing)), CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("AssignDevicesAndTransactions", Nothing)))
            Exit Sub
        End If

        '  Get transaction from checkbox
        Dim item As TransactionEnumListItem = TryCast(TryCast(sender, CheckBox).DataContext, TransactionEnumListItem)

        If item Is Nothing Then
            Exit Sub
        End If


        Try
            If TypeOf item.TheEnum Is Valvivio.Enums.DoorTransactions Then
                If Object.Equals(item.TheEnum, Valvivio.Enums.DoorTransactions.AccessGranted) Then
                    addingTransactions = True
                    ' For AccessGranted, every DoorTransactions member whose name contains
                    ' "AccessDenied", in any case, is created for the device and its box is
                    ' ticked. An ArgumentException from one of these, as Create may raise, is
                    ' ignored so that the loop continues.
                    For Each thisTransaction As Valvivio.Enums.DoorTransactions In DirectCast(System.Enum.GetValues(GetType(Valvivio.Enums.DoorTransactions)), Valvivio.Enums.DoorTransactions()).Where(Function(x) x.ToString.IndexOf("AccessDenied", StringComparison.OrdinalIgnoreCase) >= 0)
                        Try
                            tempTransactionSettings.DeviceTransactions.Create(tempDevice, thisTransaction)
                        Catch exArg As System.ArgumentException
                        End Try
                        ' check appropriate checkboxes
                        For Each thisTrans As TransactionEnumListItem In DeviceTransactionListBox.Items
                            If thisTrans.TheEnum.Equals(thisTransaction) Then
                                thisTrans.IsSelected = True
                            End If
                        Next
                    Next
                    ' Reset before the final Create, so that failure there still leaves the flag
                    ' cleared.
                    addingTransactions = False
                    ' In this branch the group is added, then the ticked type itself.
                    tempTransactionSettings.DeviceTransactions.Create(tempDevice, item.TheEnum)
                    Exit Sub

                ElseIf Object.Equals(item.TheEnum, Valvivio.Enums.DoorTransactions.AccessDeniedLockoutFailedAccessAttempts) Then
                    ' The mirror case: ticking AccessDeniedLockoutFailedAccessAttempts adds and
                    ' ticks every member whose name contains "AccessGranted", including
                    ' AccessGranted itself, then adds the ticked type.
                    addingTransactions = True
                    For Each thisTransaction As Valvivio.Enums.DoorTransactions In DirectCast(System.Enum.GetValues(GetType(Valvivio.Enums.DoorTransactions)), Valvivio.Enums.DoorTransactions()).Where(Function(x) x.ToString.IndexOf("AccessGranted", StringComparison.OrdinalIgnoreCase) >= 0)
                        Try
                            tempTransactionSettings.DeviceTransactions.Create(tempDevice, thisTransaction)
                        Catch exArg As System.ArgumentException
                        End Try
                        ' check appropriate checkboxes
                        For Each thisTrans As TransactionEnumListItem In DeviceTransactionListBox.Items
                            If thisTrans.TheEnum.Equals(thisTransaction) Then
                                thisTrans.IsSelected = True
                            End If
                        Next
                    Next
                    addingTransactions = False
                    tempTransactionSettings.DeviceTransactions.Create(tempDevice, item.TheEnum)
                    Exit Sub
                Else
                    ' Any other door type, and any non-door enum below, adds just the ticked type.
                    tempTransactionSettings.DeviceTransactions.Create(tempDevice, item.TheEnum)
                End If
            Else
                tempTransactionSettings.DeviceTransactions.Create(tempDevice, item.TheEnum)
            End If

        Catch exArg As System.ArgumentException
            ' Shows, for example, "message ('device name', 'item name')" followed by a newline.
            ' The box stays ticked even though nothing was added.
            HelperFunctions.DisplayErrorMessage(String.Format("{0} ('{1}', '{2}') {3}", exArg.Message, tempDevice.Name, item.Name, Environment.NewLine), CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("AssignDevicesAndTransactions", Nothing)))
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Removes the unticked type from the chosen device, but only in add mode and not during a
    ''' programmatic clear.
    ''' </summary>
    Private Sub TransactionCheckBox_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Not AddToggleButton.IsChecked Then
            Exit Sub
        End If
        If clearingTransactions Then
            Exit Sub
        End If

        Dim tempTransactionSettings As TransactionSettings = TryCast(Me.DataContext, TransactionSettings)
        If tempTransactionSettings Is Nothing Then
            Exit Sub
        End If

        ' The device combo must have a selection even when the panel's selection will be used, so
        ' unticking with only a panel chosen removes nothing.
        If DeviceComboBox.SelectedItem Is Nothing Then
            Exit Sub
        End If

        Dim tempDevice As Device
        ' Unlike Checked, only the texts are compared here. When they match, the panel's selection
        ' is taken without checking the other conditions.
        If PanelComboBox.Text = DeviceComboBox.Text Then
            tempDevice = DirectCast(PanelComboBox.SelectedItem, Device)
        Else
            tempDevice = DirectCast(DeviceComboBox.SelectedItem, Device)
        End If

        '  Get device from combobox
        If tempDevice Is Nothing Then
            HelperFunctions.DisplayErrorMessage(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("SelectDevice", Nothing)), CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("AssignDevicesAndTransactions", Nothing)))
            Exit Sub
        End If

        '  Get transaction from checkbox  
        Dim item As TransactionEnumListItem = DirectCast(DirectCast(sender, CheckBox).DataContext, TransactionEnumListItem)

        If item Is Nothing Then
            Exit Sub
        End If

        Try
            ' Removes by device and type, not by a DeviceTransaction instance as
            ' DeleteButton_Click does.
            tempTransactionSettings.DeviceTransactions.Remove(tempDevice, item.TheEnum)
        Catch exArg As System.ArgumentException
            HelperFunctions.DisplayErrorMessage(String.Format("{0} ('{1}', '{2}') {3}", exArg.Message, tempDevice.Name, item.Name, Environment.NewLine), CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("AssignDevicesAndTransactions", Nothing)))
            Exit Sub
        End Try
    End Sub

    Private Sub CloseAssignPopupButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles CloseAssignPopupButton.Click
        ' Unchecking the toggle takes the view out of add mode, so the unticking done when the
        ' popup closes passes through the Unchecked handler's first check and removes nothing.
        AddToggleButton.IsChecked = False
    End Sub

    Private Sub AssignPopup_Closed(sender As System.Object, e As System.EventArgs) Handles AssignPopup.Closed
        ClearTransactions()
    End Sub

    Private Sub DeviceComboBox_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles DeviceComboBox.SelectionChanged
        ' Set around the clear so that each box's Unchecked event returns early. Unticking here
        ' only resets the display for the newly picked device.
        clearingTransactions = True
        ClearTransactions()
        clearingTransactions = False
    End Sub

    Private Sub PanelComboBox_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles PanelComboBox.SelectionChanged
        ' Clearing the device raises DeviceComboBox_SelectionChanged, which clears with the flag
        ' set. Any second clear here finds no device selected, so the Unchecked handler exits
        ' early.
        DeviceComboBox.SelectedItem = Nothing
        ClearTransactions()
    End Sub

    ''' <summary>
    ''' Changes only the items' IsSelected state; the DeviceTransactions collection is untouched.
    ''' </summary>
    Private Sub ClearTransactions()
        For Each item As TransactionEnumListItem In DeviceTransactionListBox.Items
            item.IsSelected = False
        Next
    End Sub
#End Region

    Public Sub Refresh()
        ' Asks WPF to redraw the list box; neither the ticked state nor the settings change.
        DeviceTransactionListBox.InvalidateVisual()
    End Sub
End Class
