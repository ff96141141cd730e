Imports System.Threading
Imports System.Windows.Navigation
Imports Valvivio.ResourceTools

''' <summary>
''' The settings every client shares (ApplicationSettings.AppSettings): working sites, names,
''' PINs, passwords and photo sizes. Only a Master user changes them; the main window re-reads the
''' working options and the banner after a save.
''' </summary>
Public Class ApplicationUtilities

    Private Sub ApplicationUtilities_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' NavigationService_Navigating removes the handler when leaving is allowed.
        RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Writes the settings; True when they were written.
    ''' </summary>
    Public Function Save() As Boolean
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), Me.Title), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        If Not DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()
            Return False
        End If

        Dim errorList As New List(Of String)
        Dim validationErrorList As New List(Of ValvivioValidationError)
        If ValidationHelper.IsValid(SettingsGrid, errorList) AndAlso ApplicationSettings.AppSettings.Validate(validationErrorList) Then
            Try
                ApplicationSettings.AppSettings.Save()
                Return True
            Catch ex As ValvivioConcurrencyException
                If MessageBox.Show(CStr(LocalizationExtension.GetResource("ConcurrencyExceptionMessage")), CStr(LocalizationExtension.GetResource("ConcurrencyExceptionTitle")), MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                    Refresh()
                Else
                    Return Save()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()
            Catch ex As Exception
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("SaveError")), Me.Title)
            End Try
        Else
            For Each validationError As ValvivioValidationError In validationErrorList
                If Not errorList.Contains(validationError.ErrorMessage) Then errorList.Add(validationError.ErrorMessage)
            Next
            HelperFunctions.DisplayErrorMessage(String.Join(Environment.NewLine, errorList), Me.Title)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads the settings again and shows them.
    ''' </summary>
    Public Sub Refresh()
        ApplicationSettings.Refresh()
        SettingsGrid.GetBindingExpression(FrameworkElement.DataContextProperty).UpdateTarget()
    End Sub

    ''' <summary>
    ''' True when the page may be left: nothing changed, the user saved, or the user dropped the
    ''' changes.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        If Not ApplicationSettings.AppSettings.WasModified Then Return True

        Select Case MessageBox.Show(CStr(LocalizationExtension.GetResource("SaveChangesQuestion")), CStr(LocalizationExtension.GetResource("ConfirmExit")), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
            Case MessageBoxResult.Yes
                Using New WaitCursor
                    Return Save()
                End Using
            Case MessageBoxResult.No
                ApplicationSettings.AppSettings.RejectChanges()
                SettingsGrid.GetBindingExpression(FrameworkElement.DataContextProperty).UpdateTarget()
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        If DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

End Class
