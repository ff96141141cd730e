' Handles the credential, photo and visit sections of a person page, working on the shared _person
' record. Credential deletes and clones raise _deletingCredential or _addingCredential only while
' the collection changes, and reset them in Finally blocks. Photo handlers change PhotoSelector's
' selection, and RefreshPhotoBinding rebinds DisplayPhoto to the default photo or the chosen one.
' Visit handlers schedule visits, add or remove attendees through routed commands, filter
' candidates by _filterText, and offer quick status changes that also stamp arrival or departure
' times. Popups are closed through clickSenderPopup or by finding the sender's enclosing Popup.
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows.Controls

Partial Public Class PersonPage
    Inherits Page

#Region " Fields "
#End Region

#Region " Methods "
#Region " Credential Panel "

    ''' <summary>
    ''' Asks for confirmation, then removes the selected credential from _person.Credentials; does
    ''' nothing when no credential is selected.
    ''' </summary>
    Private Sub DeleteCredential_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeleteCredential.Click

        If Me.SelectedCredential Is Nothing Then
            Return
        End If

        Try
            ' The format string drops the separator when Description is Nothing, so card 1234
            ' gives "1234", and card 1234 with "Lobby" gives "1234 - Lobby".
            Dim description As String = String.Format(If((SelectedCredential.Description Is Nothing), "{0}", "{0} - {1}"), SelectedCredential.CardNumber, SelectedCredential.Description)
            If HelperFunctions.ConfirmDelete(Utils.GetResource("Credential"), description, Nothing, True) Then
                ' The flag is true only while Remove runs; the inner Finally clears it before
                ' either outer Catch runs, even when Remove throws.
                _deletingCredential = True
                Try
                    Me._person.Credentials.Remove(Me.SelectedCredential)
                Finally
                    _deletingCredential = False
                End Try
            End If
        Catch ex As Security.SecurityException
            ' A SecurityException from the confirmation or the removal is shown as a localized "no
            ' permission to delete" message and is not logged.
            Dim credText As String = Utils.GetResource("Credential")
            Dim noPermissionText As String = String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), credText)
            MessageBox.Show(noPermissionText, credText, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Every other failure is logged in full, and the user sees only a generic delete
            ' error.
            ErrorManagement.LogError(ex.ToString())
            MessageBox.Show(LocalizationExtension.GetResource("DeleteError", Nothing), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Clones the credential that is the button's DataContext, keeping that credential's own Type,
    ''' after checking the database connection and validating the credential being edited.
    ''' </summary>
    Private Sub CloneCredential_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CloneCredential.Click
        If Not DAL.DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim credentialValidity As List(Of String) = New List(Of String)
        Dim validationErrors As New List(Of ValvivioValidationError)

        ' Passes with no DataContext, or when the panel shows the Person (no credential open);
        ' otherwise the card number and then the credential must both validate. AndAlso skips
        ' Validate when the card number fails, so validationErrors stays empty in that case.
        If Me.CredentialInfo.DataContext Is Nothing OrElse (TypeOf (Me.CredentialInfo.DataContext) Is Person OrElse (ValidateCardNumber(credentialValidity) AndAlso DirectCast(Me.CredentialInfo.DataContext, Credential).Validate(validationErrors))) Then
            Try
                Me._addingCredential = True
                Try
                    ' sender and its DataContext are used late-bound here; the clone's type is
                    ' read from the source credential.
                    Me._person.Credentials.AddClone(sender.DataContext, CType(sender.DataContext, Credential).Type)
                Finally
                    Me._addingCredential = False
                End Try
            Catch ex As Security.SecurityException
                Dim credentialText As String = LocalizationExtension.GetResource("Credential", Nothing)
                Dim noPermissionText As String = String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), credentialText)
                MessageBox.Show(noPermissionText, credentialText, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else ' Give the user information about the validation error.

            ' Refreshes the panel's bindings with the collected errors so the failing fields are
            ' marked.
            ValidationHelper.RevalidateBindings(Me.CredentialInfo, validationErrors)

            ' Generate a string that contains the error messages, and avoid any possible duplicates.

            Dim builder As New Text.StringBuilder

            For Each credentialError As String In credentialValidity
                builder.AppendLine(credentialError)
            Next

            For Each validationError As ValvivioValidationError In validationErrors
                ' Each model error is shown as "Instance: Message" and is skipped when the
                ' card-number check already produced the same text, so "Card: Required" from both
                ' lists is listed once.
                Dim formattedError As String = String.Format("{0}: {1}", validationError.Instance, validationError.ErrorMessage)
                If (Not credentialValidity.Contains(formattedError)) Then
                    builder.AppendLine(formattedError)
                End If
            Next

            ' All messages go into one dialog whose caption is the localized "Person" text.
            MessageBox.Show(builder.ToString(), LocalizationExtension.GetResource("Person", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Works like CloneCredential_Click, but the new credential's type is the one the user clicked
    ''' in the "clone as" popup list.
    ''' </summary>
    Private Sub CloneAs_PreviewMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If Not DAL.DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' Stores the enclosing popup and closes it before validation, so the popup closes whether
        ' or not the clone goes ahead.
        clickSenderPopup = DirectCast(sender, FrameworkElement).ParentOfType(Of Popup)()
        ClosePopup()

        Dim credentialValidity As List(Of String) = New List(Of String)
        Dim validationErrors As New List(Of ValvivioValidationError)

        If Me.CredentialInfo.DataContext Is Nothing OrElse (TypeOf (Me.CredentialInfo.DataContext) Is Person OrElse (ValidateCardNumber(credentialValidity) AndAlso DirectCast(Me.CredentialInfo.DataContext, Credential).Validate(validationErrors))) Then
            Try
                Me._addingCredential = True
                Try
                    ' The target type is the DataContext of the ListBoxItem under the mouse
                    ' (e.OriginalSource), cast to CredentialType.
                    Me._person.Credentials.AddClone(sender.DataContext, CType(DirectCast(e.OriginalSource, FrameworkElement).ParentOfType(Of ListBoxItem)().DataContext, CredentialType))
                Finally
                    Me._addingCredential = False
                End Try
            Catch ex As Security.SecurityException
                Dim credentialText As String = LocalizationExtension.GetResource("Credential", Nothing)
                Dim noPermissionText As String = String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), credentialText)
                MessageBox.Show(noPermissionText, credentialText, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Else ' Give the user information about the validation error.

            ValidationHelper.RevalidateBindings(Me.CredentialInfo, validationErrors)

            ' Generate a string that contains the error messages, and avoid any possible duplicates.

            Dim builder As New Text.StringBuilder

            For Each credentialError As String In credentialValidity
                builder.AppendLine(credentialError)
            Next

            For Each validationError As ValvivioValidationError In validationErrors
                Dim formattedError As String = String.Format("{0}: {1}", validationError.Instance, validationError.ErrorMessage)
                If (Not credentialValidity.Contains(formattedError)) Then
                    builder.AppendLine(formattedError)
                End If
            Next

            MessageBox.Show(builder.ToString(), LocalizationExtension.GetResource("Person", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

#End Region ' Credential Panel

#Region " Photo Panel "

#Region " Methods "

    ''' <summary>
    ''' Only changes the selection; WPF raises SelectionChanged only when the index actually
    ''' changes, and that handler then calls the parameterless overload to rebind.
    ''' </summary>
    Private Sub RefreshPhotoBinding(ByVal index As Integer)
        PhotoSelector.SelectedIndex = index
    End Sub

    ''' <summary>
    ''' Replaces DisplayPhoto's Source binding with a new one that goes through
    ''' PersonBitmapImageConverter, choosing what to show from _person and the selector state.
    ''' </summary>
    Private Sub RefreshPhotoBinding()
        Dim converter As New PersonBitmapImageConverter

        Dim binding As New Binding()
        binding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        binding.Converter = converter

        Dim index As Integer = PhotoSelector.SelectedIndex
        Dim currentBinding As Binding = BindingOperations.GetBinding(DisplayPhoto, Image.SourceProperty)

        If _person Is Nothing Then
            binding.Source = Nothing
        ElseIf _person.DefaultPhoto Is Nothing OrElse _person.DefaultPhoto.Equals(PhotoSelector.SelectedItem) OrElse index < 0 OrElse _person.Photos.Count <= 1 Then
            binding.Path = New PropertyPath("DefaultPhoto")
        Else
            ' Otherwise the binding points straight at the selected photo; with 3 photos and a
            ' non-default item selected at index 2, Source is Photos(2).
            binding.Source = _person.Photos.Item(index)
        End If

        DisplayPhoto.SetBinding(Image.SourceProperty, binding)

        ' Forces the image to re-read its source now, instead of waiting for a property change.
        Dim imageBinding As BindingExpression = DisplayPhoto.GetBindingExpression(Image.SourceProperty)
        If imageBinding IsNot Nothing Then
            imageBinding.UpdateTarget()
        End If
    End Sub

#End Region ' Methods

#Region " Events "

#Region " ListBox Events "

    ''' <summary>
    ''' Resets an impossible selection before rebinding. With no person or no Photos collection, or
    ''' with an empty collection and an index above 0, the index becomes -1; index 0 on an empty
    ''' collection is left alone.
    ''' </summary>
    Private Sub PhotoSelector_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles PhotoSelector.SelectionChanged
        If _person IsNot Nothing AndAlso _person.Photos IsNot Nothing Then
            If _person.Photos.Count = 0 AndAlso PhotoSelector.SelectedIndex > 0 Then
                PhotoSelector.SelectedIndex = -1
            End If
        Else
            PhotoSelector.SelectedIndex = -1
        End If

        RefreshPhotoBinding()
    End Sub

#End Region ' ListBox Events

#Region " Button Click Events "

    ''' <summary>
    ''' Opens the image editor modally in add mode. ShowDialog blocks, so the count read afterwards
    ''' shows whether a photo was added.
    ''' </summary>
    Private Sub AddPhoto_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddPhoto.Click
        If _person Is Nothing Then
            Return
        End If

        Dim editor As New ImageEditorUI()
        editor.DataContext = _person
        editor.IsEditing = False

        ' Holds -1 when Photos is Nothing, so a collection that appears during the dialog also
        ' counts as a change.
        Dim index As Integer = -1
        If _person.Photos IsNot Nothing Then
            index = _person.Photos.Count
        End If

        Dim dialog As New ValvivioDialogWindow()
        dialog.Content = editor
        dialog.ResizeMode = ResizeMode.NoResize
        dialog.Title = LocalizationExtension.GetResource("ImageEditor", Nothing)
        dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        dialog.ShowDialog()

        ' If the count changed, selects the last photo; for example, 2 photos before and 3 after
        ' selects index 2.
        If _person.Photos IsNot Nothing AndAlso index <> _person.Photos.Count Then
            RefreshPhotoBinding(_person.Photos.Count - 1)
        End If

    End Sub

    ''' <summary>
    ''' Deletes the selected photo after a Yes/No confirmation, then keeps a valid selection.
    ''' </summary>
    Private Sub DeletePhoto_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeletePhoto.Click

        Try
            Dim index As Integer = PhotoSelector.SelectedIndex
            If index < 0 Then
                Return
            End If

            Dim result As MessageBoxResult = MessageBox.Show(LocalizationExtension.GetResource("ConfirmPersonPhotoDeletion", Nothing), Title, MessageBoxButton.YesNo, MessageBoxImage.Warning)

            If result = MessageBoxResult.Yes Then
                _person.Photos.Remove(PhotoSelector.SelectedItem)
                ' Deleting the last item steps the index back. With 3 photos, deleting index 2
                ' leaves 2 photos and selects 1; deleting the only photo gives -1.
                If index >= _person.Photos.Count Then
                    index -= 1
                End If
                PhotoSelector.SelectedIndex = index
                If PhotoSelector.SelectedIndex = _person.Photos.Count Then
                    RefreshPhotoBinding(_person.Photos.Count - 1)
                Else
                    RefreshPhotoBinding(PhotoSelector.SelectedIndex)
                End If
            End If
        Catch ex As Exception
            Dim message As String = LocalizationExtension.GetResource("ErrorDeletingPhoto", Nothing)
            ' The log entry is "Delete Error", a newline, the exception text, a newline, and the
            ' stack trace.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", System.Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, LocalizationExtension.GetResource("DeletePhoto", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the selected photo in the editor in edit mode; does nothing when there is no person,
    ''' no photos or no selection.
    ''' </summary>
    Private Sub EditPhoto_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles EditPhoto.Click
        If _person Is Nothing OrElse _person.Photos.Count = 0 OrElse PhotoSelector.SelectedIndex < 0 Then
            Return
        End If

        Dim editor As New ImageEditorUI()
        editor.DataContext = _person
        editor.IsEditing = True
        editor.ImageIndex = PhotoSelector.SelectedIndex

        Dim selectedExtension As ImageExtension = _person.Photos(PhotoSelector.SelectedIndex).Extension
        ' The Telerik format provider is chosen from the photo's extension name; without a
        ' matching provider the editor is never opened.
        Dim editingImageProvider = Telerik.Windows.Media.Imaging.FormatProviders.ImageFormatProviderManager.GetFormatProviderByExtension(selectedExtension.ToString())

        If editingImageProvider Is Nothing Then Return
        ' The stored image data is imported into the Telerik editor, and the original extension is
        ' passed along.
        editor.TelerikImageEditorUI.Image = editingImageProvider.Import(_person.Photos(PhotoSelector.SelectedIndex).Image)
        editor.ExistingImageExtension = selectedExtension.ToString

        Dim dialog As New ValvivioDialogWindow()
        dialog.Content = editor
        dialog.ResizeMode = ResizeMode.NoResize
        dialog.Title = LocalizationExtension.GetResource("ImageEditor", Nothing)
        dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        dialog.ShowDialog()
        editor.IsEditing = False
        ' After the modal dialog closes, the list items are redrawn and editor.ImageIndex, which
        ' the editor may have changed, is selected.
        Me.PhotoSelector.Items.Refresh()
        RefreshPhotoBinding(editor.ImageIndex)

        ' The image target is forced to update because re-selecting the same index raises no
        ' SelectionChanged, so the edited image would not otherwise appear.
        Dim imageBinding As BindingExpression = DisplayPhoto.GetBindingExpression(Image.SourceProperty)
        If imageBinding IsNot Nothing Then
            imageBinding.UpdateTarget()
        End If

    End Sub

    ''' <summary>
    ''' Turns vertical wheel movement into horizontal scrolling of the first ScrollViewer found
    ''' inside the event source: a positive Delta scrolls left, zero or negative scrolls right.
    ''' </summary>
    Private Sub PhotoSelector_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim scrollViewer As ScrollViewer = FindVisualChild(Of ScrollViewer)(e.Source)

        If scrollViewer Is Nothing Then Return
        If e.Delta > 0 Then
            scrollViewer.LineLeft()
        Else
            scrollViewer.LineRight()
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree. Each child is tested before its descendants, later
    ''' siblings are searched only after earlier subtrees, and Nothing is returned when no match
    ''' exists.
    ''' </summary>
    Private Function FindVisualChild(Of T As Visual)(ByVal visual As Visual) As T
        Dim childVisual As Visual = Nothing

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(visual) - 1
            childVisual = CType(VisualTreeHelper.GetChild(visual, i), Visual)

            If childVisual IsNot Nothing Then
                Dim child As T = TryCast(childVisual, T)

                If child IsNot Nothing Then
                    Return child
                Else
                    Dim grandChild As T = FindVisualChild(Of T)(childVisual)

                    If grandChild IsNot Nothing Then
                        Return grandChild
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function
#End Region ' Button Click Events

#End Region ' Events

#End Region ' Photo Panel

#Region " Schedule Visit "

    ''' <summary>
    ''' Creates a visit for _person once the database is reachable, and selects it in the grid when
    ''' ScheduleVisit returns one.
    ''' </summary>
    Private Sub ScheduleVisit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Not DAL.DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        If _person IsNot Nothing Then
            Try
                Dim newVisit As Visit = _person.ScheduleVisit()
                If newVisit IsNot Nothing Then
                    Me.ScheduledVisitsGridView.SelectedItem = newVisit
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Security.SecurityException
                ' Permission failures show the exception's own message rather than a localized
                ' text.
                MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Commits the grid edit as soon as a cell's drop-down closes, so the chosen value is applied
    ''' without leaving the cell.
    ''' </summary>
    Private Sub Cell_DropDownClosed(sender As Object, e As System.EventArgs)
        Me.ScheduledVisitsGridView.CommitEdit()
    End Sub

#End Region ' Schedule Visit

#Region " Add/Remove Attendee "

    ''' <summary>
    ''' The command parameter is the attendee PersonList; the person is the DataContext of the
    ''' element that raised the command.
    ''' </summary>
    Private Sub AddPerson_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim list As PersonList = TryCast(e.Parameter, PersonList)

        If list IsNot Nothing Then
            list.Add(e.OriginalSource.DataContext)
        End If

        ' The PossibleAttendeesCVS view is refreshed even when no PersonList was given, so its
        ' filter and sort run again.
        DirectCast(e.Source.FindResource("PossibleAttendeesCVS"), CollectionViewSource).View.Refresh()
    End Sub

    Private Sub AddPerson_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub RemovePerson_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim list As PersonList = TryCast(e.Parameter, PersonList)

        If list IsNot Nothing Then
            list.Remove(e.OriginalSource.DataContext)
        End If
    End Sub

    ''' <summary>
    ''' The page's own person cannot be removed from a visit's attendees; anyone else can.
    ''' </summary>
    Private Sub RemovePerson_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If Equals(e.OriginalSource.DataContext, _person) Then
            e.CanExecute = False
        Else
            e.CanExecute = True
        End If
    End Sub

#End Region ' Add/Remove Attendee

#Region " Search Upper List "

    Private Sub ShowAddAttendeePopUp_Click(sender As Object, e As RoutedEventArgs)
        ' Toggles the add-attendee popup, so a second click closes it.
        Me.AddAttendeePopup.IsOpen = Not Me.AddAttendeePopup.IsOpen
    End Sub

    Private Sub VisitorPersonNameCriteria_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' Stores the lowercased criteria in _filterText and refreshes the view so its filter runs
        ' again with the new text.
        _filterText = CType(e.OriginalSource, TextBox).Text.ToLower()
        DirectCast(sender.FindResource("PossibleAttendeesCVS"), CollectionViewSource).View.Refresh()
    End Sub

    Private Sub CriteriaTextBox_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Clearing on load means each time the box is loaded it starts empty; if it held text,
        ' Clear raises TextChanged, which resets _filterText.
        DirectCast(sender, TextBox).Clear()
    End Sub

#End Region ' Search Upper List

#Region " Quick Status Change "

    ''' <summary>
    ''' Rebuilds the drop-down's status choices from the visit's current status each time it opens.
    ''' Scheduled offers Cancelled and HasArrived, HasArrived offers Cancelled, and any other status
    ''' gives an empty list.
    ''' </summary>
    Private Sub RadSplitButton_DropDownOpening(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim splitButton As Telerik.Windows.Controls.RadSplitButton = CType(e.OriginalSource, Telerik.Windows.Controls.RadSplitButton)
        Dim listBox As ListBox = TryCast(splitButton.DropDownContent, ListBox)
        Dim visit As Visit = TryCast(CType(splitButton, FrameworkElement).DataContext, Visit)
        If visit IsNot Nothing And listBox IsNot Nothing Then

            listBox.Items.Clear()

            ' Updating these status changes and the options must be done here
            '   so the states of the visitations get refreshed.

            Select Case visit.Status
                Case Enums.VisitStatus.Scheduled
                    listBox.Items.Add(Enums.VisitStatus.Cancelled)
                    listBox.Items.Add(Enums.VisitStatus.HasArrived)
                Case Enums.VisitStatus.HasArrived
                    listBox.Items.Add(Enums.VisitStatus.Cancelled)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Reacts only to additions, so clearing the list on reopening does not trigger a change. It
    ''' closes the enclosing popup, then applies the chosen status, which was stored as an enum
    ''' value and is converted through Integer.
    ''' </summary>
    Private Sub VisitStatusOptions_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then
            Dim listBox As ListBox = TryCast(e.OriginalSource, ListBox)

            If listBox IsNot Nothing Then
                Dim popup As Popup = listBox.ParentOfType(Of Popup)()

                If popup IsNot Nothing Then
                    popup.IsOpen = False
                End If
                DoQuickStatusChange(CType(listBox.DataContext, Visit), CType(CType(listBox.SelectedItem, Integer), Enums.VisitStatus))
            End If
        End If
    End Sub
    ''' <summary>
    ''' A click on the main part of the split button applies the status held in its Content's
    ''' DataContext to the button's visit.
    ''' </summary>
    Private Sub QuickStatusChange_Click(sender As Object, e As RoutedEventArgs)
        Dim quickStatusSplitButton As Telerik.Windows.Controls.RadSplitButton = TryCast(e.OriginalSource, Telerik.Windows.Controls.RadSplitButton)
        If quickStatusSplitButton IsNot Nothing Then
            DoQuickStatusChange(CType(CType(quickStatusSplitButton, FrameworkElement).DataContext, Visit), CType(quickStatusSplitButton.Content.DataContext, Enums.VisitStatus))
        End If
    End Sub

    ''' <summary>
    ''' Sets the status and sends the notification email before stamping times. HasArrived sets
    ''' Arrival to now; HasCheckedOut and Cancelled set Departure to now; other statuses set no
    ''' time.
    ''' </summary>
    Private Sub DoQuickStatusChange(visit As Visit, action As Enums.VisitStatus)
        visit.Status = action
        visit.SendNotificationEmail()
        Select Case action
            Case Enums.VisitStatus.HasArrived
                visit.Arrival = DateTime.Now
            Case Enums.VisitStatus.HasCheckedOut, Enums.VisitStatus.Cancelled
                visit.Departure = DateTime.Now
        End Select
    End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Closes whichever popup contains the clicked button; does nothing outside a popup.
        Dim popup As Popup = DirectCast(sender, FrameworkElement).ParentOfType(Of Popup)()
        If popup IsNot Nothing Then
            popup.IsOpen = False
        End If
    End Sub
#End Region ' Quick Status Change

    ''' <summary>
    ''' Closes the popup recorded by CloneAs_PreviewMouseDown. From another thread it re-runs itself
    ''' on that popup's dispatcher with Invoke, which waits for completion.
    ''' </summary>
    Private Sub ClosePopup()
        If Me.clickSenderPopup.Dispatcher.CheckAccess() Then
            Me.clickSenderPopup.IsOpen = False
        Else
            Me.clickSenderPopup.Dispatcher.Invoke(New ClosePopupDelegate(AddressOf ClosePopup), System.Windows.Threading.DispatcherPriority.Normal)
        End If
    End Sub

    ''' <summary>
    ''' Clears _isDragging and records where the press happened; because GetPosition receives
    ''' Nothing, the point is relative to the root element.
    ''' </summary>
    Private Sub DockPanel_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        _isDragging = False
        _startPosition = e.GetPosition(Nothing)
    End Sub

#End Region ' Methods

End Class
