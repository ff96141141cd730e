Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

''' <summary>
''' The block load page's model: a run of NumberOfCredentials credentials of one type, numbered up
''' from FirstNumber in one batch, each given to a new person of the chosen type and enrolled in the
''' checked sites with the groups checked there. Write saves the run through ImportPeople.
''' </summary>
Public Class BlockLoadViewModel
    Implements INotifyPropertyChanged

#Region "Backing Fields"
    Private _personType As PersonType
    Private _credentialType As CredentialType
    Private _batch As String
    Private _firstNumber As Integer
    Private _numberOfCredentials As Integer
    Private _isTemporary As Boolean
    Private _sites As New ObservableCollection(Of BlockLoadSiteViewModel)
#End Region 'Backing Fields

    Public Sub New()
        RefreshSitePossibilities()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' The type of every person the run creates; their given name is the type's name.
    ''' </summary>
    Public Property PersonType As PersonType
        Get
            Return _personType
        End Get
        Set(value As PersonType)
            _personType = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PersonType"))
        End Set
    End Property

    Public ReadOnly Property CredentialTypes As Array
        Get
            Return [Enum].GetValues(GetType(CredentialType))
        End Get
    End Property

    Public Property CredentialType As CredentialType
        Get
            Return _credentialType
        End Get
        Set(value As CredentialType)
            _credentialType = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CredentialType"))
        End Set
    End Property

    ''' <summary>
    ''' The batch (facility code) shared by the run; types without one leave it empty.
    ''' </summary>
    Public Property Batch As String
        Get
            Return _batch
        End Get
        Set(value As String)
            _batch = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Batch"))
        End Set
    End Property

    Public Property FirstNumber As Integer
        Get
            Return _firstNumber
        End Get
        Set(value As Integer)
            _firstNumber = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FirstNumber"))
        End Set
    End Property

    Public Property NumberOfCredentials As Integer
        Get
            Return _numberOfCredentials
        End Get
        Set(value As Integer)
            _numberOfCredentials = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NumberOfCredentials"))
        End Set
    End Property

    Public Property IsTemporary As Boolean
        Get
            Return _isTemporary
        End Get
        Set(value As Boolean)
            _isTemporary = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsTemporary"))
        End Set
    End Property

    ''' <summary>
    ''' The signed-in user's working sites, each with its check and its groups.
    ''' </summary>
    Public ReadOnly Property Sites As ObservableCollection(Of BlockLoadSiteViewModel)
        Get
            Return _sites
        End Get
    End Property
#End Region 'Properties

    ''' <summary>
    ''' Brings the site list in line with the user's working sites. Sites still worked in keep their
    ''' checks and groups, so the page can refresh right before Write without losing the choices.
    ''' </summary>
    Public Sub RefreshSitePossibilities()
        Dim workingSites As List(Of Site) = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.ToList
        For Each siteVM In _sites.Where(Function(x) Not workingSites.Contains(x.Site)).ToList
            _sites.Remove(siteVM)
        Next
        For Each s As Site In workingSites
            If Not _sites.Any(Function(x) x.Site Is s) Then _sites.Add(New BlockLoadSiteViewModel(s))
        Next
    End Sub

    ''' <summary>
    ''' Builds one person and one credential per number and saves them all in one transaction. Any
    ''' problem (no type or site, a number that is invalid or in use, E-Plex doors that would hold
    ''' too many credentials, no database) throws before anything is saved.
    ''' </summary>
    Public Sub Write()
        If _personType Is Nothing Then Throw New ValidationException(String.Format("{0}: {1}", Utils.GetResource("Missing"), Utils.GetResource("PersonType")))
        Dim checkedSites = _sites.Where(Function(x) x.IsSelected).ToList
        If checkedSites.Count = 0 Then Throw New ValidationException(Utils.GetResource("PleaseSelectSite"))
        If _numberOfCredentials < 1 Then Throw New ValidationException(Utils.GetDataValidationResource("RequiredCardNumber"))

        Dim importSites As List(Of Site) = checkedSites.Select(Function(x) x.Site).ToList
        Dim existingHexCredentials As List(Of String) = Credential.GetHexCredentials
        Dim siteEPlexHexCredentials As List(Of String) = Site.GetMasterEPlexHexCredentials
        Dim existingPINs As DataTable = Nothing
        If ApplicationSettings.AppSettings.AutoGeneratePIN Then existingPINs = Credential.GetPINs(importSites.Select(Function(s) s.ID).ToList)

        Dim people As New List(Of ImportPerson)
        For number As Integer = _firstNumber To _firstNumber + _numberOfCredentials - 1
            Dim credentialNo As String = String.Empty
            Dim credentialHex As String = String.Empty
            Dim errors = Credential.ValidateCardNumber(_credentialType, _batch, CStr(number), credentialNo, credentialHex)
            If errors.Count > 0 Then Throw New ValidationException(String.Format("{0}: {1}", number, errors(0).Message))
            If existingHexCredentials.Contains(credentialHex) OrElse siteEPlexHexCredentials.Contains(Credential.FormatCredentialToEplexHex(credentialNo, _credentialType)) Then
                Throw New ValidationException(String.Format("{0}: {1}", credentialNo, Utils.GetDataValidationResource("CardNumberInUse")))
            End If

            Dim pin As Integer = 0
            If existingPINs IsNot Nothing Then
                Do
                    pin = Crypto.GeneratePIN()
                Loop While Credential.PINExists(pin, existingPINs)
                existingPINs.Rows.Add(pin)
            End If

            Dim blockPerson As New ImportPerson(_personType.Name, credentialNo, False, _personType, importSites)
            Dim blockCredential As New ImportCredential(blockPerson, _credentialType, credentialNo, credentialHex, pin, Nothing, True, importSites, _isTemporary)
            For Each siteVM In checkedSites
                blockCredential.CredentialSiteGroups.Add(New ImportCredentialSiteGroups(siteVM.Site, blockCredential, siteVM.CheckedGroups))
            Next
            blockPerson.Credentials.Add(blockCredential)
            people.Add(blockPerson)
            existingHexCredentials.Add(credentialHex)
        Next

        ' Every credential of the run goes onto the E-Plex doors of each site's checked E-Plex groups.
        If _personType.EPlexPersonType <> EPlexPersonTypes.NotUsed Then
            For Each siteVM In checkedSites
                Dim ePlexGroups = siteVM.CheckedGroups.Where(Function(g) g.IsEPlex).ToList
                If ePlexGroups.Count = 0 Then Continue For
                Dim overDoors = ImportCredential.CheckIfLocksWillGoOver(siteVM.Site, ePlexGroups, _numberOfCredentials)
                If overDoors IsNot Nothing AndAlso overDoors.Count > 0 Then
                    Throw New ValidationException(String.Format("{0}{1}{2} - {3}", LocalizationExtension.GetResource("DoorsOverMaxCredential", Nothing), Environment.NewLine, siteVM.SiteName, String.Join(", ", overDoors)))
                End If
            Next
        End If

        If Not ImportPeople.Save(people, importSites) Then Throw New ValidationException(Utils.GetResource("DatabaseNotFoundMessage"))
    End Sub

#Region "INotifyPropertyChanged Events"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region ' INotifyPropertyChanged Events
End Class

''' <summary>
''' One working site on the block load page: whether the run is enrolled there, and the site's
''' groups to check for the run's credentials.
''' </summary>
Public Class BlockLoadSiteViewModel
    Implements INotifyPropertyChanged

    Private _site As Site
    Private _isSelected As Boolean
    Private _groups As List(Of BlockLoadGroupViewModel)

    Friend Sub New(ByVal site As Site)
        _site = site
        _groups = (From g As Group In site.Groups Select New BlockLoadGroupViewModel(g)).ToList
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

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
        End Set
    End Property

    Public ReadOnly Property Groups As List(Of BlockLoadGroupViewModel)
        Get
            Return _groups
        End Get
    End Property

    Friend ReadOnly Property CheckedGroups As List(Of Group)
        Get
            Return _groups.Where(Function(x) x.IsSelected).Select(Function(x) x.Group).ToList
        End Get
    End Property

#Region "INotifyPropertyChanged Events"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region ' INotifyPropertyChanged Events
End Class

''' <summary>
''' One group of a site on the block load page, with its check.
''' </summary>
Public Class BlockLoadGroupViewModel
    Implements INotifyPropertyChanged

    Private _group As Group
    Private _isSelected As Boolean

    Friend Sub New(ByVal group As Group)
        _group = group
    End Sub

    Friend ReadOnly Property Group As Group
        Get
            Return _group
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _group.Name
        End Get
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsSelected"))
        End Set
    End Property

#Region "INotifyPropertyChanged Events"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region ' INotifyPropertyChanged Events
End Class
