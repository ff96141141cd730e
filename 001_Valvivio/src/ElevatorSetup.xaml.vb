' Code-behind for an ECU's setup panel, driven by whichever ECU is the data context. When the
' context changes, it moves the mask-deleted subscription to the new ECU, wraps the ECU for the
' jumper boxes, and sets whether the change-bank button is enabled. A change-bank click validates
' the form and the bank, asks for a bank in a modal dialog, and moves the ECU. It shows a message
' box for each kind of failure. The host must set ParentGrid before any click, because validation
' and error highlighting run against it.
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

Partial Public Class ElevatorSetup
    Inherits System.Windows.Controls.UserControl

    Public Property ParentGrid As Grid
    ''' <summary>
    ''' Filled in Initialized, before any click can happen. ChangeBank_Click looks up the key
    ''' "changeBankStyle" here, so the loaded file must define it.
    ''' </summary>
    Private _dialogStylesDictionary As New ResourceDictionary
    ''' <summary>
    ''' Holds the ECU that currently has the handler attached, so the handler can be detached when
    ''' the context switches. Without this, each earlier ECU would still raise the deleted-mask
    ''' message.
    ''' </summary>
    Private _tempECU As ECU

    Private Sub ElevatorSetup_Initialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Initialized
        'Loading styles dictionary for popup windows
        _dialogStylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
    End Sub

    Private Sub ElevatorSetup_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        Dim bindObj As System.Windows.Data.BindingExpression

        ' forced bindings to update when control loads because user security is determined before the control is loaded.
        bindObj = Me.ElevatorStackPanel.GetBindingExpression(System.Windows.UIElement.IsEnabledProperty)
        ' Re-reads the source of the IsEnabled binding. This relies on the markup declaring a
        ' binding on ElevatorStackPanel.IsEnabled.
        bindObj.UpdateTarget()
    End Sub

    ''' <summary>
    ''' A data context that is not an ECU leaves the event subscription, the jumper boxes and the
    ''' button state as they were.
    ''' </summary>
    Private Sub ElevatorSetup_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        'only need to check for being the same ECU
        If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is ECU Then
            ' Detach happens before reassignment; otherwise the old ECU would stay subscribed.
            If _tempECU IsNot Nothing Then RemoveHandler _tempECU.ModifiedMaskDeleted, AddressOf ModifiedMaskDeleted
            _tempECU = DirectCast(Me.DataContext, ECU)
            If _tempECU IsNot Nothing Then AddHandler _tempECU.ModifiedMaskDeleted, AddressOf ModifiedMaskDeleted
            ' The jumper boxes read Panel.*, so they get the ECU wrapped as PanelSetup wraps it.
            jmprSetup.DataContext = New PanelViewModel(_tempECU)


            'change if we are trying to enable bank button if its a new ECU
            'even an unsaved new ECU will have the default bank
            If DirectCast(Me.DataContext, ECU).Parent.Banks.Count > 1 AndAlso
                (TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Hardware")) Then
                ' Enabled only when the parent holds more than one bank and the current principal
                ' has the Edit-Hardware role. With a single bank there is no other bank to move
                ' to.
                Me.ChangeBank.IsEnabled = True
            Else
                ' Also resets the button when switching away from an ECU that had it enabled.
                Me.ChangeBank.IsEnabled = False
            End If
        End If
    End Sub

    Private Sub ChangeBank_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ChangeBank.Click
        Dim invalidPropErrors As New Generic.List(Of ValvivioValidationError)
        Dim propErrMessage As String
        Dim propErrMessages As New Generic.List(Of String)
        Dim sb As Text.StringBuilder
        Dim validationMsg As String
        Dim ECU As ECU = TryCast(Me.DataContext, ECU)
        Dim changeBankWindow As ValvivioDialogWindow
        Dim changeBankViewModel As ChangeBankSelectionViewModel

        ' Or, not OrElse, so both checks run even if the first one fails. This lets field errors
        ' and bank errors be reported together.
        If Not ValidationHelperOld.IsValid(ParentGrid, propErrMessages) _
                Or Not ECU.Bank.Validate(invalidPropErrors) Then
            'add custom error messages
            For Each invalidPropError As ValvivioValidationError In invalidPropErrors
                propErrMessage = String.Format("{0}: {1}", invalidPropError.InstanceName, invalidPropError.ErrorMessage)
                ' The same instance and message pair appears only once. For example, two identical
                ' bank errors produce one line in the box.
                If Not propErrMessages.Contains(propErrMessage) Then propErrMessages.Add(propErrMessage)
            Next
            sb = New Text.StringBuilder
            For Each validationMsg In propErrMessages
                sb.AppendLine(validationMsg)
            Next
            ValidationHelperOld.ShowValidationErrors(ParentGrid, invalidPropErrors)
            MessageBox.Show(sb.ToString, LocalizationExtension.GetResource("ChangeBank"), System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' The view model records the chosen bank and whether the dialog was cancelled. ShowDialog
        ' blocks until the window closes, so both are set when it returns.
        changeBankViewModel = New ChangeBankSelectionViewModel(ECU)

        changeBankWindow = New ValvivioDialogWindow
        changeBankWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen
        changeBankWindow.DataContext = changeBankViewModel
        changeBankWindow.Style = DirectCast(_dialogStylesDictionary("changeBankStyle"), Style)
        changeBankWindow.Title = LocalizationExtension.GetResource("ChangeBank")

        changeBankWindow.ShowDialog()

        ' The ECU is moved only when the dialog was not cancelled, a bank was picked, and that
        ' bank differs from the current one. Picking the same bank does nothing.
        If Not changeBankViewModel.WasCancelled AndAlso changeBankViewModel.BankChoice IsNot Nothing _
            AndAlso Not Object.Equals(ECU.Bank, changeBankViewModel.BankChoice) Then
            Try
                ' Using restores the cursor even when the move throws.
                Using New WaitCursor
                    Bank.MoveECUToNewBank(ECU, changeBankViewModel.BankChoice)
                End Using
            Catch ex As ValvivioValidationException
                For Each invalidPropError As ValvivioValidationError In ex.InvalidPropertyErrors
                    propErrMessage = String.Format("{0}: {1}", invalidPropError.InstanceName, invalidPropError.ErrorMessage)
                    If Not propErrMessages.Contains(propErrMessage) Then propErrMessages.Add(propErrMessage)
                Next
                sb = New Text.StringBuilder
                For Each validationMsg In propErrMessages
                    sb.AppendLine(validationMsg)
                Next
                ValidationHelperOld.ShowValidationErrors(ParentGrid, ex.InvalidPropertyErrors)
                MessageBox.Show(sb.ToString, LocalizationExtension.GetResource("ChangeBank"), System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ItemAlreadyDeleted
                MessageBox.Show(LocalizationExtension.GetResource("DevicesDeleted"), LocalizationExtension.GetResource("ItemDeleted"), MessageBoxButton.OK, MessageBoxImage.Information)
                ' The banks of the owning site are reloaded so the stale entries disappear from
                ' view.
                DirectCast(ECU.Parent, Site).Banks.Refresh(False)
            Catch ex As Exception
                Dim message As String = LocalizationExtension.GetResource("SaveError")
                ' The log entry joins a header, the exception text and the stack trace, separated
                ' by newlines.
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(message, LocalizationExtension.GetResource("ChangeBank"), System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub StateValuesCVS_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        ' The None sub type is hidden from the choices; every other value stays visible.
        If CType(e.Item, Valvivio.Enums.ECUSubType) = Valvivio.Enums.ECUSubType.None Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

#Region "Disconnected Mask"

    Private Sub AddDisconnectedMask(sender As Object, e As RoutedEventArgs)
        ' The ECU comes from the clicked element's data context, not from this control's. A sender
        ' without an ECU context does nothing.
        Dim ECU As ECU = TryCast(sender.DataContext, ECU)

        If ECU IsNot Nothing Then
            Try
                ' A disconnected mask is created only when the ECU has no masks at all. A missing
                ' mask collection skips creation without an error.
                If ECU.Masks IsNot Nothing AndAlso ECU.Masks.Count = 0 Then
                    ECU.CreateDisconnectedMask()
                End If
            Catch ex As Exception
                Dim message As String = LocalizationExtension.GetResource("DisconnectedMaskAddError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Disconnected Mask Add Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(message, LocalizationExtension.GetResource("DisconnectedMask"), System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub RemoveDisconnectedMask(sender As Object, e As RoutedEventArgs)
        Dim ECU As ECU = TryCast(sender.DataContext, ECU)

        If ECU IsNot Nothing Then
            ECU.DeleteDisconnectedMask()
        End If
    End Sub

    ''' <summary>
    ''' Handles the event the ECU in _tempECU raises. The message box title comes from
    ''' AssemblyTitle.
    ''' </summary>
    Private Sub ModifiedMaskDeleted()
        Dim message As String

        message = LocalizationExtension.GetResource("DisconnectedMaskDeleted")

        MessageBox.Show(message, AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Asterisk)
    End Sub

#End Region

End Class
