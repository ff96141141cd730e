Imports System.ComponentModel

''' <summary>
''' One of the current user's sites on the person page's credential section: whether the selected
''' credential is enrolled in the site, and its settings there (validity, groups, temporary use).
''' </summary>
Public Class CredentialSiteViewModel
    Implements INotifyPropertyChanged

#Region "Backing Fields"
    Private _site As Site
    Private _credential As Credential
    ''' <summary>
    ''' The credential's settings at the site as last read; ClearSettings drops them once the
    ''' credential no longer has settings for the site.
    ''' </summary>
    Private _settings As CredentialSettingsBySite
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
    ''' The selected credential; its settings at the site are read again on every assignment.
    ''' </summary>
    Friend Property Credential As Credential
        Get
            Return _credential
        End Get
        Set(value As Credential)
            _credential = value
            _settings = If(_credential IsNot Nothing, _credential.GetSettingsForSite(_site), Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Credential"))
            RaiseSettingsChanged()
        End Set
    End Property

    Public ReadOnly Property Settings As CredentialSettingsBySite
        Get
            Return _settings
        End Get
    End Property

    ''' <summary>
    ''' Checking adds the credential to the site, unchecking removes it from the site.
    ''' </summary>
    Public Property IsEnrolled As Boolean
        Get
            Return _settings IsNot Nothing
        End Get
        Set(value As Boolean)
            If _credential Is Nothing OrElse value = IsEnrolled Then Return
            If value Then
                _settings = _credential.AddToSite(_site)
            Else
                _credential.RemoveFromSite(_site)
                _settings = Nothing
            End If
            RaiseSettingsChanged()
        End Set
    End Property

    ''' <summary>
    ''' Drops the settings held for the site, after the credential was saved without them.
    ''' </summary>
    Friend Sub ClearSettings()
        _settings = Nothing
        RaiseSettingsChanged()
    End Sub

    Private Sub RaiseSettingsChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Settings"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnrolled"))
    End Sub

#Region "INotifyPropertyChanged Events"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region ' INotifyPropertyChanged Events
End Class
