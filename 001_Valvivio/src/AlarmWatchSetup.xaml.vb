Imports Telerik.Windows.Controls.GridView
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools.LocalizationExtension

Partial Public Class AlarmWatchSetup
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' -1 means no site has been confirmed yet, so the first selection is taken without asking to
    ''' save.
    ''' </summary>
    Private _previousSiteIndex As Integer = -1

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Setting SelectedIndex raises SelectionChanged when the index changes, which records index 0
    ''' and builds the view model before this handler continues.
    ''' </summary>
    Private Sub AlarmWatchSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Default select the first site.
        SiteComboBox.SelectedIndex = 0

        ' Verify a site is selected
        If SiteComboBox.SelectedItem Is Nothing Then
            ' With no sites the Navigating handler is never registered, so leaving the page is not
            ' guarded.
            Exit Sub
        End If

        Me.DataContext = New SiteViewModel(SiteComboBox.SelectedItem)

        ' Register for the Navigating event
        AddHandler NavigationService.Navigating, AddressOf Me.NavigationService_Navigating

        ' Add the focus to the record panel.
        ReaderGridView.Focus()
    End Sub

    Private Sub SiteComboBox_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles SiteComboBox.PreviewKeyDown
        ' Space opens the list instead of its default handling, and Handled stops it going
        ' further.
        If e.Key = Key.Space Then
            CType(sender, ComboBox).IsDropDownOpen = True
            e.Handled = True
        End If
    End Sub

    Private Sub SiteComboBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        ' Verify a site is selected
        If SiteComboBox.SelectedItem Is Nothing Then
            Exit Sub
        End If

        ' Validate any changes made.
        If Object.Equals(e.OriginalSource, SiteComboBox) AndAlso SiteComboBox.SelectedIndex <> _previousSiteIndex Then
            ' Verify that we can connect to the database.
            If _previousSiteIndex >= 0 AndAlso Not (DatabaseState.CanConnect AndAlso ConfirmExit()) Then
                ' Setting the index back raises SelectionChanged again, but then it equals
                ' _previousSiteIndex, so no second prompt follows.
                SiteComboBox.SelectedIndex = _previousSiteIndex
            Else
                _previousSiteIndex = SiteComboBox.SelectedIndex
            End If
        End If

        ' Keep the page context the same so that HierarchicalDataTemplate works with the control binding.
        Me.DataContext = New SiteViewModel(SiteComboBox.SelectedItem)

        'Make sure the Site is set in the view mode: reinitializing a few lists in there

        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(SiteViewModel) Then

            Dim av As AlarmWatchReadersViewModel = DirectCast(Me.FindResource("AlarmWatchVM"), AlarmWatchReadersViewModel)

            av.Site = CType(Me.DataContext, SiteViewModel).Site
        End If


    End Sub

    Private Sub ReaderClick(sender As Object, e As System.Windows.RoutedEventArgs)
        ' The check box sits in a grid row, so its DataContext is that row's reader assignment; this
        ' call is late-bound on Object.
        Dim clickedReader As Reader = TryCast(sender.datacontext, AlarmWatchAssignmentViewModel)?.Reader
        If clickedReader Is Nothing Then
            Exit Sub
        End If

        Dim watch As AlarmWatch = TryCast(Me.DataContext, SiteViewModel)?.Site?.AlarmWatch
        If watch Is Nothing Then
            Exit Sub
        End If

        If Not watch.Readers.Contains(clickedReader) Then
            watch.Readers.Add(clickedReader)
        Else
            watch.Readers.Remove(clickedReader)
        End If
    End Sub

    Public Function Save() As Boolean

        ' Verify that we can connect to the database.
        If Not DatabaseState.CanConnect Then
            DisplayErrorMessage(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
            Return False
        End If

        ' Saving needs the Edit-AlarmWatch role even when the connection is up.
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-AlarmWatch") Then
            DisplayErrorMessage(String.Format(GetResource("NoPermissionToEdit", Nothing), Me.Title), Me.Title)
            Return False
        End If

        Dim watch As AlarmWatch = TryCast(Me.DataContext, SiteViewModel).Site.AlarmWatch
        If watch Is Nothing Then
            Return False
        End If

        Dim result As Boolean = False

        ' Create a list of validation errors.
        Dim validation As New List(Of String)

        ' Iterate through the validationEntries and update the Instance to the parent reference
        Dim validationEntries As New List(Of ValvivioValidationError)

        ' Or (not OrElse) makes both checks always run, so the page's binding errors and the
        ' watch's own errors are gathered together even when the first check already fails.
        If Not (ValidationHelper.IsValid(Me, validation)) Or Not (watch.Validate(validationEntries)) Then
            For Each validationEntry As ValvivioValidationError In validationEntries
                Dim errMsg = "" 'clean the last error message
                If Not String.IsNullOrWhiteSpace(validationEntry.InstanceName) Then
                    errMsg = String.Format("{0}: {1}", validationEntry.InstanceName, validationEntry.ErrorMessage)
                Else
                    errMsg = String.Format("{0}: {1}", validationEntry.Instance.GetType().Name, validationEntry.ErrorMessage)
                End If

                ' Several entries can give the same text; each is listed once.
                If Not validation.Contains(errMsg) Then
                    validation.Add(errMsg)
                End If

                'The grid messages with the parent name + property name ,i.e: AlarmWatchReader.First Name
                Dim sList As New ObservableCollection(Of String)

                For Each [property] As String In validationEntry.PropertyNames
                    ' This must read Instance's type name before the next line replaces Instance
                    ' with the parent, or every property would be prefixed with the parent's type.
                    sList.Add(String.Format("{0}.{1}", validationEntry.Instance.GetType().Name, [property]))
                Next
                validationEntry.PropertyNames = sList
                validationEntry.Instance = watch.Parent
            Next

            ValidationHelperOld.ShowValidationErrors(Me, validationEntries)

            Dim fullValError As New System.Text.StringBuilder

            For Each sError As String In validation
                fullValError.AppendLine(sError)
            Next

            DisplayErrorMessage(fullValError.ToString, Me.Title)
        Else
            Try
                ' Display the busy indicator...
                Using New WaitCursor

                    '...then save.
                    watch.Save()

                    ' Set the result to true because all action succeeded.
                    result = True

                    ' result is already True here, so a caught exception from Refresh still leaves
                    ' Save returning True.
                    Refresh()
                End Using
            Catch SEx As System.Security.SecurityException
                DisplayErrorMessage(String.Format(GetResource("NoPermissionToEdit", Nothing), Me.Title), Me.Title)
            Catch ex As ValvivioValidationException
                ' If we caught an exception with bindings revalidate them.
                ValidationHelper.RevalidateBindings(Me, ex.InvalidPropertyErrors)

                ' Something went wrong on the server when validating the data.
                DisplayErrorMessage(ex.Message, Me.Title)
            Catch ex As ValvivioConcurrencyException
                ' Yes reloads with the user's values kept and calls Save again, repeating every
                ' check; another conflict asks again. No restores the stored values and returns
                ' False.
                Dim Answer As MessageBoxResult = System.Windows.MessageBox.Show(GetResource("ConcurrencyExceptionMessage", Nothing), GetResource("ConcurrencyExceptionTitle", Nothing), MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

                If Answer = Windows.MessageBoxResult.No Then
                    ' No, then reset to the original values.
                    watch.Refresh(False, False)
                Else
                    ' Yes, then save the new values.
                    watch.Refresh(True, False)
                    result = Save()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                ' Something went wrong on the server when validating the data.
                DisplayErrorMessage(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
            End Try
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns True when nothing is pending, after a successful save or after changes are rejected;
    ''' False when the save fails or the user cancels.
    ''' </summary>
    Public Function ConfirmExit() As Boolean

        Dim result As Boolean = True
        Dim watch As AlarmWatch = TryCast(Me.DataContext, SiteViewModel).Site.AlarmWatch

        If watch Is Nothing Then Return True

        ' Test the validity of the input and that the user can save.
        If watch.WasModified Then
            Select Case MessageBox.Show(GetResource("SaveChangesQuestion", Nothing), GetResource("ConfirmExit", Nothing), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                Case MessageBoxResult.Yes
                    Using New WaitCursor
                        ' Save the changes and return whether it succeeded.
                        result = Save()
                    End Using
                Case MessageBoxResult.No
                    Using New WaitCursor
                        ' If we cancel, reject all changes
                        watch.RejectChanges()
                    End Using
                ' Covers Cancel and closing the box, which keeps the user on the page.
                Case Else
                    ' Indicate the cancel by setting the result to false;
                    result = False
            End Select
        End If

        Return result

    End Function

    ''' <summary>
    ''' Reloading replaces the panel, reader and input objects, so the combo boxes must re-read
    ''' their bindings to match the new instances.
    ''' </summary>
    Public Sub Refresh()
        Dim currentSite As Site = TryCast(Me.DataContext, SiteViewModel).Site
        If currentSite Is Nothing Then Exit Sub
        currentSite.Panels.Refresh(False, True)
        'Refresh the evaluations list.
        currentSite.AlarmWatch.Refresh(True, False)

        'We refreshed the acupanel + readers + inputs above... so the binding in the data context will not hold anymore...
        SelectedACU.GetBindingExpression(Selector.SelectedItemProperty).UpdateTarget()
        If currentSite.AlarmWatch.Panel IsNot Nothing Then
            ' The inputs list must point at the reloaded panel before SelectedInput is updated, so
            ' the selected input is found in it; with no panel the old list stays.
            CType(Me.FindResource("InputsCVS"), CollectionViewSource).Source = currentSite.AlarmWatch.Panel.Inputs
        End If
        SelectedInput.GetBindingExpression(Selector.SelectedItemProperty).UpdateTarget()

    End Sub

        ''' <summary>
        ''' Checks run cheapest first: connection, permission, a watch, at least one reader; only
        ''' then is the report built.
        ''' </summary>
        Private Sub RunReportButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click

        If Not DatabaseState.CanConnect Then
            DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End If

        ' Both roles are needed; either one alone is refused.
        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-AlarmWatch") Then
            DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title)
            Exit Sub
        End If

        Dim watch As AlarmWatch = TryCast(Me.DataContext, SiteViewModel).Site.AlarmWatch
        If watch Is Nothing Then
            Exit Sub
        End If

        If watch.Readers.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectReaders"), Me.Title)
            Exit Sub
        End If

        Try
            Dim report = watch.MakeReport()


            Dim reportDialog As New ValvivioDialogWindow
            reportDialog.Title = GetResource("ValvivioAuroraReportViewer", Nothing)
            reportDialog.Content = New ReportViewerPage(report)
            reportDialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            reportDialog.WindowState = Windows.WindowState.Maximized
            ' Blocks until the viewer is closed.
            reportDialog.ShowDialog()

        Catch secex As System.Security.SecurityException
            DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title)
        Catch validationEx As ValvivioValidationException
            ' Something went wrong on the server when validating the data.
            DisplayErrorMessage(validationEx.Message, Me.Title)
        Catch dbEx As ValvivioDatabaseConnectionLostException
            ' Something went wrong on the server when validating the data.
            DisplayErrorMessage(GetResource("DatabaseConnectionRunFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
        End Try

    End Sub

    ''' <summary>
    ''' Called when a window changes pages via navigation logic.  Any pending changes should be either saved or rejected.  No pending changes will 
    ''' be saved just because the user presses the delete key.  Also pressing the delete key should not result in the next record being selected
    ''' for the same reason.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        ' Verify that we can connect to the database.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            ' Now that we are navigating remove the event registration.
            RemoveHandler NavigationService.Navigating, AddressOf Me.NavigationService_Navigating
        Else
            ' Cancel the navigation.
            e.Cancel = True
        End If
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
        Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class
