Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.ResourceTools

''' <summary>
''' Assigns the site's schedules to its doors, readers, outputs, inputs, I/O board points,
''' E-Plex doors and floors through TimeZoneAssignmentVM. The assignments are saved with the
''' ACUs, banks and door groups that own the devices.
''' </summary>
Public Class AssignTimeZones
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Created with this page as owner before InitializeComponent; it handles the site list's
    ''' selection changes and is exposed through PageManager.
    ''' </summary>
    Private _pageManager As AuroraSetupPageManager
    ''' <summary>
    ''' Bound to AssignmentTabs; its Site follows this page's DataContext through
    ''' AssignTimeZones_DataContextChanged.
    ''' </summary>
    Private _assignments As New TimeZoneAssignmentVM

    Public Sub New()
        _pageManager = New AuroraSetupPageManager With {.Owner = Me}
        InitializeComponent()
        AssignmentTabs.DataContext = _assignments
    End Sub

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' Nothing until Initialize sets a SiteViewModel as DataContext; ModifiedOwners and ConfirmExit
    ''' then treat the page as having nothing to save.
    ''' </summary>
    Private ReadOnly Property CurrentSite As Site
        Get
            Dim viewModel = TryCast(DataContext, SiteViewModel)
            If viewModel Is Nothing Then Return Nothing
            Return viewModel.Site
        End Get
    End Property

    ''' <summary>
    ''' The ACUs, banks and door groups of the site that hold unsaved assignments.
    ''' </summary>
    Private ReadOnly Property ModifiedOwners As List(Of Object)
        Get
            ' Returns an empty list with no site, and each collection that is Nothing is skipped;
            ' only ACU panels are taken from Panels.
            Dim owners As New List(Of Object)
            If CurrentSite Is Nothing Then Return owners
            If CurrentSite.Panels IsNot Nothing Then owners.AddRange(CurrentSite.Panels.OfType(Of ACU)().Where(Function(acu) acu.WasModified))
            If CurrentSite.Banks IsNot Nothing Then owners.AddRange(CurrentSite.Banks.Where(Function(bank) bank.WasModified))
            If CurrentSite.DoorGroups IsNot Nothing Then owners.AddRange(CurrentSite.DoorGroups.Where(Function(group) group.WasModified))
            Return owners
        End Get
    End Property

    ''' <summary>
    ''' Setting DataContext raises DataContextChanged, which hands the site to _assignments before
    ''' the listing selects it.
    ''' </summary>
    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub

    Private Sub AssignTimeZones_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _assignments.Site = CurrentSite
    End Sub

    Private Sub AssignTimeZones_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

    ''' <summary>
    ''' Navigation is cancelled when the database cannot be reached or the user stays; once leaving
    ''' is allowed the handler is removed, so the page is not asked again.
    ''' </summary>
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

    ''' <summary>
    ''' Saves each modified owner in list order: ACUs, then banks, then door groups. Banks go
    ''' through their Save overload with Nothing, and the others through a late-bound Save call on
    ''' Object. _assignments.Refresh is passed as the follow-up action.
    ''' </summary>
    Public Function Save() As Boolean
        Return SaveWithMessages(CStr(GetResource("AssignTimeZones", Nothing)),
                                Sub()
                                    For Each owner In ModifiedOwners
                                        If TypeOf owner Is Bank Then
                                            CType(owner, Bank).Save(Nothing)
                                        Else
                                            owner.Save()
                                        End If
                                    Next
                                End Sub,
                                AddressOf _assignments.Refresh)
    End Function

    Public Sub Refresh()
        _assignments.Refresh(False)
    End Sub

    ''' <summary>
    ''' An unloaded page or one with no site may always be left. Otherwise the site's name, whether
    ''' any owner has unsaved changes, Save, and a rollback of every modified owner are passed to
    ''' ConfirmLeaving.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        If Not IsLoaded OrElse CurrentSite Is Nothing Then Return True
        Return ConfirmLeaving(CurrentSite.Name, ModifiedOwners.Count > 0, AddressOf Save,
                              Sub()
                                  For Each owner In ModifiedOwners
                                      owner.RejectChanges()
                                  Next
                              End Sub)
    End Function

End Class
