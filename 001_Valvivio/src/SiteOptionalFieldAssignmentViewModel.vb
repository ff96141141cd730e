''' <summary>
''' Builds one OptionalFieldAssignmentViewModel per configured site optional field for the current
''' site, plus a SelectAll flag that reads or sets every child's IsInSite at once. Setting Site
''' rebuilds the child list from ApplicationSettings.SiteOptionalFields, moving the change handler
''' from the old children to the new ones. Each child's IsInSite change is relayed as a SelectAll
''' change, so a bound select-all checkbox stays in step with the individual ones.
''' </summary>
Class SiteOptionalFieldAssignmentViewModel
    Inherits ViewModelBase

#Region "Backing Fields"
    Private _site As Site
    Private _OptionalFieldAssignments As System.Collections.ObjectModel.ObservableCollection(Of OptionalFieldAssignmentViewModel)
#End Region 'Backing Fields
    Public Property OptionalFieldAssignments As System.Collections.ObjectModel.ObservableCollection(Of OptionalFieldAssignmentViewModel)
        Get
            Return _OptionalFieldAssignments
        End Get
        Set(value As System.Collections.ObjectModel.ObservableCollection(Of OptionalFieldAssignmentViewModel))
            _OptionalFieldAssignments = value
        End Set
    End Property
    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            _site = value
            ConfigureForSite(_site)
            RaisePropertyChangedEvent(Me, SitePropertyChangedEventArgs)
        End Set
    End Property
#Region "PropertyChangedEventArgs"
    Private SitePropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Site")
    Private SelectAllPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("SelectAll")
#End Region 'PropertyChangedEventArgs
    Public Property SelectAll As Boolean
        Get
            ' True only when the count of children in the site equals the configured field count:
            ' with three configured fields, three assigned reads True and two reads False. A
            ' missing configured list reads False.
            Return ApplicationSettings.SiteOptionalFields IsNot Nothing AndAlso ApplicationSettings.SiteOptionalFields.Count = (From optFieldAssignment In OptionalFieldAssignments Where optFieldAssignment.IsInSite).Count
        End Get
        Set(value As Boolean)
            For Each optFieldAssignment As OptionalFieldAssignmentViewModel In OptionalFieldAssignments
                ' Each child write raises IsInSite, which ChildPropertyChangedHandler relays as a
                ' SelectAll change per child before the final one below.
                optFieldAssignment.IsInSite = value
            Next
            RaisePropertyChangedEvent(Me, SelectAllPropertyChangedEventArgs)
        End Set
    End Property

    Public Sub New()
        OptionalFieldAssignments = New System.Collections.ObjectModel.ObservableCollection(Of OptionalFieldAssignmentViewModel)()
        Dim sortDescription As New System.ComponentModel.SortDescription("Name", System.ComponentModel.ListSortDirection.Ascending)
        ' Sorting is applied to the collection's default view, so every binding that uses that
        ' view shows the assignments ordered by Name.
        System.Windows.Data.CollectionViewSource.GetDefaultView(OptionalFieldAssignments).SortDescriptions.Add(sortDescription)
    End Sub
    Public Sub New(ByVal site As Site)
        Me.New()
        ' Sets the backing field directly and calls ConfigureForSite itself, bypassing the
        ' setter's extra Site notification.
        _site = site
        ConfigureForSite(site)
    End Sub


    Private Sub ConfigureForSite(ByVal Site As Site)
        Dim existingOptionalFieldAssignment As OptionalFieldAssignmentViewModel
        Dim OptionalFieldAssignment As OptionalFieldAssignmentViewModel
        ' Old children are unhooked before Clear so discarded view models no longer raise
        ' SelectAll on this one.
        For Each existingOptionalFieldAssignment In OptionalFieldAssignments
            RemoveHandler existingOptionalFieldAssignment.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next
        OptionalFieldAssignments.Clear()
        ' Without configured site fields the list stays empty and SelectAll reads False.
        If ApplicationSettings.SiteOptionalFields IsNot Nothing Then
            For Each optField As OptionalField In ApplicationSettings.SiteOptionalFields
                OptionalFieldAssignment = New OptionalFieldAssignmentViewModel(Site, optField)
                AddHandler OptionalFieldAssignment.PropertyChanged, AddressOf ChildPropertyChangedHandler
                OptionalFieldAssignments.Add(OptionalFieldAssignment)
            Next
        End If
        RaisePropertyChangedEvent(Me, SitePropertyChangedEventArgs)
        RaisePropertyChangedEvent(Me, SelectAllPropertyChangedEventArgs)
    End Sub

    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Dim valid As Boolean = True
        Return valid
    End Function

    Private Sub ChildPropertyChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsInSite" Then
            RaisePropertyChangedEvent(Me, SelectAllPropertyChangedEventArgs)
        End If
    End Sub
End Class
