Imports System.Threading

''' <summary>
''' The user's sites, people, fellow users and preferences. Each list is loaded on first use.
''' </summary>
Partial Public Class ValvivioPrincipal

#Region "Fields"
    Private _enrolledSites As SiteList
    Private _sites As WorkingSiteList
    Private _people As PersonList
    Private _principals As ValvivioPrincipalList
    Private _preferences As PrincipalPreferences
#End Region

#Region "Sites"
    ''' <summary>
    ''' The sites the user is enrolled in.
    ''' </summary>
    Public ReadOnly Property EnrolledSites As SiteList
        Get
            If _enrolledSites Is Nothing Then _enrolledSites = New SiteList(Me)
            Return _enrolledSites
        End Get
    End Property

    Public ReadOnly Property EnrolledSitesAreLoaded As Boolean
        Get
            Return _enrolledSites IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The sites the user works with in this session, a part of the enrolled sites.
    ''' </summary>
    Public ReadOnly Property Sites As WorkingSiteList
        Get
            If _sites Is Nothing Then
                ' The enrolled sites must exist first: the working sites are taken from them.
                Dim enrolled As SiteList = EnrolledSites
                _sites = New WorkingSiteList(Me)
            End If
            Return _sites
        End Get
    End Property

    ''' <summary>
    ''' True when the site of the item (a site, or a person's or credential's settings at a site) is
    ''' one the current user works with; items of other sites are hidden from him.
    ''' </summary>
    Public Shared Function EnrolledSitesFilter(ByVal item As Object) As Boolean
        Dim current As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If current Is Nothing OrElse item Is Nothing Then Return False
        Dim site As Site = TryCast(item, Site)
        If site Is Nothing Then site = TryCast(item.Site, Site)
        Return site IsNot Nothing AndAlso current.Sites.Contains(site)
    End Function

    ''' <summary>
    ''' Drops the unsaved site assignments of this user.
    ''' </summary>
    Public Sub RejectSiteAssignmentsChanges()
        RejectSiteAssignments()
    End Sub

    Private Sub RejectSiteAssignments()
        If _enrolledSites IsNot Nothing Then _enrolledSites.RejectAssignments()
    End Sub

    Private Sub CheckSiteAssignments(ByRef modified As Boolean)
        modified = _enrolledSites IsNot Nothing AndAlso _enrolledSites.AssignmentsWereModified
    End Sub

    Private Sub SaveSiteAssignments(ByVal transaction As Common.DbTransaction)
        If _enrolledSites IsNot Nothing Then _enrolledSites.SaveAssignments(transaction)
    End Sub

    Private Sub AcceptSiteAssignments()
        If _enrolledSites IsNot Nothing Then _enrolledSites.AcceptAssignments()
    End Sub

    Private Sub InitializeSites()
        WorkingSiteList.InitializeWorkingSites(ID, SessionID)
    End Sub
#End Region

#Region "People and users"
    ''' <summary>
    ''' The people of the sites the user works with.
    ''' </summary>
    Public ReadOnly Property People As PersonList
        Get
            If _people Is Nothing Then _people = New PersonList(Me)
            Return _people
        End Get
    End Property

    Public ReadOnly Property PeopleAreLoaded As Boolean
        Get
            Return _people IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' All users of the installation, this one included.
    ''' </summary>
    Public ReadOnly Property Principals As ValvivioPrincipalList
        Get
            If _principals Is Nothing Then
                Dim others As List(Of ValvivioPrincipal) = (From row As DataRow In DAL.ValvivioPrincipals.GetPrincipals(ID)
                                                            Where Not Object.Equals(row("ID"), ID)
                                                            Select New ValvivioPrincipal(row)).ToList
                _principals = New ValvivioPrincipalList(others, Me)
            End If
            Return _principals
        End Get
    End Property
#End Region

#Region "Preferences"
    ''' <summary>
    ''' The user's stored preferences; Nothing while they cannot be read.
    ''' </summary>
    Public ReadOnly Property Preferences As PrincipalPreferences
        Get
            If _preferences Is Nothing Then
                Dim row As DataRow = DAL.ValvivioPrincipalPreferences.GetPreferences(ID)
                If row IsNot Nothing Then _preferences = New PrincipalPreferences(Me, row)
            End If
            Return _preferences
        End Get
    End Property

    ''' <summary>
    ''' Reloads the site-specific lookups of the user (his preview optional fields) after a site
    ''' changed them.
    ''' </summary>
    Public Sub RefreshOptionalFields()
        If _preferences IsNot Nothing Then _preferences.Refresh()
    End Sub
#End Region

#Region "Release"
    Private Sub ReleaseSites()
        If _sites IsNot Nothing Then
            _sites.Dispose()
            _sites = Nothing
        End If
        If _principals IsNot Nothing Then
            _principals.Dispose()
            _principals = Nothing
        End If
        If _enrolledSites IsNot Nothing Then
            _enrolledSites.Dispose()
            _enrolledSites = Nothing
        End If
        _people = Nothing
        _preferences = Nothing
    End Sub
#End Region

End Class
