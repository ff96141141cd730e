' This WPF page lets the user edit the global masks of a site. It shows them on a DOP tab and a
' COP tab, and each tab splits its masks into a connected (Enabled) list and a disconnected
' (Disabled) list through filtered collection views. Initialize puts a SiteViewModel into
' DataContext, and the other methods read their data back from it. Loaded hooks page navigation,
' so leaving the page first runs ConfirmExit, which can save, discard or cancel. Save and Refresh
' reload the mask data and then call RefreshCVS so the four lists re-filter.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Navigation

Public Class KONEGlobalMaskSetup
    Implements INotifyPropertyChanged
    Implements IAuroraSetupControl

    ''' <summary>
    ''' The page manager is created with this control as its Owner. It is exposed through
    ''' PageManager and receives the site list's selection changes.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager() With {.Owner = Me}

    ''' <summary>
    ''' DataContext must be set here before the other members can work. Until then, TryCast finds no
    ''' SiteViewModel, so ConfirmExit returns True, Save returns False and Refresh only re-filters
    ''' the views.
    ''' </summary>
    Friend Sub Initialize(ByVal currentSite As Site)
        Me.DataContext = New SiteViewModel(currentSite)
        SitesListing.SelectedItem = currentSite
    End Sub

    Private Sub IAuroraSetupControl_Initialize(ByVal currentSite As Site) Implements IAuroraSetupControl.Initialize
        Me.Initialize(currentSite)
    End Sub

    ''' <summary>
    ''' The Using block keeps the wait cursor up while the page manager handles the change, and
    ''' disposing it when the block ends brings the normal cursor back.
    ''' </summary>
    Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Using New WaitCursor
            _pageManager.SitesListing_SelectionChanged(sender, e)
        End Using
    End Sub

    ''' <summary>
    ''' This returns True when there is no view model or no mask was modified. On Yes, the result of
    ''' Save decides, so a failed save keeps the user on the page. On No, edits are rejected and
    ''' exit is allowed. Cancel, or closing the box, blocks the exit.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim canContinueExit As Boolean = True
        Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel IsNot Nothing _
           AndAlso viewModel.Site.Masks.WasModified Then

            'Prompt the user
            Dim dialogResult = MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("SaveChangesQuestion", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("ConfirmExit", Nothing)), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
            Select Case dialogResult
                Case MessageBoxResult.Yes
                    Using New WaitCursor
                        canContinueExit = Save()
                    End Using
                Case MessageBoxResult.No
                    Using New WaitCursor
                        viewModel.Site.Masks.RejectChanges()
                    End Using
                Case Else
                    canContinueExit = False
            End Select

        End If

        Return canContinueExit
    End Function

    Public Function Save() As Boolean
        Using New WaitCursor
            Dim success As Boolean = False
            ' Checking the connection first stops a save from being attempted while the database
            ' is known to be unreachable. In that case the method returns False without touching
            ' the masks.
            If Not DAL.DbExtensions.DatabaseState.CanConnect Then
                MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                Return success
            End If

            Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
            If viewModel IsNot Nothing Then
                Try
                    viewModel.Site.Masks.Save()
                    ' success becomes True only when Masks.Save finishes without throwing. Every
                    ' Catch branch leaves it False, except the concurrency retry, which takes the
                    ' result of the second Save.
                    success = True

                Catch ex As Security.SecurityException
                    Dim maskName As String = CStr(ResourceTools.LocalizationExtension.GetResource("KONEMask", Nothing))
                    Dim errorSource As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), maskName)
                    MessageBox.Show(errorSource, maskName, MessageBoxButton.OK, MessageBoxImage.Error)

                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    'connection lost, lets do nothing.

                Catch ex As ValvivioConcurrencyException
                    'Concurrency! Somemeone else has saved this information since we started editing
                    'Ask the user if we should overwrite their changes. Refresh the entity on DB win.
                    Dim title As String = CStr(ResourceTools.LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing))
                    Dim message As String = CStr(ResourceTools.LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing))
                    Dim answer As MessageBoxResult = MessageBox.Show(message, title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                    ' On No, success stays False, so a ConfirmExit waiting on this save keeps the
                    ' user on the page. The lists are re-filtered in both branches because
                    ' refreshing can move masks between Enabled and Disabled.
                    If answer = Windows.MessageBoxResult.No Then
                        'They didnt want to overwrite the data. The data has been refreshed. Treat this as a Cancel.
                        viewModel.Site.Masks.Refresh(False)
                        RefreshCVS()
                    Else
                        viewModel.Site.Masks.Refresh(True)
                        RefreshCVS()
                        'Now that we have the latest DB values, try to touch all our child records again.
                        success = Save()
                    End If

                Catch ex As Exception
                    'Unknown error. Log it and tell the user.
                    Dim message As String = CStr(ResourceTools.LocalizationExtension.GetResource("SaveError", Nothing))
                    ' The log entry is "Save Error", a newline, ex.ToString, a newline, then the
                    ' stack trace.
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(message, CStr(ResourceTools.LocalizationExtension.GetResource("KONEMask", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try

            End If
            Return success
        End Using
    End Function

    ''' <summary>
    ''' This reloads the masks with the True argument when both the view model and its mask
    ''' collection exist. It re-filters the four views in every case.
    ''' </summary>
    Public Sub Refresh()
        Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel IsNot Nothing _
           AndAlso viewModel.Site.Masks IsNot Nothing Then
            viewModel.Site.Masks.Refresh(True)
        End If

        RefreshCVS()
    End Sub

    Public ReadOnly Property PageManager() As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' While the database cannot be reached, navigation is always cancelled. The handler is removed
    ''' only after ConfirmExit allows the exit, because Loaded adds it again each time the page
    ''' loads and two subscriptions must not pile up.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            If ConfirmExit() Then
                RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
            Else
                e.Cancel = True
            End If
        Else
            e.Cancel = True
        End If
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each of the four filters accepts only KONEGlobalMask items with one Type and one State, and
    ''' rejects anything else. Disabled masks go to the Disconnected views and Enabled masks to the
    ''' Connected views. For example, an Enabled COP mask passes only COPConnectedMaskCVS_Filter.
    ''' </summary>
    Private Sub DOPDisconnectedMaskCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim item As KONEGlobalMask = TryCast(e.Item, KONEGlobalMask)
        If item IsNot Nothing AndAlso item.Type = Valvivio.Enums.MaskType.DOP AndAlso item.State = Valvivio.Enums.State.Disabled Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    Private Sub DOPConnectedMaskCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim item As KONEGlobalMask = TryCast(e.Item, KONEGlobalMask)
        If item IsNot Nothing AndAlso item.Type = Valvivio.Enums.MaskType.DOP AndAlso item.State = Valvivio.Enums.State.Enabled Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    Private Sub COPDisconnectedMaskCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim item As KONEGlobalMask = TryCast(e.Item, KONEGlobalMask)
        If item IsNot Nothing AndAlso item.Type = Valvivio.Enums.MaskType.COP AndAlso item.State = Valvivio.Enums.State.Disabled Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    Private Sub COPConnectedMaskCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim item As KONEGlobalMask = TryCast(e.Item, KONEGlobalMask)
        If item IsNot Nothing AndAlso item.Type = Valvivio.Enums.MaskType.COP AndAlso item.State = Valvivio.Enums.State.Enabled Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' Each tab has its own ConnectedMaskCVS and DisconnectedMaskCVS resources, which FindResource
    ''' looks up. A View is Nothing until its source is set, hence the checks. Refresh re-runs the
    ''' filter so that a mask whose State changed moves to the other list.
    ''' </summary>
    Private Sub RefreshCVS()

        'DOP tab
        If DirectCast(DOPTabItem.FindResource("ConnectedMaskCVS"), CollectionViewSource).View IsNot Nothing Then
            DirectCast(DOPTabItem.FindResource("ConnectedMaskCVS"), CollectionViewSource).View.Refresh()
        End If

        If DirectCast(DOPTabItem.FindResource("DisconnectedMaskCVS"), CollectionViewSource).View IsNot Nothing Then
            DirectCast(DOPTabItem.FindResource("DisconnectedMaskCVS"), CollectionViewSource).View.Refresh()
        End If

        'COP tab
        If DirectCast(COPTabItem.FindResource("ConnectedMaskCVS"), CollectionViewSource).View IsNot Nothing Then
            DirectCast(COPTabItem.FindResource("ConnectedMaskCVS"), CollectionViewSource).View.Refresh()
        End If

        If DirectCast(COPTabItem.FindResource("DisconnectedMaskCVS"), CollectionViewSource).View IsNot Nothing Then
            DirectCast(COPTabItem.FindResource("DisconnectedMaskCVS"), CollectionViewSource).View.Refresh()
        End If

    End Sub


    ''' <summary>
    ''' On every load the page subscribes to Navigating through NavigationService, then filters the
    ''' lists once against the current data.
    ''' </summary>
    Private Sub KONEGlobalMaskSetup_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        RefreshCVS()
    End Sub

End Class
