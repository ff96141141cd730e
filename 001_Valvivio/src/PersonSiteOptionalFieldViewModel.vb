Imports System.ComponentModel

''' <summary>
''' Binds one optional field of a site to the current Person's settings at that site. The value
''' can be entered only while the person is enrolled in the site.
''' </summary>
Public Class PersonSiteOptionalFieldViewModel
    Implements INotifyPropertyChanged

#Region "Backing Fields"
    ''' <summary>
    ''' The field definition this view model shows, set once by the constructor; the value entered
    ''' is kept in the person's settings, not here.
    ''' </summary>
    Private _optionalField As OptionalField
    Private _site As Site
    Private _person As Person
    ''' <summary>
    ''' The values this optional field already has, reloaded on every Person assignment; it stays
    ''' Nothing until Person is first set.
    ''' </summary>
    Private _existingOptionalFieldValues As List(Of Object)
#End Region 'Backing Fields

    Friend Sub New(ByVal optionalField As OptionalField, ByVal site As Site)
        _optionalField = optionalField
        _site = site
        ' The constructor follows the field definition itself through its UniqueBase type, so a
        ' rename raises OptionalFieldName; the same handler later follows the person's stored
        ' value, where "Value" is the name that matters.
        AddHandler CType(_optionalField, UniqueBase).PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
    End Sub

    Friend ReadOnly Property OptionalField As OptionalField
        Get
            Return _optionalField
        End Get
    End Property

    Friend ReadOnly Property Site As Site
        Get
            Return _site
        End Get
    End Property

    ''' <summary>
    ''' The person whose settings at the site hold the value. Setting it (again) moves the value
    ''' handlers to the person's current settings.
    ''' </summary>
    Friend Property Person As Person
        Get
            Return _person
        End Get
        Set(value As Person)
            ' The old handlers are found and removed before _person changes, because
            ' PersonOptionalField and SiteSettings are computed from _person and would point at
            ' the new person's objects afterwards.
            Dim oldValue As PersonOptionalField = PersonOptionalField
            If oldValue IsNot Nothing Then RemoveHandler oldValue.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
            Dim oldSettings As PersonSettingsBySite = SiteSettings
            If oldSettings IsNot Nothing AndAlso oldSettings.SiteFields IsNot Nothing Then
                RemoveHandler oldSettings.SiteFields.CollectionChanged, AddressOf SiteFields_CollectionChanged
            End If

            _person = value

            ' The SiteFields collection is followed as well, because a stored value that is
            ' created or removed there cannot be seen by a PropertyChanged handler on the value
            ' itself.
            Dim newSettings As PersonSettingsBySite = SiteSettings
            If newSettings IsNot Nothing AndAlso newSettings.SiteFields IsNot Nothing Then
                AddHandler newSettings.SiteFields.CollectionChanged, AddressOf SiteFields_CollectionChanged
            End If
            Dim newValue As PersonOptionalField = PersonOptionalField
            If newValue IsNot Nothing Then AddHandler newValue.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged

            ' All three properties depend on _person and nothing else announces their change;
            ' PersonSiteViewModel assigns the same person again after enrolment changes, and that
            ' assignment re-binds to the current settings.
            _existingOptionalFieldValues = Valvivio.PersonOptionalField.GetExistingValues(_optionalField)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExistingValues"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OptionalFieldValue"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
        End Set
    End Property

    Public ReadOnly Property OptionalFieldName As String
        Get
            Return _optionalField.Name
        End Get
    End Property

    Public ReadOnly Property SiteName As String
        Get
            Return _site.Name
        End Get
    End Property

    ''' <summary>
    ''' True while the person is enrolled in the site, so there are settings to hold the value.
    ''' </summary>
    Public ReadOnly Property IsEnabled As Boolean
        Get
            ' Enrolment is read live from the person's EnrolledSites each time, so it is current
            ' whenever IsEnabled is raised.
            Return SiteSettings IsNot Nothing
        End Get
    End Property

    Public Property OptionalFieldValue As Object
        Get
            Dim optField As PersonOptionalField = PersonOptionalField
            ' Not enrolled, or no value ever written, both give Nothing.
            Return If(optField IsNot Nothing, optField.Value, Nothing)
        End Get
        Set(value As Object)
            Dim settings As PersonSettingsBySite = SiteSettings
            ' A write while the person is not enrolled is dropped without notice, in line with
            ' IsEnabled being False.
            If settings Is Nothing Then Return
            Dim optField As PersonOptionalField = settings.SiteFields.GetPersonOptionalField(_optionalField)
            If optField Is Nothing Then
                ' The stored value is created only on the first write.
                optField = settings.SiteFields.Create(_optionalField)
                ' A newly created value gets the handler here, because Person attached handlers
                ' only to a value that existed at that time.
                AddHandler optField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
            End If
            ' CStr stores the value as text, whatever type the binding passes in.
            optField.Value = CStr(value)
        End Set
    End Property

    Public ReadOnly Property ExistingValues As List(Of Object)
        Get
            Return _existingOptionalFieldValues
        End Get
    End Property

    Private ReadOnly Property SiteSettings As PersonSettingsBySite
        Get
            If _person Is Nothing OrElse _person.EnrolledSites Is Nothing Then Return Nothing
            ' Object.Equals lets a settings entry whose Site is Nothing be compared without
            ' throwing; if several entries match, the first one is used.
            Return _person.EnrolledSites.FirstOrDefault(Function(x) Object.Equals(x.Site, _site))
        End Get
    End Property

    Private ReadOnly Property PersonOptionalField As PersonOptionalField
        Get
            Dim settings As PersonSettingsBySite = SiteSettings
            If settings Is Nothing OrElse settings.SiteFields Is Nothing Then Return Nothing
            Return settings.SiteFields.GetPersonOptionalField(_optionalField)
        End Get
    End Property

    Private Sub PersonOptionalField_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Names arrive from both the field definition ("Name") and the stored value ("Value"); any
        ' other name is ignored.
        Select Case e.PropertyName
            Case "Name"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OptionalFieldName"))
            Case "Value"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OptionalFieldValue"))
        End Select
    End Sub

    Private Sub SiteFields_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        ' Any add, remove or reset in the settings' fields may create or drop this field's value,
        ' so OptionalFieldValue is raised without checking which item changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OptionalFieldValue"))
    End Sub

#Region "INotifyPropertyChanged Events"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region ' INotifyPropertyChanged Events
End Class
