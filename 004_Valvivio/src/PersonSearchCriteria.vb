Imports System.ComponentModel

''' <summary>
''' The filters of the people searches and reports. Each text filter matches anywhere in its
''' field; filters left empty do not narrow the search. A user may keep the criteria as his
''' default for the session (SetAsUserPreferences) and return to them (SetToDefaultCriteria).
''' </summary>
Public Class PersonSearchCriteria
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The criteria each user kept as his default in this session, by user ID.
    ''' </summary>
    Private Shared ReadOnly _userDefaults As New Dictionary(Of Guid, PersonSearchCriteria)

    Private _name As String
    Private _cardNumber As String
    Private _pinNumber As String
    Private _anyActiveType As Enums.ActiveType? = Nothing
    Private _groupName As String
    Private _group As Base
    Private _optionalField As String
    Private _customPersonIdentifier As String
    Private _todaysVisitsOnly As Boolean
    Private _visitStatus As Enums.VisitStatus? = Nothing
    Private _siteName As String
    Private _personType As PersonType
    Private _anyVisitorPersonType As Boolean
    Private _anyEmployeePersonType As Boolean
    Private _workingSite As Site
    Private _siteIDs As New List(Of Guid)
    Private _noSite As Boolean
    Private _expiryStartDate As Date?
    Private _expiryEndDate As Date?
    Private _startDate As Date = Today
    Private _endDate As Date = Today
    Private _selectedDates As Boolean
    Private _sortOn As String = "Name"
    Private _sortDirection As String = "ASC"
    Private _wasModified As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Constructors"
    ''' <summary>
    ''' Starts from the criteria the user kept as his default.
    ''' </summary>
    Public Sub New()
        Me.New(False)
    End Sub

    ''' <summary>
    ''' With ignoreUserDefaults, starts empty; otherwise from the user's default criteria.
    ''' </summary>
    Public Sub New(ByVal ignoreUserDefaults As Boolean)
        If Not ignoreUserDefaults Then SetToDefaultCriteria()
    End Sub
#End Region

#Region "Properties"
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            SetField(_name, value, "Name")
        End Set
    End Property

    Public Property CardNumber As String
        Get
            Return _cardNumber
        End Get
        Set(ByVal value As String)
            SetField(_cardNumber, value, "CardNumber")
        End Set
    End Property

    Public Property PINNumber As String
        Get
            Return _pinNumber
        End Get
        Set(ByVal value As String)
            SetField(_pinNumber, value, "PINNumber")
        End Set
    End Property

    ''' <summary>
    ''' Active or inactive people only; Nothing or All for both.
    ''' </summary>
    Public Property AnyActiveType As Enums.ActiveType?
        Get
            Return _anyActiveType
        End Get
        Set(ByVal value As Enums.ActiveType?)
            SetField(_anyActiveType, value, "AnyActiveType")
        End Set
    End Property

    Public Property GroupName As String
        Get
            Return _groupName
        End Get
        Set(ByVal value As String)
            SetField(_groupName, value, "GroupName")
        End Set
    End Property

    ''' <summary>
    ''' People with a credential in this group.
    ''' </summary>
    Public Property Group As Base
        Get
            Return _group
        End Get
        Set(ByVal value As Base)
            SetField(_group, value, "Group")
        End Set
    End Property

    Public Property OptionalField As String
        Get
            Return _optionalField
        End Get
        Set(ByVal value As String)
            SetField(_optionalField, value, "OptionalField")
        End Set
    End Property

    Public Property CustomPersonIdentifier As String
        Get
            Return _customPersonIdentifier
        End Get
        Set(ByVal value As String)
            SetField(_customPersonIdentifier, value, "CustomPersonIdentifier")
        End Set
    End Property

    ''' <summary>
    ''' People with a visit arriving today.
    ''' </summary>
    Public Property TodaysVisitsOnly As Boolean
        Get
            Return _todaysVisitsOnly
        End Get
        Set(ByVal value As Boolean)
            SetField(_todaysVisitsOnly, value, "TodaysVisitsOnly")
        End Set
    End Property

    ''' <summary>
    ''' People with a visit in this state.
    ''' </summary>
    Public Property VisitStatus As Enums.VisitStatus?
        Get
            Return _visitStatus
        End Get
        Set(ByVal value As Enums.VisitStatus?)
            SetField(_visitStatus, value, "VisitStatus")
        End Set
    End Property

    Public Property SiteName As String
        Get
            Return _siteName
        End Get
        Set(ByVal value As String)
            SetField(_siteName, value, "SiteName")
        End Set
    End Property

    Public Property PersonType As PersonType
        Get
            Return _personType
        End Get
        Set(ByVal value As PersonType)
            SetField(_personType, value, "PersonType")
        End Set
    End Property

    ''' <summary>
    ''' The person type chosen in a list; the same filter as PersonType.
    ''' </summary>
    Public Property AnyPersonType As PersonType
        Get
            Return PersonType
        End Get
        Set(ByVal value As PersonType)
            PersonType = value
            OnPropertyChanged("AnyPersonType")
        End Set
    End Property

    ''' <summary>
    ''' People of any visitor type.
    ''' </summary>
    Public Property AnyVisitorPersonType As Boolean
        Get
            Return _anyVisitorPersonType
        End Get
        Set(ByVal value As Boolean)
            SetField(_anyVisitorPersonType, value, "AnyVisitorPersonType")
        End Set
    End Property

    ''' <summary>
    ''' People of any type that is not a visitor type.
    ''' </summary>
    Public Property AnyEmployeePersonType As Boolean
        Get
            Return _anyEmployeePersonType
        End Get
        Set(ByVal value As Boolean)
            SetField(_anyEmployeePersonType, value, "AnyEmployeePersonType")
        End Set
    End Property

    ''' <summary>
    ''' People enrolled in this site.
    ''' </summary>
    Public Property WorkingSite As Site
        Get
            Return _workingSite
        End Get
        Set(ByVal value As Site)
            SetField(_workingSite, value, "WorkingSite")
        End Set
    End Property

    ''' <summary>
    ''' People enrolled in any of these sites; an empty list or Nothing does not filter.
    ''' </summary>
    Public Property SiteIDs As List(Of Guid)
        Get
            Return _siteIDs
        End Get
        Set(ByVal value As List(Of Guid))
            SetField(_siteIDs, value, "SiteIDs")
        End Set
    End Property

    ''' <summary>
    ''' People enrolled in no site.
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
    ''' People with a credential whose validity at a site ends on or after this day.
    ''' </summary>
    Public Property ExpiryStartDate As Date?
        Get
            Return _expiryStartDate
        End Get
        Set(ByVal value As Date?)
            SetField(_expiryStartDate, value, "ExpiryStartDate")
        End Set
    End Property

    ''' <summary>
    ''' People with a credential whose validity at a site ends on or before this day.
    ''' </summary>
    Public Property ExpiryEndDate As Date?
        Get
            Return _expiryEndDate
        End Get
        Set(ByVal value As Date?)
            SetField(_expiryEndDate, value, "ExpiryEndDate")
        End Set
    End Property

    ''' <summary>
    ''' The period of the reports that ask for one (when SelectedDates is set).
    ''' </summary>
    Public Property StartDate As Date
        Get
            Return _startDate
        End Get
        Set(ByVal value As Date)
            SetField(_startDate, value, "StartDate")
        End Set
    End Property

    Public Property EndDate As Date
        Get
            Return _endDate
        End Get
        Set(ByVal value As Date)
            SetField(_endDate, value, "EndDate")
        End Set
    End Property

    Public Property SelectedDates As Boolean
        Get
            Return _selectedDates
        End Get
        Set(ByVal value As Boolean)
            SetField(_selectedDates, value, "SelectedDates")
        End Set
    End Property

    ''' <summary>
    ''' The property of Person the found people are sorted on.
    ''' </summary>
    Public Property SortOn As String
        Get
            Return _sortOn
        End Get
        Set(ByVal value As String)
            SetField(_sortOn, value, "SortOn")
        End Set
    End Property

    ''' <summary>
    ''' "ASC" or "DESC".
    ''' </summary>
    Public Property SortDirection As String
        Get
            Return _sortDirection
        End Get
        Set(ByVal value As String)
            SetField(_sortDirection, value, "SortDirection")
        End Set
    End Property

    ''' <summary>
    ''' True once a criterion was changed since the criteria were created, cleared or reset.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' The people (visible to the current user) that the criteria find: a table whose one column,
    ''' ID, is its key.
    ''' </summary>
    Public Function GetFilteredPeopleTable() As DataTable
        Return DAL.Person.GetFilteredPeople(Me, TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
    End Function

    ''' <summary>
    ''' Empties every filter; the sort and the report period stay.
    ''' </summary>
    Public Sub ClearSearchCriteria()
        Name = Nothing
        CardNumber = Nothing
        PINNumber = Nothing
        AnyActiveType = Nothing
        GroupName = Nothing
        Group = Nothing
        OptionalField = Nothing
        CustomPersonIdentifier = Nothing
        TodaysVisitsOnly = False
        VisitStatus = Nothing
        SiteName = Nothing
        PersonType = Nothing
        AnyVisitorPersonType = False
        AnyEmployeePersonType = False
        WorkingSite = Nothing
        SiteIDs = New List(Of Guid)
        NoSite = False
        ExpiryStartDate = Nothing
        ExpiryEndDate = Nothing
        SelectedDates = False
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Keeps these criteria as the current user's default for the session.
    ''' </summary>
    Public Sub SetAsUserPreferences()
        Dim current As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If current Is Nothing Then Return
        Dim copy As New PersonSearchCriteria
        copy.CopyFrom(Me)
        SyncLock _userDefaults
            _userDefaults(current.ID) = copy
        End SyncLock
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Returns to the current user's default criteria, or to empty criteria when he kept none.
    ''' </summary>
    Public Sub SetToDefaultCriteria()
        Dim current As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim defaults As PersonSearchCriteria = Nothing
        If current IsNot Nothing Then
            SyncLock _userDefaults
                _userDefaults.TryGetValue(current.ID, defaults)
            End SyncLock
        End If
        If defaults Is Nothing Then
            ClearSearchCriteria()
        Else
            CopyFrom(defaults)
        End If
        _wasModified = False
    End Sub

    Private Sub CopyFrom(ByVal other As PersonSearchCriteria)
        Name = other.Name
        CardNumber = other.CardNumber
        PINNumber = other.PINNumber
        AnyActiveType = other.AnyActiveType
        GroupName = other.GroupName
        Group = other.Group
        OptionalField = other.OptionalField
        CustomPersonIdentifier = other.CustomPersonIdentifier
        TodaysVisitsOnly = other.TodaysVisitsOnly
        VisitStatus = other.VisitStatus
        SiteName = other.SiteName
        PersonType = other.PersonType
        AnyVisitorPersonType = other.AnyVisitorPersonType
        AnyEmployeePersonType = other.AnyEmployeePersonType
        WorkingSite = other.WorkingSite
        SiteIDs = New List(Of Guid)(If(other.SiteIDs, New List(Of Guid)))
        NoSite = other.NoSite
        ExpiryStartDate = other.ExpiryStartDate
        ExpiryEndDate = other.ExpiryEndDate
        SortOn = other.SortOn
        SortDirection = other.SortDirection
    End Sub

    Private Sub SetField(Of T)(ByRef field As T, ByVal value As T, ByVal propertyName As String)
        If Object.Equals(field, value) Then Return
        field = value
        _wasModified = True
        OnPropertyChanged(propertyName)
    End Sub

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

End Class
