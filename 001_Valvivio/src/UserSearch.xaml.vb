Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Lists users from the current principal's Principals collection. Adding and deleting check the
''' database connection first, and every action shows permission failures in a message box instead
''' of throwing.
''' </summary>
Public Class UserSearch
    Inherits Page
    Private _userPage As Page

    ''' <summary>
    ''' editPage is shared by the add and open actions; each sets its DataContext just before
    ''' navigating. DirectCast throws if the thread principal is not a ValvivioPrincipal. The
    ''' database message does not stop construction.
    ''' </summary>
    Sub New(ByVal editPage As Page)
        Me.InitializeComponent()
        Me.DataContext = DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Principals

        _userPage = editPage

        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            ' Display a message to the user noting that the database was not found by the application
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If

    End Sub
    Private Sub UserSearch_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'Bindings related to permissions
        UpdatePermissionBindings()

        UserGridView.Focus()
    End Sub

    ''' <summary>
    ''' GetBindingExpression returns Nothing when the property has no binding, so these lines throw
    ''' if a binding is removed from the markup. UpdateTarget re-reads the source on every load,
    ''' including after navigating back.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        AddButton.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        DeleteColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        UserGridCount.GetBindingExpression(ContentControl.ContentProperty).UpdateTarget()
    End Sub

#Region "GridView Control"


    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            ' Display a message to the user noting that the connection to the database was lost and,
            ' therefore, the desired operation cannot be completed
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Try
            Dim newUser As ValvivioPrincipal
            ' DataContext must still be the ValvivioPrincipalList set in the constructor. When
            ' Create returns Nothing, the page stays here.
            newUser = DirectCast(DataContext, ValvivioPrincipalList).Create()

            If newUser IsNot Nothing Then
                _userPage.DataContext = newUser
                NavigationService.Navigate(_userPage)
            End If

        Catch ex As Security.SecurityException
            'Permission denied
            Dim objectType As String = ResourceTools.LocalizationExtension.GetResource("User", Nothing)

            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), objectType), objectType, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            ' if connection is lost when adding a user
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Has no Handles clause. The row's user is read late-bound from e.OriginalSource, outside the
    ''' Try, so a source without a DataContext member throws to the caller.
    ''' </summary>
    Private Sub DeleteUser(sender As Object, e As RoutedEventArgs)
        Dim objectType As String = ResourceTools.LocalizationExtension.GetResource("User", Nothing)

        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            ' Display a message to the user noting that the connection to the database was lost and,
            ' therefore, the desired operation cannot be completed
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        'Deleting a user with the grid should be done without having opened the user
        Dim selUsr As ValvivioPrincipal = TryCast(e.OriginalSource.DataContext, ValvivioPrincipal)

        Try
            If selUsr IsNot Nothing Then
                ' Comparing against the thread principal stops users from deleting themselves.
                ' They get the no-permission message with their own name.
                If selUsr.Equals(System.Threading.Thread.CurrentPrincipal) Then
                    Dim informationMessage As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), selUsr.Name)
                    MessageBox.Show(informationMessage, objectType, MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    ' MessageBoxResult.No is the default button, so pressing Enter does not
                    ' delete.
                    Dim informationMessage As String = String.Format(ResourceTools.LocalizationExtension.GetResource("ConfirmUserDeletion", Nothing), selUsr.Name)

                    'The delete message context should be similar to the following message: "Are you sure you want to delete user 'user name'?"
                    If MessageBox.Show(informationMessage, objectType, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        DirectCast(DataContext, ValvivioPrincipalList).Delete(selUsr)
                    End If
                End If
            End If
        Catch ex As Security.SecurityException
            'Permission denied
            Dim errorMessage As String = ""

            If selUsr IsNot Nothing Then
                errorMessage = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), selUsr.Name)
            Else
                errorMessage = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), objectType)
            End If

            MessageBox.Show(errorMessage, objectType, MessageBoxButton.OK, MessageBoxImage.Error)

            'Reject changes on the deleted user
            If selUsr IsNot Nothing Then selUsr.RejectChanges()
        Catch ex As ValvivioDatabaseConnectionLostException
            ' if connection is lost when deleting a user
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

            ' Every failure path calls RejectChanges on the user, so keep that in step when adding
            ' another Catch.
            If selUsr IsNot Nothing Then selUsr.RejectChanges()
        Catch ex As Exception
            MessageBox.Show(ex.Message, objectType, MessageBoxButton.OK, MessageBoxImage.Error)

            'Reject changes on the deleted user
            If selUsr IsNot Nothing Then selUsr.RejectChanges()
        End Try
    End Sub

    Private Sub UserGridView_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles UserGridView.MouseDoubleClick
        ' NavigationService is Nothing when the page is not hosted in a navigation container, and
        ' then a double-click does nothing.
        If NavigationService IsNot Nothing Then
            Dim selectedUser As ValvivioPrincipal = TryCast(UserGridView.SelectedItem, ValvivioPrincipal)
            If selectedUser Is Nothing Then Exit Sub
            ' Either role is enough to open a user, and no database check is made here.
            If System.Threading.Thread.CurrentPrincipal.IsInRole("View-Users") OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                _userPage.DataContext = selectedUser
                ' Navigate returns False when navigation is cancelled. Clearing DataContext stops
                ' the shared page from holding this user.
                If Not NavigationService.Navigate(_userPage) Then _userPage.DataContext = Nothing
            Else
                Dim objectType As String = ResourceTools.LocalizationExtension.GetResource("User", Nothing)
                Dim errorMessage As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), objectType)

                MessageBox.Show(errorMessage, objectType, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub

    Public Sub Refresh()
        DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Principals.Refresh(False)
    End Sub

#End Region

End Class
