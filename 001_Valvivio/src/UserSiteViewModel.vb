Imports System.ComponentModel

''' <summary>
''' One of the signed-in user's sites on the user page: whether the shown user account is assigned
''' to the site.
''' </summary>
Public Class UserSiteViewModel
    Implements INotifyPropertyChanged

#Region "Backing Fields"
    Private _site As Site
    Private _principal As ValvivioPrincipal
#End Region 'Backing Fields

    Friend Sub New(ByVal site As Site)
        _site = site
    End Sub

    Friend ReadOnly Property Site As Site
        Get
            Return _site
        End Get
    End Property

    Public ReadOnly Property SiteName As String
        Get
            Return _site.Name
        End Get
    End Property

    ''' <summary>
    ''' The user account shown on the page; Nothing while no account is shown.
    ''' </summary>
    Friend Property Principal As ValvivioPrincipal
        Get
            Return _principal
        End Get
        Set(value As ValvivioPrincipal)
            _principal = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsAssigned"))
        End Set
    End Property

    ''' <summary>
    ''' Checking assigns the account to the site; the assignment is saved with the account.
    ''' </summary>
    Public Property IsAssigned As Boolean
        Get
            Return _principal IsNot Nothing AndAlso _principal.EnrolledSites.Contains(_site)
        End Get
        Set(value As Boolean)
            If _principal Is Nothing OrElse value = IsAssigned Then Return
            If value Then
                _principal.EnrolledSites.Add(_site)
            Else
                _principal.EnrolledSites.Remove(_site)
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsAssigned"))
        End Set
    End Property

#Region "INotifyPropertyChanged Events"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region ' INotifyPropertyChanged Events
End Class
