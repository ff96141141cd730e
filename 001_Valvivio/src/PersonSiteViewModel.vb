Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' One of the current user's sites on the person page: whether the shown person is enrolled there,
''' the person's settings at the site and the site's optional fields for that person.
''' </summary>
Public Class PersonSiteViewModel
    Implements INotifyPropertyChanged

#Region "Backing Fields"
    Private _site As Site
    Private _person As Person
    Private _siteOptionalFields As New ObservableCollection(Of PersonSiteOptionalFieldViewModel)
#End Region 'Backing Fields

    Friend Sub New(ByVal site As Site)
        _site = site
        If _site.OptionalFields IsNot Nothing Then
            For Each field As OptionalField In _site.OptionalFields
                _siteOptionalFields.Add(New PersonSiteOptionalFieldViewModel(field, _site))
            Next
        End If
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
    ''' The shown person. Enrolment changes of the person are followed so IsEnrolled and Settings
    ''' stay current.
    ''' </summary>
    Friend Property Person As Person
        Get
            Return _person
        End Get
        Set(value As Person)
            If _person IsNot Nothing Then
                RemoveHandler _person.EnrolledSites.CollectionChanged, AddressOf PersonEnrolledSites_CollectionChanged
            End If
            _person = value
            If _person IsNot Nothing Then
                AddHandler _person.EnrolledSites.CollectionChanged, AddressOf PersonEnrolledSites_CollectionChanged
            End If
            For Each fieldVM In _siteOptionalFields
                fieldVM.Person = _person
            Next
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnrolled"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Settings"))
        End Set
    End Property

    ''' <summary>
    ''' The person's settings at this site; Nothing while the person is not enrolled there.
    ''' </summary>
    Public ReadOnly Property Settings As PersonSettingsBySite
        Get
            If _person Is Nothing Then Return Nothing
            Return _person.EnrolledSites.FirstOrDefault(Function(x) Object.Equals(x.Site, _site))
        End Get
    End Property

    ''' <summary>
    ''' Checking enrols the person in the site, unchecking removes him from it.
    ''' </summary>
    Public Property IsEnrolled As Boolean
        Get
            Return Settings IsNot Nothing
        End Get
        Set(value As Boolean)
            If _person Is Nothing OrElse value = IsEnrolled Then Return
            If value Then
                _person.EnrollInSite(_site)
            Else
                _person.RemoveFromSite(_site)
            End If
        End Set
    End Property

    Public ReadOnly Property SiteOptionalFields As ObservableCollection(Of PersonSiteOptionalFieldViewModel)
        Get
            Return _siteOptionalFields
        End Get
    End Property

    Private Sub PersonEnrolledSites_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        ' The site fields read the person's settings at the site, which come and go with enrolment.
        For Each fieldVM In _siteOptionalFields
            fieldVM.Person = _person
        Next
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnrolled"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Settings"))
    End Sub

#Region "INotifyPropertyChanged Events"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region ' INotifyPropertyChanged Events
End Class
