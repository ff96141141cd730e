' Code-behind for a control that edits the ViewFilter held in its DataContext. A Site dependency
' property passes each new non-Nothing site to the ViewFilterSetupViewModel resource. Buttons
' clear the priority (after confirmation) or the sound, and play or stop the sound, swapping
' button visibility through the SoundStopped callback. Adding users is a mode: AddUserButton
' snapshots ViewFilter.Users into originalUsers, grid selection changes then edit Users directly,
' OK keeps those edits and Cancel restores the snapshot.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows.Controls
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class ViewFilterSetup
    ''' <summary>
    ''' Snapshot of ViewFilter.Users taken when add-user mode opens; Cancel restores Users from it,
    ''' and both OK and Cancel empty it.
    ''' </summary>
    Private originalUsers As New List(Of ValvivioPrincipal)

#Region " Site "

    Private Sub ViewFilterSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' GetBindingExpression returns Nothing when no binding is set, so each of these three
        ' controls must have IsEnabled bound in XAML for UpdateTarget to run.
        ViewFilterGrid.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        AddUserButton.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        UsersItemsControl.GetBindingExpression(IsEnabledProperty).UpdateTarget()
    End Sub

    ''' <summary>
    ''' Default value is Nothing; SiteChanged runs whenever the value changes, whether set from code
    ''' or through a binding.
    ''' </summary>
    Public Shared ReadOnly SiteProperty As DependencyProperty = DependencyProperty.Register("Site", GetType(Site), GetType(ViewFilterSetup), New UIPropertyMetadata(Nothing, AddressOf SiteChanged))
    Friend Shadows Property Site As Site
        Get
            Return GetValue(SiteProperty)
        End Get
        Set(ByVal value As Site)
            SetValue(SiteProperty, value)
        End Set
    End Property

    Private Shared Sub SiteChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim viewFilterSetup As ViewFilterSetup = sender

        ' e.NewValue may be Nothing when the property is cleared; RefreshSite ignores that case.
        viewFilterSetup.RefreshSite(e.NewValue)
    End Sub

    Private Sub RefreshSite(ByVal site As Site)
        If Not site Is Nothing Then
            ' FindResource searches this element and its ancestors; TryCast only guards against a
            ' resource of another type. A Nothing site leaves the view model's current site
            ' unchanged.
            Dim viewFilterSetupVM As ViewFilterSetupViewModel = TryCast(FindResource("ViewFilterSetupVM"), ViewFilterSetupViewModel)
            If Not viewFilterSetupVM Is Nothing Then
                viewFilterSetupVM.Site = site
            End If
        End If
    End Sub

    Private Sub DeletePriorityButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles DeletePriorityButton.Click
        ' Requires DataContext to be a ViewFilter.
        Dim viewFilter As ViewFilter = TryCast(DataContext, ViewFilter)

        If Not viewFilter.Priority Is Nothing Then
            ' Priority is cleared only after the user confirms; the dialog gets the localized
            ' label and the priority's name.
            If HelperFunctions.ConfirmDelete(Utils.GetResource("Priority"), viewFilter.Priority.Name, Nothing, True) Then
                viewFilter.Priority = Nothing
            End If
        End If
    End Sub

    Private Sub DeleteSoundButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles DeleteSoundButton.Click
        Dim viewFilter As ViewFilter = TryCast(DataContext, ViewFilter)
        ' Unlike the priority, the sound is cleared without asking for confirmation.
        If Not viewFilter.Sound Is Nothing Then
            viewFilter.Sound = Nothing
        End If
    End Sub

    Private Sub PlayButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PlayButton.Click
        Dim viewFilter As ViewFilter = TryCast(DataContext, ViewFilter)
        If Not viewFilter Is Nothing Then
            If Not DirectCast(DataContext, ViewFilter).Sound Is Nothing Then
                Try
                    ' Removing before adding keeps a single subscription even when Play is clicked
                    ' again before the previous sound has stopped.
                    RemoveHandler Sound.SoundStopped, AddressOf SoundStopped
                    AddHandler Sound.SoundStopped, AddressOf SoundStopped
                    DirectCast(DataContext, ViewFilter).Sound.Play()
                    ' The buttons swap only if Play did not throw; on InvalidOperationException
                    ' the Play button stays visible and the supported-files message is shown.
                    StopButton.Visibility = Windows.Visibility.Visible
                    PlayButton.Visibility = Windows.Visibility.Collapsed
                Catch ex As InvalidOperationException
                    Dim title As String = GetResource("PlaySound", Nothing)
                    Dim message As String = GetResource("SupportedSoundFiles", Nothing)
                    MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try

            End If
        End If

    End Sub

    Private Sub StopButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles StopButton.Click
        Dim viewFilter As ViewFilter = TryCast(DataContext, ViewFilter)
        If Not viewFilter Is Nothing Then
            If Not DirectCast(DataContext, ViewFilter).Sound Is Nothing Then
                ' The buttons are not switched here; that is left to SoundStopped.
                DirectCast(DataContext, ViewFilter).Sound.Stop()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts the buttons back into the not-playing state. Sound raises SoundStopped on the thread
    ''' that played the sound, so the buttons are set through the dispatcher, and the handler is
    ''' let go until Play adds it again.
    ''' </summary>
    Private Sub SoundStopped()
        RemoveHandler Sound.SoundStopped, AddressOf SoundStopped
        Dispatcher.BeginInvoke(Sub()
                                   StopButton.Visibility = Windows.Visibility.Collapsed
                                   PlayButton.Visibility = Windows.Visibility.Visible
                               End Sub)

    End Sub

    Private Sub TextColorPicker_SelectedColorChanged(sender As Object, e As EventArgs) Handles TextColorPicker.SelectedColorChanged
        Dim viewFilter As ViewFilter = TryCast(DataContext, ViewFilter)
        If Not viewFilter Is Nothing Then
            ' Comparing the string forms means the ViewFilter property is set only when the picked
            ' color actually differs.
            If viewFilter.TextColor <> TextColorPicker.SelectedColor.ToString Then
                viewFilter.TextColor = TextColorPicker.SelectedColor.ToString
            End If

        End If

    End Sub

#End Region


    Private Sub AddUserButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddUserButton.Click
        ' Copies the current users into the snapshot, skipping any already present, before the
        ' grid selection is rebuilt.
        If Not DirectCast(DataContext, ViewFilter).Users Is Nothing Then
            For Each user In DirectCast(DataContext, ViewFilter).Users
                If Not originalUsers.Contains(user) Then
                    originalUsers.Add(user)
                End If
            Next user
            ' UserGrid_SelectionChanged removes deselected users from ViewFilter.Users, which is
            ' why the users were saved first; re-selecting each snapshot user below adds it back.
            UserGrid.SelectedItems.Clear()
            For Each user In originalUsers
                UserGrid.SelectedItems.Add(user)
            Next user
            ' Switches to search mode: hides the user list and the add button and shows the search
            ' section until OK or Cancel.
            UsersSection.Visibility = Windows.Visibility.Collapsed
            AddUserButton.Visibility = Windows.Visibility.Collapsed
            UserSearchSection.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' This is not wired with Handles. Sender's DataContext is taken as the ValvivioPrincipal of
    ''' the clicked entry.
    ''' </summary>
    Private Sub DeleteUserButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If HelperFunctions.ConfirmDelete(Utils.GetResource("UserName"), CType(sender.DataContext, ValvivioPrincipal).Name, Nothing, True) Then
            ' Removes the clicked entry directly from ViewFilter.Users, and only if the user
            ' confirms.
            DirectCast(DataContext, ViewFilter).Users.Remove(CType(sender.DataContext, ValvivioPrincipal))
        End If
    End Sub

    Private Sub OKAddUsersButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKAddUsersButton.Click

        ' Users already holds the selection edits, so OK only drops the snapshot and returns to
        ' the list view.
        originalUsers.Clear()
        UsersSection.Visibility = Windows.Visibility.Visible
        AddUserButton.Visibility = Windows.Visibility.Visible
        UserSearchSection.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub CancelAddUsersButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelAddUsersButton.Click

        ' Rebuilds Users from the snapshot: with snapshot {A, B}, after selecting C and
        ' deselecting B, Users is {A, C}, and this resets it to {A, B}; the Contains check skips
        ' duplicates.
        DirectCast(DataContext, ViewFilter).Users.Clear()
        For Each user In originalUsers
            If Not DirectCast(DataContext, ViewFilter).Users.Contains(user) Then
                DirectCast(DataContext, ViewFilter).Users.Add(user)
            End If
        Next
        originalUsers.Clear()

        UsersSection.Visibility = Windows.Visibility.Visible
        AddUserButton.Visibility = Windows.Visibility.Visible
        UserSearchSection.Visibility = Windows.Visibility.Collapsed
    End Sub

    Private Sub UserGrid_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles UserGrid.SelectionChanged
        ' Acts only when the runtime type of DataContext is exactly ViewFilter, not a derived
        ' type.
        If Me.DataContext.GetType Is GetType(ViewFilter) Then


            ' When an event carries both added and removed items, only the added ones are handled
            ' and the removals are ignored.
            If e.AddedItems.Count > 0 Then

                For Each newItem In e.AddedItems
                    Try
                        Dim selectedViewFilter As ViewFilter = DirectCast(DataContext, ViewFilter)
                        If Not (selectedViewFilter Is Nothing) Then
                            If selectedViewFilter.Users.Contains(newItem) = False Then
                                selectedViewFilter.Users.Add(newItem)
                            End If

                        End If
                    Catch ex As ArgumentException
                        UserGrid.SelectedItems.Remove(newItem)
                        MessageBox.Show(ex.Message, GetResource("ViewFilter", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit For
                    End Try
                Next
            Else
                ' Each deselected user is removed from Users; an ArgumentException shows its
                ' message and stops the loop.
                For Each oldItem In e.RemovedItems
                    Try
                        DirectCast(DataContext, ViewFilter).Users.Remove(oldItem)
                    Catch ex As ArgumentException
                        UserGrid.SelectedItems.Remove(oldItem)
                        MessageBox.Show(ex.Message, GetResource("ViewFilter", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit For
                    End Try
                Next
            End If
        End If
    End Sub

End Class
