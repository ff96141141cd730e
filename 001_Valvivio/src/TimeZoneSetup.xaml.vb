Imports System.Security
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

''' <summary>
''' A site's schedules: the list of the site's time zones and, for the selected one, its week
''' calendar, default off times, first-person-in readers and the devices that refer to it.
''' </summary>
Public Class TimeZoneSetup
    Implements IAuroraSetupControl

    Private _pageManager As AuroraSetupPageManager

    ''' <summary>
    ''' Raised when no schedule is selected: only refresh applies.
    ''' </summary>
    Public Event SearchDisplayed()
    ''' <summary>
    ''' Raised when a schedule is shown: its changes can be saved.
    ''' </summary>
    Public Event DetailsDisplayed()

    Public Sub New()
        _pageManager = New AuroraSetupPageManager With {.Owner = Me}
        InitializeComponent()
    End Sub

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    Private ReadOnly Property CurrentSite As Site
        Get
            Dim viewModel = TryCast(DataContext, SiteViewModel)
            If viewModel Is Nothing Then Return Nothing
            Return viewModel.Site
        End Get
    End Property

    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub

    Private Sub TimeZoneSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        FirstPersonInSetupControl.DataContext = CurrentSite
        TimeZonesListing.ItemsSource = If(CurrentSite Is Nothing, Nothing, CurrentSite.TimeZones)
    End Sub

    Private Sub TimeZoneSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Using New WaitCursor
            _pageManager.SitesListing_SelectionChanged(sender, e)
        End Using
    End Sub

    Private Sub TimeZonesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TimeZonesListing.SelectionChanged
        Dim settings = TryCast(TimeZonesListing.SelectedItem, TimeZoneSettingsBySite)
        FirstPersonInSetupControl.TimeZone = If(settings Is Nothing, Nothing, settings.TimeZone)
        ' The calendar draws on the schedule's site settings (its site's schedule count, its holidays).
        TimeZoneCalendarControl.DataContext = If(settings Is Nothing, Nothing, New TimeZoneViewModel With {.TimeZoneSettingsBySite = settings})
        TimeZoneReferencesControl.References.ItemsSource = If(settings Is Nothing, Nothing, settings.References)
        If settings Is Nothing Then
            RaiseEvent SearchDisplayed()
        Else
            RaiseEvent DetailsDisplayed()
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Adds a new schedule to the site and shows it; it is written, with the site's package, on save.
    ''' </summary>
    Private Sub AddTimeZoneButton_Click(sender As Object, e As RoutedEventArgs)
        If CurrentSite Is Nothing Then Return
        AddTimeZone(Function() CurrentSite.TimeZones.Create(Enums.ScheduleTypes.ValvivioSchedule))
    End Sub

    ''' <summary>
    ''' Adds a copy of the selected schedule to the site and shows it.
    ''' </summary>
    Private Sub CopyTimeZoneButton_Click(sender As Object, e As RoutedEventArgs)
        Dim settings = TryCast(TimeZonesListing.SelectedItem, TimeZoneSettingsBySite)
        If CurrentSite Is Nothing OrElse settings Is Nothing Then Return
        AddTimeZone(Function() CurrentSite.TimeZones.Clone(settings))
    End Sub

    Private Sub AddTimeZone(ByVal add As Func(Of TimeZoneSettingsBySite))
        Dim title = CStr(GetResource("TimeZoneSetup", Nothing))
        Try
            TimeZonesListing.SelectedItem = add()
        Catch ex As SecurityException
            MessageBox.Show(String.Format(CStr(GetResource("NoPermissionToAdd", Nothing)), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ArgumentOutOfRangeException
            ' The site holds as many schedules as it may.
            MessageBox.Show(ex.Message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Public Function Save() As Boolean
        If CurrentSite Is Nothing Then Return False
        Return SaveWithMessages(CStr(GetResource("TimeZoneSetup", Nothing)), AddressOf CurrentSite.TimeZones.Save, AddressOf Refresh)
    End Function

    Public Sub Refresh()
        Refresh(False)
    End Sub

    Private Sub Refresh(ByVal keepChanges As Boolean)
        If CurrentSite Is Nothing Then Return
        CurrentSite.TimeZones.Refresh(keepChanges)
    End Sub

    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        If Not IsLoaded OrElse CurrentSite Is Nothing Then Return True
        Return ConfirmLeaving(CurrentSite.Name, CurrentSite.TimeZones.WasModified, AddressOf Save, AddressOf CurrentSite.TimeZones.RejectChanges)
    End Function

End Class
