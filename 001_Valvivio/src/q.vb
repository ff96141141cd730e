' Validates and saves the hardware item being edited on the tab named by the caller, or on the
' selected tab when none is named, and reports whether the save went through. Save first checks
' the database connection and the Edit-Hardware role. It then takes the edited object from the
' data context of that tab's detail control, or from the intrusion listing's selection. Each
' branch runs control-level and object-level validation and shows the combined messages when
' either check fails; otherwise it saves inside a Try whose catches turn each failure type into a
' localized message box. On a concurrency conflict the user may refresh and retry, which calls
' Save again recursively with the same tab name.
Imports System.Text
Imports System.Reflection
Imports System.Security
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

Partial Public Class HardwareSetup
    Inherits Page
    Implements IAuroraSetupControl

#Region "Methods"

    ''' <summary>
    ''' Saves the given control.
    ''' </summary>
    Public Function Save(Optional ByVal tabName As String = "") As Boolean
        ' Everything runs inside the Using block, so the WaitCursor object is disposed when Save
        ' leaves by any of its early Returns, by the Exit Function, or by the final Return.
        Using New WaitCursor
            ' An empty or omitted tab name means the tab currently selected in PanelTabs. Its Name
            ' must then equal one of the Case labels below; otherwise no branch runs and Save
            ' returns False.
            If String.IsNullOrEmpty(tabName) Then
                tabName = CType(Me.PanelTabs.SelectedItem, TabItem).Name
            End If

            ' Stays False on every failure path. Only a completed save, or a successful retry
            ' after a concurrency conflict, sets it to True.
            Dim isSaved As Boolean = False

            ' Checked before permissions and validation, so a lost connection stops the save with
            ' a message and nothing on the tabs is touched.
            If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
                MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                Return isSaved
            End If

            ' Users lacking the Edit-Hardware role are told so, and nothing is validated or saved.
            ' The message fills the {0} in the NoPermissionToEdit resource with the localized
            ' Hardware name.
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Hardware") Then
                Dim readable = CStr(GetResource("Hardware", Nothing))
                Dim message As String = String.Format(GetResource("NoPermissionToEdit", Nothing), readable)
                MessageBox.Show(message, readable, MessageBoxButton.OK, MessageBoxImage.Error)
                Return isSaved
            End If

            ' strErrors collects plain messages from the control checks, and valErrors collects
            ' the structured errors from the object's Validate. Both are later merged into one
            ' list of display lines.
            Dim strErrors As New List(Of String)
            Dim valErrors As New List(Of ValvivioValidationError)

            ' Loaded once per call. The SecurityException and ItemAlreadyDeleted handlers
            ' overwrite these locals with other resource texts, which affects only the message
            ' shown in that handler.
            Dim concurrencyTitle As String = CType(GetResource("ConcurrencyExceptionTitle", Nothing), String)
            Dim ConcurrencyMessage As String = CType(GetResource("ConcurrencyExceptionMessage", Nothing), String)

            ' Each Case matches the Name of a TabItem. The branches differ mainly in where the
            ' edited object comes from and which validation helper marks the bindings.
            Select Case tabName
                Case "ACUsTab"
                    ' The ACU is reached through the view model in UnitDetailsContent's data
                    ' context. Without a view model, or without an ACU on it, there is nothing to
                    ' save and the result is False.
                    Dim vm = TryCast(UnitDetailsContent.DataContext, ACUViewModel)

                    If vm Is Nothing Then Return isSaved
                    Dim spc = vm.ACU

                    ' Exit Function returns the function's default value, False, which is the same
                    ' result as the Return above.
                    If spc Is Nothing OrElse Not TypeOf spc Is ACU Then Exit Function
                    Dim dev As ACU = spc

                    ' Or rather than OrElse makes both checks run, so the tab's binding errors and
                    ' the ACU's own Validate errors are gathered together even when the first
                    ' check already fails.
                    If Not ValidationHelperOld.IsValid(ACUsTab, strErrors) Or Not dev.Validate(valErrors) Then
                        ValidationHelperOld.ShowValidationErrors(ACUsTab, valErrors)
                        ' Each object error becomes a line such as "Reader 2: Address is
                        ' required". A line already present, from the control check or from an
                        ' earlier identical error, is not added twice.
                        For Each [each] In valErrors
                            Dim errMsg As String = String.Format("{0}: {1}", [each].InstanceName, [each].ErrorMessage)
                            If Not strErrors.Contains(errMsg) Then
                                strErrors.Add(errMsg)
                            End If
                        Next
                        ' Joins the existing entries of strErrors and then the object errors added
                        ' above, one per line, into the single error box shown below.
                        Dim strBuilder As New StringBuilder
                        For Each errString As String In strErrors
                            strBuilder.AppendLine(errString)
                        Next
                        ' Manually validate the readers tabs
                        HelperFunctions.DisplayValidationErrors(doorsSetup.DoorReaderAssignmentGrid)
                        ' The sub-tab grids and rule lists are marked on every validation failure
                        ' of this branch, whichever of the two checks failed.
                        HelperFunctions.DisplayValidationErrors(auxiliaryOutputsSetup.AuxiliaryOutputsSetupGrid)
                        HelperFunctions.DisplayValidationErrors(inputsSetup.InputsSetupGrid)
                        HelperFunctions.DisplayValidationErrors(iocbsSetup.IOCBInputsGrid)
                        HelperFunctions.DisplayValidationErrors(iocbsSetup.IOCBOutputsGrid)
                        HelperFunctions.DisplayDependentValidationErrors(iocbsSetup.IOCBRules)
                        HelperFunctions.DisplayDependentValidationErrors(globalIORuleSetup.GlobalIORules)
                        ' Intrusion Settings Validate
                        HelperFunctions.DisplayValidationErrors(IntrusionSetupControl.ICUZonesGrid)
                        HelperFunctions.DisplayValidationErrors(IntrusionSetupControl.ICUPartitionsGrid)
                        HelperFunctions.DisplayValidationErrors(IntrusionSetupControl.ICUUsersGrid)

                        MessageBox.Show(strBuilder.ToString, CStr(GetResource("Hardware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    Else

                        Try
                            'Save.
                            dev.Save()

                            ' The marks set by the failure branch are cleared only after dev.Save
                            ' returns. If Save throws, the catches below leave the grids as they
                            ' were.
                            HelperFunctions.ResetValidationErrors(doorsSetup.DoorReaderAssignmentGrid)
                            HelperFunctions.ResetValidationErrors(auxiliaryOutputsSetup.AuxiliaryOutputsSetupGrid)
                            HelperFunctions.ResetValidationErrors(inputsSetup.InputsSetupGrid)
                            HelperFunctions.ResetValidationErrors(iocbsSetup.IOCBInputsGrid)
                            HelperFunctions.ResetValidationErrors(iocbsSetup.IOCBOutputsGrid)
                            HelperFunctions.ResetDependentValidationErrors(iocbsSetup.IOCBRules)
                            HelperFunctions.ResetDependentValidationErrors(globalIORuleSetup.GlobalIORules)
                            HelperFunctions.ResetValidationErrors(IntrusionSetupControl.ICUZonesGrid)
                            HelperFunctions.ResetValidationErrors(IntrusionSetupControl.ICUPartitionsGrid)
                            HelperFunctions.ResetValidationErrors(IntrusionSetupControl.ICUUsersGrid)

                            isSaved = True
                        Catch securityException As SecurityException
                            ' A SecurityException from the save gets the same no-permission
                            ' message as the role check at the top, reusing concurrencyTitle to
                            ' hold the Hardware title.
                            concurrencyTitle = CType(GetResource("Hardware", Nothing), String)
                            Dim readable As String = String.Format(GetResource("NoPermissionToEdit", Nothing), concurrencyTitle)
                            MessageBox.Show(readable, concurrencyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioDatabaseConnectionLostException
                            ' A connection lost during the save gets the same message as the
                            ' connection check at the start of Save.
                            MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioValidationException
                            ' Errors found during the save itself are pushed back onto the tab's
                            ' bindings so the affected fields show them. The exception text is
                            ' then shown.
                            ValidationHelper.RevalidateBindings(ACUsTab, ex.InvalidPropertyErrors)
                            MessageBox.Show(ex.Message, CStr(GetResource("Hardware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioConcurrencyException
                            ' Answering No refreshes with False and leaves isSaved False.
                            ' Answering Yes refreshes with True and calls Save again for the same
                            ' tab, and that call's result becomes this call's result. A repeat
                            ' conflict prompts again, so retries continue only while the user
                            ' keeps choosing Yes.
                            If MessageBox.Show(ConcurrencyMessage, concurrencyTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                dev.Refresh(False)
                            Else
                                dev.Refresh(True)
                                isSaved = Save(tabName)
                            End If
                        Catch ex As ItemAlreadyDeleted
                            ' A deleted item shows the DevicesDeleted text under the ItemDeleted
                            ' title, refreshes with False, and reports failure.
                            concurrencyTitle = CType(GetResource("ItemDeleted", Nothing), String)
                            ConcurrencyMessage = CType(GetResource("DevicesDeleted", Nothing), String)
                            MessageBox.Show(ConcurrencyMessage, concurrencyTitle, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                            dev.Refresh(False)
                            isSaved = False
                        Catch ex As NoLicensesAvailableException
                            ' The license exception's own message is shown, with the assembly
                            ' title as the caption.
                            MessageBox.Show(ex.Message, FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As Exception
                            ' Any exception not caught above gets the generic SaveError text, and
                            ' its full ToString is logged. VB tests Catch clauses in order, so
                            ' this one must stay last to leave the specific handlers reachable.
                            MessageBox.Show(CStr(GetResource("SaveError", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            ErrorManagement.LogError(ex.ToString)
                        End Try
                    End If
                Case "ElevatorsTab"
                    ' The elevator bank is the data context of bankSetup itself. Its Save and
                    ' Refresh take an extra argument, passed here as Nothing.
                    Dim bank = TryCast(bankSetup.DataContext, Bank)
                    If bank Is Nothing Then Return isSaved

                    ' Uses the same Or-based double validation as the ACU branch, but failures are
                    ' marked through ValidationHelper.RevalidateBindings and no sub-tab grids are
                    ' involved.
                    If Not ValidationHelper.IsValid(ElevatorsTab, strErrors) Or Not bank.Validate(valErrors) Then
                        ValidationHelper.RevalidateBindings(ElevatorsTab, valErrors)
                        For Each [each] In valErrors
                            Dim errMsg As String = String.Format("{0}: {1}", [each].InstanceName, [each].ErrorMessage)
                            If Not strErrors.Contains(errMsg) Then
                                strErrors.Add(errMsg)
                            End If
                        Next
                        Dim strBuilder As New StringBuilder
                        For Each errString As String In strErrors
                            strBuilder.AppendLine(errString)
                        Next

                        MessageBox.Show(strBuilder.ToString, CStr(GetResource("Hardware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        Try
                            bank.Save(Nothing)
                            isSaved = True
                        Catch securityException As SecurityException
                            concurrencyTitle = CType(GetResource("Hardware", Nothing), String)
                            Dim readable As String = String.Format(GetResource("NoPermissionToEdit", Nothing), concurrencyTitle)
                            MessageBox.Show(readable, concurrencyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioValidationException
                            ValidationHelper.RevalidateBindings(ElevatorsTab, ex.InvalidPropertyErrors)
                            MessageBox.Show(ex.Message, CStr(GetResource("Hardware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioConcurrencyException
                            If MessageBox.Show(ConcurrencyMessage, concurrencyTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                bank.Refresh(False, Nothing)
                            Else
                                bank.Refresh(True, Nothing)
                                ' The retry mirrors the ACU branch: refresh with True, then
                                ' re-enter Save for ElevatorsTab.
                                isSaved = Save(tabName)
                            End If
                        Catch ex As ItemAlreadyDeleted
                            concurrencyTitle = CType(GetResource("ItemDeleted", Nothing), String)
                            ConcurrencyMessage = CType(GetResource("DevicesDeleted", Nothing), String)
                            MessageBox.Show(ConcurrencyMessage, concurrencyTitle, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                            bank.Refresh(False, Nothing)
                            isSaved = False
                        Catch ex As NoLicensesAvailableException
                            MessageBox.Show(ex.Message, FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioDatabaseConnectionLostException
                            MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As Exception
                            MessageBox.Show(CStr(GetResource("SaveError", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            ErrorManagement.LogError(ex.ToString)
                        End Try
                    End If
                Case "DoorGroupTab"
                    ' The door group comes straight from DoorGroupSetup's data context. A missing
                    ' or differently typed context returns False.
                    Dim dev = TryCast(DoorGroupSetup.DataContext, DoorGroup)

                    If dev Is Nothing Then Return isSaved

                    If Not ValidationHelper.IsValid(DoorGroupTab, strErrors) Or Not dev.Validate(valErrors) Then
                        ValidationHelper.RevalidateBindings(DoorGroupTab, valErrors)
                        For Each [each] In valErrors
                            Dim errMsg As String = String.Format("{0}: {1}", [each].InstanceName, [each].ErrorMessage)
                            If Not strErrors.Contains(errMsg) Then
                                strErrors.Add(errMsg)
                            End If
                        Next
                        Dim strBuilder As New StringBuilder
                        For Each errString As String In strErrors
                            strBuilder.AppendLine(errString)
                        Next

                        MessageBox.Show(strBuilder.ToString, CStr(GetResource("Hardware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        Try
                            dev.Save()
                            isSaved = True
                        Catch securityException As SecurityException
                            concurrencyTitle = CType(GetResource("Hardware", Nothing), String)
                            Dim readable As String = String.Format(GetResource("NoPermissionToEdit", Nothing), concurrencyTitle)
                            MessageBox.Show(readable, concurrencyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioValidationException
                            ValidationHelper.RevalidateBindings(DoorGroupTab, ex.InvalidPropertyErrors)
                            MessageBox.Show(ex.Message, CStr(GetResource("Hardware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioConcurrencyException
                            If MessageBox.Show(ConcurrencyMessage, concurrencyTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                dev.Refresh(False)
                            Else
                                dev.Refresh(True)
                                isSaved = Save(tabName)
                            End If
                        Catch ex As NoLicensesAvailableException
                            MessageBox.Show(ex.Message, FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioDatabaseConnectionLostException
                            MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As Exception
                            MessageBox.Show(CStr(GetResource("SaveError", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            ErrorManagement.LogError(ex.ToString)
                        End Try
                    End If
                Case "VideoDeviceTab"
                    ' The video device is taken from VideoDeviceDetailsContent. Its Refresh takes
                    ' a second argument passed as Nothing, like the bank's.
                    Dim spc = TryCast(VideoDeviceDetailsContent.DataContext, VideoDevice)
                    If spc Is Nothing Then
                        Return isSaved
                    End If

                    If Not ValidationHelper.IsValid(VideoDeviceTab, strErrors) Or Not spc.Validate(valErrors) Then
                        ValidationHelper.RevalidateBindings(VideoDeviceTab, valErrors)
                        For Each [each] In valErrors
                            Dim errMsg As String = String.Format("{0}: {1}", [each].InstanceName, [each].ErrorMessage)
                            If Not strErrors.Contains(errMsg) Then
                                strErrors.Add(errMsg)
                            End If
                        Next
                        Dim strBuilder As New StringBuilder
                        For Each errString As String In strErrors
                            strBuilder.AppendLine(errString)
                        Next
                        MessageBox.Show(strBuilder.ToString)
                    Else
                        Try
                            spc.Save()
                            isSaved = True
                        Catch securityException As SecurityException
                            concurrencyTitle = CType(GetResource("Hardware", Nothing), String)
                            Dim readable As String = String.Format(GetResource("NoPermissionToEdit", Nothing), concurrencyTitle)
                            MessageBox.Show(readable, concurrencyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioValidationException
                            ValidationHelper.RevalidateBindings(VideoDeviceTab, ex.InvalidPropertyErrors)
                            MessageBox.Show(ex.Message, CStr(GetResource("Hardware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioConcurrencyException
                            If MessageBox.Show(ConcurrencyMessage, concurrencyTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                spc.Refresh(False, Nothing)
                            Else
                                spc.Refresh(True, Nothing)
                                isSaved = Save(tabName)
                            End If
                        Catch ex As ValvivioDatabaseConnectionLostException
                            MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As Exception
                            MessageBox.Show(CStr(GetResource("SaveError", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            ErrorManagement.LogError(ex.ToString)
                        End Try
                    End If
                Case "IntrusionTab"
                    ' Unlike the other tabs, the controller is the item selected in
                    ' IntrusionListing rather than a control's data context.
                    Dim spc = TryCast(IntrusionListing.SelectedValue, ICU)
                    If spc Is Nothing Then
                        'No intrusion controller was selected so don't save.
                        Return isSaved
                    End If

                    If Not ValidationHelper.IsValid(IntrusionTab, strErrors) Or Not spc.Validate(valErrors) Then
                        ValidationHelperOld.ShowValidationErrors(IntrusionTab, valErrors)
                        For Each [each] In valErrors
                            Dim errMsg As String = String.Format("{0}: {1}", [each].InstanceName, [each].ErrorMessage)
                            If Not strErrors.Contains(errMsg) Then
                                strErrors.Add(errMsg)
                            End If
                        Next
                        Dim strBuilder As New StringBuilder
                        For Each errString As String In strErrors
                            strBuilder.AppendLine(errString)
                        Next
                        MessageBox.Show(strBuilder.ToString, CStr(GetResource("Hardware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    ElseIf Not spc.Partitions.AllPartitionsDisarmed() AndAlso spc.Users.Where(Function(use) use.IsArmed).Count > 0 Then
                        MessageBox.Show(CStr(GetResource("ICUMustDisarmToSave", Nothing)), CStr(GetResource("Hardware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        Try
                            spc.Save()
                            isSaved = True
                        Catch securityException As SecurityException
                            concurrencyTitle = CType(GetResource("Hardware", Nothing), String)
                            Dim readable As String = String.Format(GetResource("NoPermissionToEdit", Nothing), concurrencyTitle)
                            MessageBox.Show(readable, concurrencyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioValidationException
                            ValidationHelper.RevalidateBindings(IntrusionTab, ex.InvalidPropertyErrors)
                            MessageBox.Show(ex.Message, CStr(GetResource("Hardware", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Catch ex As ValvivioConcurrencyException
                            If MessageBox.Show(ConcurrencyMessage, concurrencyTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                spc.Refresh(False)
                            Else
                                spc.Refresh(True)
                                ' The retry works as in the other branches, though the intrusion
                                ' controller's Refresh takes only the Boolean.
                                isSaved = Save(tabName)
                            End If
                        Catch ex As ItemAlreadyDeleted
                            concurrencyTitle = CType(GetResource("ItemDeleted", Nothing), String)
                            ConcurrencyMessage = CType(GetResource("DevicesDeleted", Nothing), String)

                            MessageBox.Show(ConcurrencyMessage, concurrencyTitle, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                            spc.Refresh(False)
                            isSaved = False
                        Catch ex As Exception
                            MessageBox.Show(CStr(GetResource("SaveError", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            ErrorManagement.LogError(ex.ToString)
                        End Try
                    End If
            End Select

            ' Reached after any branch, including a tab name that matches no Case, which leaves
            ' isSaved False.
            Return isSaved
        End Using
    End Function

#End Region 'Methods

End Class
