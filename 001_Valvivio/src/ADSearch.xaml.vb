' Searches for accounts and hands the chosen account's SID back to whatever object is the
' DataContext. The constructor sets a Shared search mode. In user mode the query runs against the
' domain and filters on name parts and email. In other modes it runs against the local machine and
' filters on Name or DisplayName. Matches are wrapped as DSPrincipal items in ADUserList. A
' double-click or Select writes the selected SID into a Person or ValvivioPrincipal and closes the
' hosting ValvivioDialogWindow.
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.ActiveDirectory
Imports System.Windows
Imports System.Windows.Input
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports IdentityType = Valvivio.Enums.IdentityType

Partial Public Class ADSearch
    ''' <summary>
    ''' Upper bound on listed results; a search returning more shows a "too many" message instead of
    ''' any rows.
    ''' </summary>
    Private MaximumFoundPrincipal As Integer = 100

    ''' <summary>
    ''' Shared, so every ADSearch instance uses the mode passed to the most recently constructed
    ''' one.
    ''' </summary>
    Private Shared _searchMode As IdentityType
    Public Shared ReadOnly Property SearchMode As IdentityType
        Get
            Return _searchMode
        End Get
    End Property

    Private Sub Search_Click(sender As Object, e As RoutedEventArgs)
        Try
            ADUserList.Items.Clear()
            SearchInfo.Text = String.Empty
            ' User mode queries the current domain; any other mode queries local machine accounts.
            Using activeDirectoryADContext As New PrincipalContext(If(SearchMode = IdentityType.User, ContextType.Domain, ContextType.Machine))
                ' The UserPrincipal serves as a query-by-example template: only the properties set
                ' below constrain the search, so leaving every box blank matches all accounts.
                Using ADQueryFilter As New UserPrincipal(activeDirectoryADContext)
                Using ADUserSearcher As New PrincipalSearcher(ADQueryFilter)

                If SearchMode = IdentityType.User Then
                    If Not String.IsNullOrWhiteSpace(GivenNametxt.Text) Then
                        ADQueryFilter.GivenName = GivenNametxt.Text
                    End If
                    If Not String.IsNullOrWhiteSpace(MiddleNametxt.Text) Then
                        ADQueryFilter.MiddleName = MiddleNametxt.Text
                    End If
                    If Not String.IsNullOrWhiteSpace(Surnametxt.Text) Then
                        ADQueryFilter.Surname = Surnametxt.Text
                    End If
                    If Not String.IsNullOrWhiteSpace(Emailtxt.Text) Then
                        ADQueryFilter.EmailAddress = Emailtxt.Text
                    End If

                    ' One more than MaximumFoundPrincipal, so the server stops early yet Count can
                    ' still exceed 100; e.g. 5000 matches return 101, and 101 > 100 selects the
                    ' "too many" branch. The limit is set only in user mode.
                    TryCast(ADUserSearcher.GetUnderlyingSearcher(), System.DirectoryServices.DirectorySearcher).SizeLimit = 101
                    ' Restricts which attributes the directory returns for each match.
                    TryCast(ADUserSearcher.GetUnderlyingSearcher(), System.DirectoryServices.DirectorySearcher).PropertiesToLoad.Add("objectSid")
                    TryCast(ADUserSearcher.GetUnderlyingSearcher(), System.DirectoryServices.DirectorySearcher).PropertiesToLoad.Add("samAccountName")
                    TryCast(ADUserSearcher.GetUnderlyingSearcher(), System.DirectoryServices.DirectorySearcher).PropertiesToLoad.Add("userPrincipalName")
                    TryCast(ADUserSearcher.GetUnderlyingSearcher(), System.DirectoryServices.DirectorySearcher).PropertiesToLoad.Add("name")
                Else

                    If Not String.IsNullOrWhiteSpace(Nametxt.Text) Then
                        ' Formatting with "{0}" passes the text through unchanged, so any
                        ' wildcards the user types reach the filter as typed.
                        ADQueryFilter.Name = String.Format("{0}", Nametxt.Text)
                    End If
                    If Not String.IsNullOrWhiteSpace(DisplayNametxt.Text) Then
                        ADQueryFilter.DisplayName = String.Format("{0}", DisplayNametxt.Text)
                    End If

                End If


                Using ADSearchResult = ADUserSearcher.FindAll

                ' With 100 or fewer matches each one is added. Otherwise the list, cleared at the
                ' start of the search, stays empty.
                If ADSearchResult.Count <= MaximumFoundPrincipal Then
                    Dim ADUserPrincipal As UserPrincipal
                    For Each ADUserPrincipal In ADSearchResult
                        ADUserList.Items.Add(New DSPrincipal(ADUserPrincipal))
                    Next
                    ' Zero matches leaves the list empty and shows the no-users message.
                    If ADUserList.Items.Count <= 0 Then SearchInfo.Text = LocalizationExtension.GetResource("NoUsersFound", Nothing)
                Else
                    SearchInfo.Text = LocalizationExtension.GetResource("TooManyUsersMatchingSearchCriteria", Nothing)
                End If
                End Using
                End Using
                End Using
            End Using
        Catch ex As PrincipalServerDownException
            ' Unreachable-server errors and COM errors from the directory both produce the same
            ' "not connected" text.
            SearchInfo.Text = LocalizationExtension.GetResource("PrincipalServerNotConnected", Nothing)
        Catch ex As System.Runtime.InteropServices.COMException
            SearchInfo.Text = LocalizationExtension.GetResource("PrincipalServerNotConnected", Nothing)
        Catch exception As Exception
            ' Any other failure is logged in full, but the user only sees the no-users message.
            ErrorManagement.LogError(exception.ToString)
            SearchInfo.Text = LocalizationExtension.GetResource("NoUsersFound", Nothing)
        End Try

    End Sub
    Private Sub ADUserList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles ADUserList.MouseDoubleClick
        Try
            ' Nothing happens without a selection, so the dialog stays open.
            Dim adPrincipal = TryCast(ADUserList.SelectedItem, DSPrincipal)
            If adPrincipal IsNot Nothing Then
                ' Compares exact runtime types, so a subclass of Person or ValvivioPrincipal falls
                ' to Case Else and the dialog stays open.
                Select Case DataContext.GetType
                    Case GetType(Person)
                        Dim thisPerson = TryCast(Me.DataContext, Person)
                        If thisPerson IsNot Nothing Then
                            ' The SID is stored in its string form.
                            thisPerson.SID = adPrincipal.Sid.ToString
                            ' Closing depends on the direct parent being a ValvivioDialogWindow.
                            ' If it is not, the call fails and the Catch below reports the error
                            ' in a message box.
                            TryCast(Me.Parent, ValvivioDialogWindow).Close()
                        End If
                    Case GetType(ValvivioPrincipal)
                        Dim WindowsObject = TryCast(Me.DataContext, Valvivio.ValvivioPrincipal)
                        If WindowsObject IsNot Nothing Then
                            ' For a ValvivioPrincipal the SID string is written into Name rather
                            ' than into a separate SID property.
                            WindowsObject.Name = adPrincipal.Sid.ToString
                            TryCast(Me.Parent, ValvivioDialogWindow).Close()
                        End If
                    Case Else

                End Select
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors the double-click handler, so changes to how a selection is applied must be made in
    ''' both places.
    ''' </summary>
    Private Sub Select_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim adPrincipal = TryCast(ADUserList.SelectedItem, DSPrincipal)
            If adPrincipal IsNot Nothing Then
                Select Case DataContext.GetType
                    Case GetType(Person)
                        Dim thisPerson = TryCast(Me.DataContext, Person)
                        If thisPerson IsNot Nothing Then
                            thisPerson.SID = adPrincipal.Sid.ToString
                            TryCast(Me.Parent, ValvivioDialogWindow).Close()
                        End If
                    Case GetType(ValvivioPrincipal)
                        Dim WindowsObject = TryCast(Me.DataContext, Valvivio.ValvivioPrincipal)
                        If WindowsObject IsNot Nothing Then
                            WindowsObject.Name = adPrincipal.Sid.ToString
                            TryCast(Me.Parent, ValvivioDialogWindow).Close()
                        End If
                    Case Else

                End Select
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' Requires the dialog's direct parent to be a ValvivioDialogWindow.
        TryCast(Me.Parent, ValvivioDialogWindow).Close()
    End Sub

    Public Sub New(Type As IdentityType)
        ' The mode is set before InitializeComponent so that it is already in place when the XAML
        ' is built.
        _searchMode = Type
        InitializeComponent()
    End Sub
End Class
