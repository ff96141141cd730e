Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' The site shown by a site setup page: the site itself, the rights the current user has on it,
''' its assigned users, and the lists its pages bind to.
''' </summary>
Partial Public Class SiteViewModel
    Implements INotifyPropertyChanged

#Region "Backing Fields"
    Private _site As Site
    Private _siteUsers As New ObservableCollection(Of ValvivioPrincipal)
    Private _ePlexMasterCredentialBindingGroup As New BindingGroup
#End Region 'Backing Fields

    Friend Sub New(ByVal site As Site)
        _site = site
    End Sub

#Region "Site"
    Public ReadOnly Property Site As Site
        Get
            Return _site
        End Get
    End Property

    ''' <summary>
    ''' The shown site's ID (Nothing while no site is shown), which AuroraSetupPageManager looks up
    ''' among the user's sites when another site is chosen.
    ''' </summary>
    Public ReadOnly Property ID As Guid?
        Get
            Return _site?.ID
        End Get
    End Property

    ''' <summary>
    ''' Shows another site (or none); everything read from the site is announced again.
    ''' </summary>
    Friend Sub SetSite(ByVal site As Site)
        _site = site
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
    End Sub

    ''' <summary>
    ''' The sites the current user works with, to choose the shown one from.
    ''' </summary>
    Public ReadOnly Property Sites As WorkingSiteList
        Get
            Return CurrentPrincipal.Sites
        End Get
    End Property

    Public ReadOnly Property CredentialTypes As Array
        Get
            Return [Enum].GetValues(GetType(Enums.CredentialType))
        End Get
    End Property

    Public ReadOnly Property ActiveGroups As List(Of Group)
        Get
            If _site Is Nothing OrElse _site.Groups Is Nothing Then Return Nothing
            Return _site.Groups.Where(Function(g) g.Active AndAlso Not g.IsEPlex).ToList
        End Get
    End Property

    Public ReadOnly Property ActiveEPlexGroups As List(Of Group)
        Get
            If _site Is Nothing OrElse _site.Groups Is Nothing Then Return Nothing
            Return _site.Groups.Where(Function(g) g.Active AndAlso g.IsEPlex).ToList
        End Get
    End Property

    ''' <summary>
    ''' The site's access control panels, the ones of its panels that are ACUs.
    ''' </summary>
    Public ReadOnly Property ACUs As List(Of ACU)
        Get
            If _site Is Nothing OrElse _site.Panels Is Nothing Then Return Nothing
            Return _site.Panels.OfType(Of ACU).ToList
        End Get
    End Property

    ''' <summary>
    ''' The memory banks of a panel, 0 to 255, that the memory viewer reads from; the banks above
    ''' 127 are a panel's extended memory.
    ''' </summary>
    Public ReadOnly Property Banks As List(Of Integer)
        Get
            Return Enumerable.Range(0, 256).ToList
        End Get
    End Property

    ''' <summary>
    ''' Holds the validation error of the E-Plex master credential entry.
    ''' </summary>
    Public ReadOnly Property EPlexMasterCredentialBindingGroup As BindingGroup
        Get
            Return _ePlexMasterCredentialBindingGroup
        End Get
    End Property
#End Region

#Region "Rights"
    Public ReadOnly Property CanViewSite As Boolean
        Get
            Return _site IsNot Nothing AndAlso (CurrentPrincipal.IsInRole("View-SiteInformation") OrElse CanEditSite)
        End Get
    End Property

    ''' <summary>
    ''' Edit-SiteInformation allows editing any site; Master alone only a site that is still new.
    ''' </summary>
    Public ReadOnly Property CanEditSite As Boolean
        Get
            Return _site IsNot Nothing AndAlso (CurrentPrincipal.IsInRole("Edit-SiteInformation") OrElse
                                                (CurrentPrincipal.IsInRole("Master") AndAlso _site.IsNew))
        End Get
    End Property

    ''' <summary>
    ''' Dual custody is a setting of a door, so it is edited with Edit-Doors.
    ''' </summary>
    Public ReadOnly Property CanEditDualCustody As Boolean
        Get
            Return _site IsNot Nothing AndAlso CurrentPrincipal.IsInRole("Edit-Doors")
        End Get
    End Property

    Public ReadOnly Property HasNoViewPermission As Boolean
        Get
            Return _site IsNot Nothing AndAlso Not CanViewSite
        End Get
    End Property
#End Region

#Region "Users"
    ''' <summary>
    ''' The users assigned to the site, as last read by RefreshSiteUsers or changed by AddUser and
    ''' RemoveUser.
    ''' </summary>
    Public ReadOnly Property SiteUsers As ObservableCollection(Of ValvivioPrincipal)
        Get
            Return _siteUsers
        End Get
    End Property

    ''' <summary>
    ''' The other users of the installation, who may be assigned to the site.
    ''' </summary>
    Public ReadOnly Property AvailableUsers As ValvivioPrincipalList
        Get
            Return CurrentPrincipal.Principals
        End Get
    End Property

    Friend Sub RefreshSiteUsers()
        _siteUsers.Clear()
        If _site IsNot Nothing AndAlso _site.AssignedUsers IsNot Nothing Then
            For Each user As ValvivioPrincipal In _site.AssignedUsers
                _siteUsers.Add(user)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Assigns the user to the site; saved with the site.
    ''' </summary>
    Friend Sub AddUser(ByVal user As ValvivioPrincipal)
        If _site.AssignedUsers Is Nothing OrElse _site.AssignedUsers.Contains(user) Then Return
        _site.AssignedUsers.Add(user)
        _siteUsers.Add(user)
    End Sub

    Friend Sub RemoveUser(ByVal user As ValvivioPrincipal)
        If _site.AssignedUsers Is Nothing Then Return
        _site.AssignedUsers.Remove(user)
        _siteUsers.Remove(user)
    End Sub
#End Region

    Private Shared ReadOnly Property CurrentPrincipal As ValvivioPrincipal
        Get
            Return CType(Thread.CurrentPrincipal, ValvivioPrincipal)
        End Get
    End Property

#Region "INotifyPropertyChanged Events"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region ' INotifyPropertyChanged Events
End Class
