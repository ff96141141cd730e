' Lets the signed-in user edit and save the preferences held on the current principal, together
' with person search criteria and a preferences view model that are looked up from the page
' resources by key. On load it hooks page navigation, runs CheckUser and shows or hides the
' preferred sites panel by role. Save, Refresh and ConfirmExit share the WasModified flags of the
' two resources to decide whether to prompt. Leaving the page goes through the Navigating handler,
' which cancels the move unless the database is reachable and ConfirmExit agrees.
#Region "  Imports  "

Imports Valvivio.UI.PersonSearchControl
Imports Valvivio.Controls
Imports System.Threading
Imports System.Windows
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools

#End Region

''' <summary>
''' Interaction logic for UserPreferencesSetup.xaml
''' </summary>
''' <remarks></remarks>
Public Class UserPreferencesSetup

#Region "  Constructors  "

    Public Sub New()
        InitializeComponent()
    End Sub
#End Region


    Private Sub UserPreferences_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' The handler stays attached until NavigationService_Navigating lets a navigation through
        ' and removes it.
        AddHandler Me.NavigationService.Navigating, AddressOf NavigationService_Navigating

        Dim userPreferencesVM As UserPreferencesVM = Me.FindResource("userPreferencesVM")
        If userPreferencesVM IsNot Nothing Then
            userPreferencesVM.CheckUser()
        End If

        ' The panel is hidden only when settings exist, the CMAC flag is on, and the user is in
        ' neither the Master nor the Administrator role; for example, a Master user still sees it
        ' with the flag on, and with no settings loaded every user sees it.
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso _
            Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
            PreferredSites.Visibility = Windows.Visibility.Collapsed
        Else
            PreferredSites.Visibility = Windows.Visibility.Visible
        End If

    End Sub

#Region "Preference Operations"
    ''' <summary>
    ''' Returns False without doing anything when the current principal is not a ValvivioPrincipal,
    ''' and also when saving throws, in which case the error is logged and shown instead of being
    ''' propagated.
    ''' </summary>
    Public Function Save() As Boolean
        Dim wasSaved As Boolean = False
        If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then

            Dim searchCriteria As PersonSearchCriteria = Me.FindResource("SearchCriteria")
            If searchCriteria IsNot Nothing Then
                ' Called before SavePreferences, so whatever it writes into the preferences is
                ' part of the save.
                searchCriteria.SetAsUserPreferences()
            End If

            Try
                CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.SavePreferences()
                wasSaved = True

                Dim userPreferencesVM As UserPreferencesVM = Me.FindResource("userPreferencesVM")
                If userPreferencesVM IsNot Nothing Then
                    ' Cleared only after a successful save, so a failed save leaves the view model
                    ' flagged as modified and ConfirmExit will prompt again.
                    userPreferencesVM.WasModified = False
                End If

            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                Dim errMsg As String = CStr(LocalizationExtension.GetResource("SaveError", Nothing))
                MessageBox.Show(errMsg, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
        Return wasSaved
    End Function

    ''' <summary>
    ''' Sets all modified values back to the currently saved settings
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Refresh()

        Dim userPreferencesVM As UserPreferencesVM = Me.FindResource("userPreferencesVM")
        Dim searchCriteria As PersonSearchCriteria = Me.FindResource("SearchCriteria")

        If userPreferencesVM IsNot Nothing AndAlso searchCriteria IsNot Nothing Then

            ' With pending changes the reset runs only if the user answers Yes; answering No
            ' leaves everything as it is. Without changes the same reset runs with no prompt.
            If searchCriteria.WasModified OrElse userPreferencesVM.WasModified Then

                ' confirm if modified
                Dim confirmMsg As String = CStr(LocalizationExtension.GetResource("ConfirmRefreshUndo", Nothing))
                If MessageBox.Show(confirmMsg, Me.Title, MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    ' The principal's preferences are refreshed first, then the criteria and site
                    ' lists are reset and CheckUser runs again, the same order as the unprompted
                    ' branch.
                    CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.Refresh()
                    userPreferencesVM.WasModified = False
                    searchCriteria.SetToDefaultCriteria()
                    userPreferencesVM.ResetPreferredSites()
                    userPreferencesVM.CheckUser()
                End If

            Else
                CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.Refresh()
                userPreferencesVM.WasModified = False
                searchCriteria.SetToDefaultCriteria()
                userPreferencesVM.ResetPreferredSites()
                userPreferencesVM.CheckUser()
            End If
        End If

    End Sub
#End Region

#Region "Exit Tools"
    ''' <summary>
    ''' Checks for unsaved changes and asks to confirm exit if changes where made
    ''' </summary>
    ''' <returns>True if the user selects yes or no or if no changes were made, 
    ''' returns false if the user selects cancel</returns>
    ''' <remarks></remarks>
    Public Function ConfirmExit() As Boolean
        ' Starts True so that missing resources or an unmodified page let the caller proceed
        ' without any dialog.
        Dim isAnswerYes As Boolean = True
        Dim userPreferencesVM As UserPreferencesVM = Me.FindResource("userPreferencesVM")
        Dim searchCriteria As PersonSearchCriteria = Me.FindResource("SearchCriteria")

        If userPreferencesVM IsNot Nothing AndAlso searchCriteria IsNot Nothing Then
            If searchCriteria.WasModified OrElse userPreferencesVM.WasModified Then
                ' confirm if modified
                Dim msgTitle As String = CStr(LocalizationExtension.GetResource("ConfirmExit", Nothing))
                Dim msgText As String = CStr(LocalizationExtension.GetResource("SaveChangesQuestion", Nothing))
                Dim answer As Windows.MessageBoxResult = MessageBox.Show(msgText, msgTitle, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                Select Case answer
                    Case MessageBoxResult.Yes
                        ' The result follows Save, so a failed save keeps the user on the page.
                        isAnswerYes = Save()
                    Case MessageBoxResult.No
                        ' Discards edits with RejectChanges rather than Refresh, then resets the
                        ' view state in the same order Refresh uses.
                        CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.RejectChanges()
                        userPreferencesVM.WasModified = False
                        searchCriteria.SetToDefaultCriteria()
                        userPreferencesVM.ResetPreferredSites()
                        userPreferencesVM.CheckUser()
                        isAnswerYes = True
                    Case Else
                        ' Cancel, or closing the dialog, gives False.
                        isAnswerYes = False
                End Select
            End If
        End If

        Return isAnswerYes

    End Function

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' AndAlso short-circuits, so with no database connection ConfirmExit is never called and
        ' the navigation is cancelled outright. Removing the handler once navigation is allowed
        ' stops it from firing on later navigations after this page is left.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler Me.NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

#End Region

End Class
