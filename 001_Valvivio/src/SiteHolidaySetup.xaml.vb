Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

''' <summary>
''' The holidays a site observes: its own, which are named and dated here, and those it takes
''' from the master holiday list.
''' </summary>
Public Class SiteHolidaySetup
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Built in the constructor before InitializeComponent, so the manager already exists by the
    ''' time any handler wired up by the XAML can call into it.
    ''' </summary>
    Private _pageManager As AuroraSetupPageManager

    Public Sub New()
        _pageManager = New AuroraSetupPageManager With {.Owner = Me}
        InitializeComponent()
    End Sub

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' Gives Nothing while DataContext is not a SiteViewModel, for example before Initialize has
    ''' run. Every handler below then returns early or reports False.
    ''' </summary>
    Private ReadOnly Property CurrentSite As Site
        Get
            Dim viewModel = TryCast(DataContext, SiteViewModel)
            If viewModel Is Nothing Then Return Nothing
            Return viewModel.Site
        End Get
    End Property

    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        ' A fresh SiteViewModel replaces the whole DataContext. Selecting the same site in
        ' SitesListing afterwards keeps the list in step, and it can raise SelectionChanged.
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub

    Private Sub SiteHolidaySetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Subscribing only once the page is loaded, when NavigationService is available, routes
        ' every navigation away through the check below.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' Leaving goes ahead only when the database is reachable and ConfirmExit agrees. The
        ' handler then unsubscribes, so it is not run again by a later navigation. A lost
        ' connection alone cancels the navigation and keeps the user on the page.
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The Using block disposes the WaitCursor even when the manager's handling throws.
        Using New WaitCursor
            _pageManager.SitesListing_SelectionChanged(sender, e)
        End Using
    End Sub

    ''' <summary>
    ''' Adds a holiday of the site's own and selects it, so its name and date can be given.
    ''' </summary>
    Private Sub AddSiteHolidayButton_Click(sender As Object, e As RoutedEventArgs)
        If CurrentSite Is Nothing Then Return
        ' The holiday returned by Create becomes the grid's selection, so the row the user must
        ' fill in is the one shown.
        SiteHolidaysGrid.SelectedItem = CurrentSite.Holidays.Create()
    End Sub

    ''' <summary>
    ''' Gives the site the master holiday picked beside the button, unless it has it already.
    ''' </summary>
    Private Sub AssignMasterHolidayButton_Click(sender As Object, e As RoutedEventArgs)
        Dim master = TryCast(MasterHolidayListing.SelectedItem, MasterHoliday)
        If CurrentSite Is Nothing OrElse master Is Nothing Then Return
        ' Duplicates are found by comparing IDs with Object.Equals, not by reference. A second
        ' object for the same master holiday counts as already assigned, so picking the same
        ' master twice leaves the list unchanged.
        If CurrentSite.Holidays.Any(Function(sh) Object.Equals(sh.Holiday.ID, master.ID)) Then Return
        Dim siteHoliday As New SiteHoliday(CurrentSite, master)
        CurrentSite.Holidays.Add(siteHoliday)
        ' Selecting the new row shows the user which holiday was added.
        SiteHolidaysGrid.SelectedItem = siteHoliday
    End Sub

    ''' <summary>
    ''' The site's holidays are validated first; their errors are listed and nothing is saved.
    ''' </summary>
    Public Function Save() As Boolean
        If CurrentSite Is Nothing Then Return False
        ' The same resource title heads the validation message box and every message box from
        ' SaveWithMessages.
        Dim title = CStr(GetResource("SiteHolidaySetup", Nothing))
        Dim validationErrors As New List(Of ValvivioValidationError)
        ' Validate fills validationErrors. Each error becomes one line of the form "InstanceName:
        ' ErrorMessage", so three invalid holidays give a three-line message.
        If Not CurrentSite.Holidays.Validate(validationErrors) Then
            Dim message As New StringBuilder
            For Each [error] In validationErrors
                message.AppendLine(String.Format("{0}: {1}", [error].InstanceName, [error].ErrorMessage))
            Next
            MessageBox.Show(message.ToString, title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        ' Both delegates are bound now to the holiday list of the site currently shown.
        ' SaveWithMessages decides whether and when each one runs.
        Return SaveWithMessages(title, AddressOf CurrentSite.Holidays.Save, AddressOf CurrentSite.Holidays.Refresh)
    End Function

    Public Sub Refresh()
        If CurrentSite Is Nothing Then Return
        ' Passing False reloads the holidays without keeping any unsaved edits.
        CurrentSite.Holidays.Refresh(False)
    End Sub

    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        ' A page that is not loaded, or has no site, has nothing to lose, so leaving is allowed.
        If Not IsLoaded OrElse CurrentSite Is Nothing Then Return True
        ' Only the holiday list's WasModified is consulted. Answering Yes runs Save above, so a
        ' validation failure keeps the user on the page.
        Return ConfirmLeaving(CurrentSite.Name, CurrentSite.Holidays.WasModified, AddressOf Save, AddressOf CurrentSite.Holidays.RejectChanges)
    End Function

End Class
