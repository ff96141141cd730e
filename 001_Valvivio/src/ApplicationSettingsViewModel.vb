Imports System.ComponentModel
Imports System.Collections.ObjectModel

''' <summary>
''' Exposes shared application settings to the UI, mostly as observable copies built on first
''' access.
''' </summary>
Friend Class ApplicationSettingsViewModel : Inherits ViewModelBase

    Private _commonOptFields As ObservableCollection(Of OptionalField)
    Private _customTransactionNames As ObservableCollection(Of CustomTransactionName)
    Private _masterHolidays As ObservableCollection(Of MasterHoliday)
    Private _personTypes As ObservableCollection(Of PersonType)
    Private _scheduledTasks As ObservableCollection(Of ScheduledTask)
    Private _siteOptFields As ObservableCollection(Of OptionalField)

    Public ReadOnly Property CommonOptionalFields() As ObservableCollection(Of OptionalField)
        Get
            ' The constructor copies the elements into a new list. Adding or removing items here
            ' does not change ApplicationSettings.CommonOptionalFields.
            If _commonOptFields Is Nothing Then
                'Setting the type of the collection = the type in ApplicationSettings allows us to create an observable copy.
                _commonOptFields = New ObservableCollection(Of OptionalField)(ApplicationSettings.CommonOptionalFields)
                ' The Name sort is added only once, when the copy is created.
                System.Windows.Data.CollectionViewSource.GetDefaultView(_commonOptFields).SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            End If
            Return _commonOptFields
        End Get
    End Property

    ''' <summary>
    ''' Whether the signed-in user may add and delete optional fields: the lists' Create and
    ''' Delete ask for the Edit-OptionalFields role.
    ''' </summary>
    Public ReadOnly Property CanEditOptionalFields() As Boolean
        Get
            Return TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-OptionalFields")
        End Get
    End Property

    Public ReadOnly Property CommonOptionalFieldsList() As ICollectionView
        Get
            ' GetDefaultView returns the same view for the same collection, so this view carries
            ' the Name sort added in CommonOptionalFields.
            Return Windows.Data.CollectionViewSource.GetDefaultView(Me.CommonOptionalFields)
        End Get
    End Property

    ''' <summary>
    ''' Whether the current user may set up the actions of event settings (Edit-EventSettings), as
    ''' the map action editor needs; read again each time the editor loads.
    ''' </summary>
    Public ReadOnly Property CanUsePeripheryAuthorization() As Boolean
        Get
            Return System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-EventSettings")
        End Get
    End Property

    Public ReadOnly Property CustomTransactionNames() As ObservableCollection(Of CustomTransactionName)
        Get
            If _customTransactionNames Is Nothing Then
                'Setting the type of the collection = the type in ApplicationSettings allows us to create an observable copy.
                _customTransactionNames = New ObservableCollection(Of CustomTransactionName)(ApplicationSettings.CustomTransactionNames)
            End If
            Return _customTransactionNames
        End Get
    End Property

    Public ReadOnly Property DefaultDeviceImages() As ICollectionView
        Get
            ' No copy is made here. The view wraps the ApplicationSettings collection itself.
            Return Windows.Data.CollectionViewSource.GetDefaultView(ApplicationSettings.DefaultDeviceImages)
        End Get
    End Property

    Public ReadOnly Property DeviceStatusImages() As ICollectionView
        Get
            Return Windows.Data.CollectionViewSource.GetDefaultView(ApplicationSettings.DeviceStatusImages)
        End Get
    End Property

    Public ReadOnly Property MasterHolidays() As ObservableCollection(Of MasterHoliday)
        Get
            If _masterHolidays Is Nothing Then
                'Setting the type of the collection = the type in ApplicationSettings allows us to create an observable copy.
                _masterHolidays = New ObservableCollection(Of MasterHoliday)(ApplicationSettings.MasterHolidays)
            End If
            Return _masterHolidays
        End Get
    End Property

    Public ReadOnly Property PersonTypes() As ObservableCollection(Of PersonType)
        Get
            If _personTypes Is Nothing Then
                'Setting the type of the collection = the type in ApplicationSettings allows us to create an observable copy.
                _personTypes = New ObservableCollection(Of PersonType)(ApplicationSettings.PersonTypes)
            End If
            Return _personTypes
        End Get
    End Property

    Public ReadOnly Property SiteOptionalFields() As ObservableCollection(Of OptionalField)
        Get
            If _siteOptFields Is Nothing Then
                'Setting the type of the collection = the type in ApplicationSettings allows us to create an observable copy.
                _siteOptFields = New ObservableCollection(Of OptionalField)(ApplicationSettings.SiteOptionalFields)
                ' The Name sort is added once; SiteOptionalFieldsList returns this same sorted
                ' view.
                System.Windows.Data.CollectionViewSource.GetDefaultView(_siteOptFields).SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
            End If
            Return _siteOptFields
        End Get
    End Property

    Public ReadOnly Property SiteOptionalFieldsList() As ICollectionView
        Get
            Return Windows.Data.CollectionViewSource.GetDefaultView(Me.SiteOptionalFields)
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Return True
    End Function

End Class
