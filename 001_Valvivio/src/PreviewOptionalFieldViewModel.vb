' Presents one optional field of a person for preview and editing. The field is either global,
' kept in the person's CommonFields, or tied to a site, kept in the SiteFields of the matching
' enrolled site. A PreviewOptionalField names the field and its optional site. Assigning Person
' hooks the person's EnrolledSites, the matching field collection and the existing field value, so
' changes come back as Value and IsEnabled notifications. Value reads the matching
' PersonOptionalField and creates one on the first write. The two constructors built from person
' field view models also add the preview field to the current user's preferences.
Imports Telerik.Windows.Data
Imports System.ComponentModel

Public Class PreviewOptionalFieldViewModel
    Implements INotifyPropertyChanged

#Region " Private Variables "

    ''' <summary>
    ''' Set only through Person. The constructor that takes a PreviewOptionalField leaves it
    ''' Nothing, so Person must be assigned before Value, IsEnabled or the event handlers use it.
    ''' </summary>
    Private _person As Person
    ''' <summary>
    ''' A Site of Nothing means the value comes from CommonFields. Otherwise it comes from the
    ''' SiteFields of the enrolled site equal to Site.
    ''' </summary>
    Private _previewOptionalField As PreviewOptionalField

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Builds no person link and changes no preferences. It wraps an existing preview field.
    ''' </summary>
    Friend Sub New(ByVal previewOptionalField As PreviewOptionalField)
        _previewOptionalField = previewOptionalField
    End Sub

    Friend Sub New(personOptionalFieldVM As PersonOptionalFieldViewModel)
        _previewOptionalField = New PreviewOptionalField(personOptionalFieldVM.OptionalField)
        ' Assigning through the property, not the field, attaches the change handlers for this
        ' person.
        Person = personOptionalFieldVM.Person

        ' Only the two constructors built from a person field add the new preview field to the
        ' current user's preferences. DirectCast throws if the thread principal is not a
        ' ValvivioPrincipal.
        DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields.Add(_previewOptionalField)
    End Sub

    Friend Sub New(personSiteOptionalFieldVM As PersonSiteOptionalFieldViewModel)
        ' Passing the site makes every later lookup go through the person's enrolled site rather
        ' than CommonFields.
        _previewOptionalField = New PreviewOptionalField(personSiteOptionalFieldVM.OptionalField, personSiteOptionalFieldVM.Site)
        Person = personSiteOptionalFieldVM.Person

        DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields.Add(_previewOptionalField)
    End Sub

#End Region

#Region " Public/Friend Properties "

    Friend Property Person() As Person
        Get
            Return _person
        End Get
        Set(ByVal value As Person)
            'remove value changed event from old person
            If _person IsNot Nothing AndAlso Not Equals(value, _person) Then
                ' The unhooking mirrors the hooking below, branch for branch, so it detaches the
                ' same handlers. It runs only when a person was already set and the new one is not
                ' Equal to it.
                If _previewOptionalField.Site Is Nothing Then
                    If _person.CommonFields IsNot Nothing Then
                        RemoveHandler _person.CommonFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                    End If
                    Dim myPOF = _person.CommonFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                    If myPOF IsNot Nothing Then
                        RemoveHandler myPOF.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                    End If
                Else
                    ' If the old person was not enrolled at the site, no site-field handlers were
                    ' attached, so there is nothing to remove.
                    Dim enrolledSite = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_previewOptionalField.Site))
                    If enrolledSite IsNot Nothing Then
                        RemoveHandler enrolledSite.SiteFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                        Dim myPOF = enrolledSite.SiteFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                        If myPOF IsNot Nothing Then
                            RemoveHandler myPOF.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                        End If
                    End If
                End If

                ' EnrolledSites is hooked for every person whatever the field kind, so it is
                ' always unhooked here.
                RemoveHandler _person.EnrolledSites.CollectionChanged, AddressOf PersonEnrolledSites_CollectionChanged
            End If

            _person = value

            'add value changed event to new person
            AddHandler _person.EnrolledSites.CollectionChanged, AddressOf PersonEnrolledSites_CollectionChanged

            ' Global and site fields watch different collections. The handlers below let the view
            ' model hear both a new field value and the later creation of a missing one.
            If _previewOptionalField.Site Is Nothing Then
                If _person.CommonFields IsNot Nothing Then
                    AddHandler _person.CommonFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                    Dim myPOF = _person.CommonFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                    If myPOF IsNot Nothing Then
                        AddHandler myPOF.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                    End If
                End If
            Else
                If Person.EnrolledSites IsNot Nothing Then
                    ' If the person is not enrolled at the site yet, no site fields are hooked
                    ' now. PersonEnrolledSites_CollectionChanged hooks them once the site is
                    ' added.
                    Dim enrolledSite = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_previewOptionalField.Site))
                    If enrolledSite IsNot Nothing AndAlso enrolledSite.SiteFields IsNot Nothing Then
                        AddHandler enrolledSite.SiteFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                        Dim myPOF = enrolledSite.SiteFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                        If myPOF IsNot Nothing Then
                            AddHandler myPOF.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                        End If
                    End If
                End If
            End If

            ' Both are raised because the value and the availability both depend on the new
            ' person.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
        End Set
    End Property

    Friend ReadOnly Property OptionalField As OptionalField
        Get
            Return _previewOptionalField.OptionalField
        End Get
    End Property

    Public ReadOnly Property OptionalFieldName As String
        Get
            Return _previewOptionalField.OptionalField.Name
        End Get
    End Property

    Friend ReadOnly Property Site As Site
        Get
            Return _previewOptionalField.Site
        End Get
    End Property

    Public ReadOnly Property SiteName As String
        Get
            If _previewOptionalField.Site IsNot Nothing Then
                Return _previewOptionalField.Site.Name
            End If
            Return Nothing
        End Get
    End Property

    Public Property Value As String
        Get
            ' For example, a global field the person has no entry for reads as String.Empty. The
            ' same happens for a site field when the person is not enrolled at that site.
            If _previewOptionalField.Site Is Nothing Then
                Dim myPOF = _person.CommonFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                Return If(myPOF Is Nothing, String.Empty, myPOF.Value)
            Else
                Dim enrolledSite = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_previewOptionalField.Site))
                Dim myPOF = If(enrolledSite Is Nothing, Nothing, enrolledSite.SiteFields.GetPersonOptionalField(_previewOptionalField.OptionalField))
                Return If(myPOF Is Nothing, String.Empty, myPOF.Value)
            End If
        End Get
        Set(ByVal value As String)
            ' Stays Nothing, and the write is dropped, when the field belongs to a site the person
            ' is not enrolled at.
            Dim myPOF As PersonOptionalField = Nothing
            If _previewOptionalField.Site Is Nothing Then
                myPOF = _person.CommonFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                If myPOF Is Nothing Then
                    ' The first write creates the entry. Create adds it to the collection, so
                    ' PersonOptionalField_CollectionChanged hooks it before the Value assignment
                    ' below raises its change.
                    myPOF = _person.CommonFields.Create(_previewOptionalField.OptionalField)
                End If
            Else
                Dim enrolledSite = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_previewOptionalField.Site))
                If enrolledSite IsNot Nothing Then
                    myPOF = enrolledSite.SiteFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                    If myPOF Is Nothing Then
                        myPOF = enrolledSite.SiteFields.Create(_previewOptionalField.OptionalField)
                    End If
                End If
            End If

            If myPOF IsNot Nothing Then
                myPOF.Value = value
            End If
        End Set
    End Property

    Friend ReadOnly Property PreviewOptionalField As PreviewOptionalField
        Get
            Return _previewOptionalField
        End Get
    End Property

#End Region

#Region " Events "

    Private Sub PersonOptionalField_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Other property changes of the underlying field are ignored. Only its Value is forwarded
        ' as this view model's Value.
        If e.PropertyName = "Value" Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End If
    End Sub

    Private Sub PersonOptionalField_CollectionChanged(ByVal sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Add Then
            'when a new item is added to the collection, add a handler for its property change event
            Dim newPersonOptionalField = DirectCast(e.NewItems(0), PersonOptionalField)
            AddHandler newPersonOptionalField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
            ' Value is raised because the new entry now supplies the value that previously read as
            ' String.Empty.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        ElseIf e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Remove Then
            'when removed from the collection, be sure to remove property change event handler
            Dim oldPersonOptionalField = DirectCast(e.OldItems(0), PersonOptionalField)
            ' No Value notification is raised on removal.
            RemoveHandler oldPersonOptionalField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
        ElseIf e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Reset Then
            'when the FieldsBySite collection clears because FieldsAtDefaultSites checkbox was unchecked,
            'Value needs to be set to Nothing.  If FieldsAtDefaultSites checkbox was checked, the code in 
            'EnrolledSites_CollectionChanged will ALSO fire, causing two sets of the property change
            If Not _previewOptionalField.OptionalField.IsGlobal AndAlso Not IsEnabled Then
                ' Only non-global fields that have become unavailable announce a new value. Global
                ' fields are not affected by this reset.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
            End If
        End If
    End Sub

    Private Sub PersonEnrolledSites_CollectionChanged(ByVal sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' A site the person just enrolled in brings its own SiteFields collection, which Person
        ' could not hook earlier. This block attaches to it.
        If _person IsNot Nothing AndAlso _person.EnrolledSites IsNot Nothing AndAlso _previewOptionalField.Site IsNot Nothing Then
            Dim enrolledSite = _person.EnrolledSites.FirstOrDefault(Function(x) x.Equals(_previewOptionalField.Site))
            If enrolledSite IsNot Nothing AndAlso enrolledSite.SiteFields IsNot Nothing Then
                ' Removing before adding stops repeated enrollment events from stacking duplicate
                ' handlers, because removing a handler that is not attached has no effect.
                RemoveHandler enrolledSite.SiteFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                AddHandler enrolledSite.SiteFields.CollectionChanged, AddressOf PersonOptionalField_CollectionChanged
                Dim myPOF = enrolledSite.SiteFields.GetPersonOptionalField(_previewOptionalField.OptionalField)
                If myPOF IsNot Nothing Then
                    RemoveHandler myPOF.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                    AddHandler myPOF.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
                End If
            End If
        End If

        ' Enrollment changes can switch a site field's availability and value, for example when
        ' the last matching site is removed. A global field's availability never changes here.
        If Not _previewOptionalField.OptionalField.IsGlobal Then
            'when the last enrolled site is removed, IsEnabled becomes false
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End If
    End Sub

#End Region

#Region " ExistingValues Property "

    Public ReadOnly Property ExistingValues() As List(Of Object)
        Get
            If _previewOptionalField.Site Is Nothing Then
                ' Suggestions come from the shared PersonOptionalField.GetExistingValues, and site
                ' fields use the overload that also takes the site.
                Return PersonOptionalField.GetExistingValues(_previewOptionalField.OptionalField)
            Else
                Return PersonOptionalField.GetExistingValues(_previewOptionalField.OptionalField, _previewOptionalField.Site)
            End If
        End Get
    End Property

#End Region

#Region " IsEnabled Property "

    ''' <summary>
    ''' Global fields give True. A non-global field gives True only when it has a Site, the person
    ''' has settings for that site and the current principal's Sites contain it. A non-global field
    ''' without a Site gives False.
    ''' </summary>
    Public ReadOnly Property IsEnabled As Boolean
        Get
            Dim ret As Boolean = False
            'For site specific fields, the field's site needs to be in the current person's enrolledSites list
            'and in the user's sites list before the field is available
            If Not _previewOptionalField.OptionalField.IsGlobal And _previewOptionalField.Site IsNot Nothing Then
                ret = If(_person.HasSettingsForSite(_previewOptionalField.Site) AndAlso DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(_previewOptionalField.Site), True, False)
            ElseIf _previewOptionalField.OptionalField.IsGlobal Then 'Global fields are always available
                ret = True
            End If

            Return ret
        End Get
    End Property

#End Region

#Region " INotifyPropertyChanged "

    Public Event PropertyChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

End Class
