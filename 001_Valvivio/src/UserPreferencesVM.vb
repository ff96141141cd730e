Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading

''' <summary>
''' The user preferences page's state: the signed-in user's preferences, the preferred sites being
''' chosen from his enrolled sites, and whether anything changed since the last save.
''' </summary>
Public Class UserPreferencesVM
    Implements INotifyPropertyChanged

#Region "Backing Fields"
    ''' <summary>
    ''' Stays Nothing until CheckUser finds a ValvivioPrincipal. The getters fall back to defaults
    ''' while it is Nothing, but the setters and both site commands read it directly, so they need
    ''' CheckUser to have found a principal first.
    ''' </summary>
    Private _preferences As PrincipalPreferences
    Private _wasModified As Boolean
    Private _siteFilterText As String
    ''' <summary>
    ''' ReadOnly keeps one instance for the object's life, because the filter set in the constructor
    ''' belongs to this collection's default view and would not carry over to a replacement.
    ''' </summary>
    Private ReadOnly _siteOptions As New ObservableCollection(Of Site)
    Private ReadOnly _preferredSites As New ObservableCollection(Of Site)
#End Region 'Backing Fields

    Public Sub New()
        AddSites = New Commands.RelayCommand(AddressOf AddSelectedSites)
        RemoveSites = New Commands.RelayCommand(AddressOf RemoveSelectedSites)
        ' Lists bound directly to SiteOptions share this default view. The filter therefore hides
        ' items on screen while _siteOptions itself keeps every option.
        CollectionViewSource.GetDefaultView(_siteOptions).Filter = AddressOf SiteFilter
    End Sub

#Region "Commands"
    ''' <summary>
    ''' Moves the sites given as parameter (the selected items of the site options list) to the
    ''' preferred sites.
    ''' </summary>
    Public Property AddSites As Commands.RelayCommand

    ''' <summary>
    ''' Moves the sites given as parameter back to the site options.
    ''' </summary>
    Public Property RemoveSites As Commands.RelayCommand
#End Region

#Region "Preferences"
    Public Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
        Set(value As Boolean)
            _wasModified = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End Set
    End Property

    Public Property PreferredCulture As CultureInfo
        Get
            ' Before CheckUser has run, this and the getters below return Nothing or False instead
            ' of throwing, so the page can bind to an empty view model.
            Return If(_preferences Is Nothing, Nothing, _preferences.PreferredCulture)
        End Get
        Set(value As CultureInfo)
            _preferences.PreferredCulture = value
            ' Changed raises the event for this property first and then sets WasModified, so each
            ' edit marks the page unsaved.
            Changed("PreferredCulture")
        End Set
    End Property

    Public Property DefaultUsersSelectedOnCreateSite As Enums.CreateSiteDefaultSelectedUsers
        Get
            ' For the enum, Nothing converts to its member whose value is 0.
            Return If(_preferences Is Nothing, Nothing, _preferences.DefaultUsersSelectedOnCreateSite)
        End Get
        Set(value As Enums.CreateSiteDefaultSelectedUsers)
            _preferences.DefaultUsersSelectedOnCreateSite = value
            Changed("DefaultUsersSelectedOnCreateSite")
        End Set
    End Property

    Public Property NewPersonAddedToAllSites As Boolean
        Get
            Return _preferences IsNot Nothing AndAlso _preferences.NewPersonAddedToAllSites
        End Get
        Set(value As Boolean)
            _preferences.NewPersonAddedToAllSites = value
            Changed("NewPersonAddedToAllSites")
        End Set
    End Property

    Public Property AutoEnrollCredToAllPersonsSites As Boolean
        Get
            Return _preferences IsNot Nothing AndAlso _preferences.AutoEnrollCredToAllPersonsSites
        End Get
        Set(value As Boolean)
            _preferences.AutoEnrollCredToAllPersonsSites = value
            Changed("AutoEnrollCredToAllPersonsSites")
        End Set
    End Property

    Public Property HealthProblemsMuteAlarmSound As Boolean
        Get
            Return _preferences IsNot Nothing AndAlso _preferences.HealthProblemsMuteAlarmSound
        End Get
        Set(value As Boolean)
            _preferences.HealthProblemsMuteAlarmSound = value
            Changed("HealthProblemsMuteAlarmSound")
        End Set
    End Property

    Public Property UseAdvancedSearch As Boolean
        Get
            Return _preferences IsNot Nothing AndAlso _preferences.UseAdvancedSearch
        End Get
        Set(value As Boolean)
            _preferences.UseAdvancedSearch = value
            Changed("UseAdvancedSearch")
        End Set
    End Property
#End Region

#Region "Preferred Sites"
    ''' <summary>
    ''' The enrolled sites not yet preferred, filtered by SiteFilterText.
    ''' </summary>
    Public ReadOnly Property SiteOptions As ObservableCollection(Of Site)
        Get
            Return _siteOptions
        End Get
    End Property

    Public ReadOnly Property PreferredSites As ObservableCollection(Of Site)
        Get
            Return _preferredSites
        End Get
    End Property

    Public Property SiteFilterText As String
        Get
            Return _siteFilterText
        End Get
        Set(value As String)
            _siteFilterText = value
            ' Refresh runs SiteFilter again over every option; without it the view would keep the
            ' old filtering. The filter text is not a preference, so WasModified is left
            ' untouched.
            CollectionViewSource.GetDefaultView(_siteOptions).Refresh()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SiteFilterText"))
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds both site lists from the preferences as they stand.
    ''' </summary>
    Public Sub ResetPreferredSites()
        _siteOptions.Clear()
        _preferredSites.Clear()
        If _preferences Is Nothing Then Return
        ' A preferred site that is not among the enrolled sites appears in neither list. It also
        ' drops out of the stored preferences the next time a command writes _preferredSites back.
        Dim preferred As List(Of Site) = _preferences.PreferredSites
        For Each s As Site In CType(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites
            ' Contains uses Site's own equality. Both lists follow the order of the enrolled
            ' sites.
            If preferred.Contains(s) Then _preferredSites.Add(s) Else _siteOptions.Add(s)
        Next
    End Sub

    Private Sub AddSelectedSites(ByVal selectedSites As Object)
        ' The selection is copied before the loop so that removing sites from the bound options
        ' list cannot change the collection being iterated.
        For Each s As Site In CType(selectedSites, IList).Cast(Of Site).ToList
            _siteOptions.Remove(s)
            _preferredSites.Add(s)
        Next
        ' The whole preferred list is written back in its current order. For example, preferred
        ' [A] plus the selection [C, B] gives [A, C, B].
        _preferences.PreferredSites = _preferredSites.ToList
        WasModified = True
    End Sub

    Private Sub RemoveSelectedSites(ByVal selectedSites As Object)
        For Each s As Site In CType(selectedSites, IList).Cast(Of Site).ToList
            _preferredSites.Remove(s)
            ' Returned sites go to the end of the options rather than back to their former place,
            ' until ResetPreferredSites rebuilds the enrolled order.
            _siteOptions.Add(s)
        Next
        _preferences.PreferredSites = _preferredSites.ToList
        WasModified = True
    End Sub

    Private Function SiteFilter(ByVal item As Object) As Boolean
        ' Empty or whitespace-only text shows every site. Otherwise the match is a
        ' case-insensitive substring in the current culture, so "gate" matches "North Gate".
        Return String.IsNullOrWhiteSpace(_siteFilterText) OrElse CType(item, Site).Name.IndexOf(_siteFilterText, StringComparison.CurrentCultureIgnoreCase) >= 0
    End Function
#End Region

    ''' <summary>
    ''' Takes the preferences of whoever is signed in now, and shows them afresh.
    ''' </summary>
    Public Sub CheckUser()
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        ' A principal of another type, or no principal, leaves _preferences Nothing, so
        ' ResetPreferredSites clears both lists and stops.
        _preferences = If(principal Is Nothing, Nothing, principal.Preferences)
        ResetPreferredSites()
        ' An empty property name tells bindings that every property changed, so all preference
        ' getters are read again at once. WasModified is not reset here.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    Private Sub Changed(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        ' Any preference setter routes through here, so each one both notifies its binding and
        ' flags the page as changed.
        WasModified = True
    End Sub

#Region "INotifyPropertyChanged Events"
    ''' <summary>
    ''' WasModified, SiteFilterText and Changed raise this event on the caller's thread.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region ' INotifyPropertyChanged Events
End Class
