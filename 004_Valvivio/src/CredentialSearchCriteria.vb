Imports System.ComponentModel

''' <summary>
''' The filters of the credential searches (card printing). Text filters match anywhere in their
''' field; filters left empty do not narrow the search.
''' </summary>
Public Class CredentialSearchCriteria
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' What Search returns.
    ''' </summary>
    Public Enum CredentialReturnType
        ''' <summary>
        ''' One row per credential (see DAL.Credential.Search).
        ''' </summary>
        DataTable
    End Enum

    Private _cardNumber As String
    Private _name As String
    Private _description As String
    Private _anyActiveType As Enums.ActiveType?
    Private _workingSite As Site
    Private _siteIDs As New List(Of Guid)
    Private _noSite As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property ReturnType As CredentialReturnType = CredentialReturnType.DataTable

    Public Property CardNumber As String
        Get
            Return _cardNumber
        End Get
        Set(ByVal value As String)
            SetField(_cardNumber, value, "CardNumber")
        End Set
    End Property

    ''' <summary>
    ''' The name of the card's owner.
    ''' </summary>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            SetField(_name, value, "Name")
        End Set
    End Property

    ''' <summary>
    ''' The card's description.
    ''' </summary>
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            SetField(_description, value, "Description")
        End Set
    End Property

    Public Property AnyActiveType As Enums.ActiveType?
        Get
            Return _anyActiveType
        End Get
        Set(ByVal value As Enums.ActiveType?)
            SetField(_anyActiveType, value, "AnyActiveType")
        End Set
    End Property

    Public Property WorkingSite As Site
        Get
            Return _workingSite
        End Get
        Set(ByVal value As Site)
            SetField(_workingSite, value, "WorkingSite")
        End Set
    End Property

    Public Property SiteIDs As List(Of Guid)
        Get
            Return _siteIDs
        End Get
        Set(ByVal value As List(Of Guid))
            SetField(_siteIDs, value, "SiteIDs")
        End Set
    End Property

    ''' <summary>
    ''' Cards enrolled in no site.
    ''' </summary>
    Public Property NoSite As Boolean
        Get
            Return _noSite
        End Get
        Set(ByVal value As Boolean)
            SetField(_noSite, value, "NoSite")
        End Set
    End Property

    ''' <summary>
    ''' The credentials (visible to the current user) the criteria find.
    ''' </summary>
    Public Function Search() As DataTable
        Dim current As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If current Is Nothing Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        Return DAL.Credential.Search(Me, current.ID)
    End Function

    Public Sub ClearSearchCriteria()
        CardNumber = Nothing
        Name = Nothing
        Description = Nothing
        AnyActiveType = Nothing
        WorkingSite = Nothing
        SiteIDs = New List(Of Guid)
        NoSite = False
    End Sub

    Private Sub SetField(Of T)(ByRef field As T, ByVal value As T, ByVal propertyName As String)
        If Object.Equals(field, value) Then Return
        field = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
