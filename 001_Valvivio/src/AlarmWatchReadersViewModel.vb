' Builds one assignment view model for each reader on the site's ACU panels, and keeps that list
' in step with the site's Panels collection. Setting Site, or passing one to the constructor,
' rebuilds the list through ConfigureForSite and subscribes to Panels.CollectionChanged.
' PanelsCollectionChanged then adds or removes assignments for added or removed ACUs, or rebuilds
' everything on Reset. SelectAll is derived by comparing reader counts. Setting it pushes the
' value into every assignment, and each assignment writes into the shared AlarmWatch.Readers list.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Class AlarmWatchReadersViewModel
    Inherits ViewModelBase

    Private _site As Site
    Private _selectAll As Boolean
    Private _ReaderAssignments As ObservableCollection(Of AlarmWatchAssignmentViewModel)
    Private SitePropertyChangedEventArgs As New PropertyChangedEventArgs("Site")
    Private SelectAllPropertyChangedEventArgs As New PropertyChangedEventArgs("SelectAll")

    Public Property ReaderAssignments() As ObservableCollection(Of AlarmWatchAssignmentViewModel)
        Get
            Return _ReaderAssignments
        End Get
        Set(ByVal value As ObservableCollection(Of AlarmWatchAssignmentViewModel))
            _ReaderAssignments = value
        End Set
    End Property

    Public Property Site() As Site
        Get
            Return _site
        End Get
        Set(ByVal Value As Site)
            ' Detaches from the previous site first, so panel changes on that site no longer alter
            ' this list.
            If _site IsNot Nothing Then RemoveHandler _site.Panels.CollectionChanged, AddressOf PanelsCollectionChanged
            _site = Value
            AddHandler _site.Panels.CollectionChanged, AddressOf PanelsCollectionChanged
            ConfigureForSite(_site)
            RaisePropertyChangedEvent(Me, SitePropertyChangedEventArgs)
        End Set
    End Property

    Public Property SelectAll() As Boolean
        Get
            Return _selectAll
        End Get
        Set(ByVal value As Boolean)
            _selectAll = value
            ' Each assignment adds or removes its own reader in the site's list, so true adds
            ' every reader once and false removes them all.
            For Each assign As AlarmWatchAssignmentViewModel In ReaderAssignments
                assign.IsInAlarmWatch = value
            Next
        End Set
    End Property

    Public Sub New()
        ReaderAssignments = New ObservableCollection(Of AlarmWatchAssignmentViewModel)

        ' The sort is applied to the default view that WPF bindings use. The collection itself
        ' keeps insertion order.
        Dim sd As New SortDescription("Reader.Parent.Name", ListSortDirection.Ascending)

        System.Windows.Data.CollectionViewSource.GetDefaultView(ReaderAssignments).SortDescriptions.Add(sd)
    End Sub

    Public Sub New(ByVal site As Site)
        ' Runs the parameterless constructor first, so the collection and its sort exist before
        ' ConfigureForSite fills them.
        Me.New()
        _site = site
        AddHandler _site.Panels.CollectionChanged, AddressOf PanelsCollectionChanged
        ConfigureForSite(site)
    End Sub

    Private Sub ConfigureForSite(ByVal Site As Site)
        ' Written to the field, not the property, so resetting the flag does not touch any
        ' assignment.
        _selectAll = False
        'Get all readers associated with the site.
        ReaderAssignments.Clear()
        ' Only panels whose runtime type is exactly ACU are included here. The change handler uses
        ' TypeOf, which also accepts types derived from ACU.
        Dim readers = From p As Panel In Site.Panels
                      Where p.GetType Is GetType(ACU)
                      Let acu As ACU = CType(p, ACU)
                      From r As Reader In acu.Readers
                      Select r

        'Create an assignment ViewModel for each reader
        'So the UI can allow the reader to be assigned.
        For Each r In readers
            ReaderAssignments.Add(New AlarmWatchAssignmentViewModel(Site, r))
        Next
        
        if Site.AlarmWatch IsNot Nothing then  
            if Site.AlarmWatch.Readers IsNot Nothing then 
                ' Only counts are compared, not membership. For example, 3 ACU readers and 3
                ' readers in the list give true, while 0 and 0 give false.
                If Site.AlarmWatch.Readers.Count = ReaderAssignments.Count And  ReaderAssignments.Count>0 then
                    _selectAll=True
                End if 
            end if
        end if 
        
        RaisePropertyChangedEvent(Me, SitePropertyChangedEventArgs)
        RaisePropertyChangedEvent(Me, SelectAllPropertyChangedEventArgs)
    End Sub

    Private Sub PanelsCollectionChanged(ByVal sender As Object, ByVal e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        Dim i As Integer
        Select Case e.Action
            Case Collections.Specialized.NotifyCollectionChangedAction.Reset
                ConfigureForSite(Me.Site)
            Case Collections.Specialized.NotifyCollectionChangedAction.Add
                ' Readers of each newly added ACU are appended. Panels of other types are ignored.
                For i = 0 To e.NewItems.Count - 1
                    Dim p As Panel = e.NewItems.Item(i)
                    If TypeOf p Is ACU Then
                        For Each r As Reader In CType(p, ACU).Readers
                            ReaderAssignments.Add(New AlarmWatchAssignmentViewModel(Me.Site, r))
                        Next
                    End If
                Next
            Case Collections.Specialized.NotifyCollectionChangedAction.Remove
                For i = 0 To e.OldItems.Count - 1
                    Dim p As Panel = e.OldItems.Item(i)
                    If TypeOf p Is ACU Then
                        ' Matches assignments by reference to their reader's parent panel. ToList
                        ' takes a snapshot, so removing items does not disturb the enumeration.
                        For Each r As AlarmWatchAssignmentViewModel In (From rvm In ReaderAssignments.ToList
                                                                        Where rvm.Reader.Parent Is p).ToList()
                            ReaderAssignments.Remove(r)
                        Next
                    End If
                Next
        End Select

        ' Recomputed after every action, including ones not handled above. Unlike
        ' ConfigureForSite, this path can also clear the flag.
        If Site.AlarmWatch IsNot Nothing then  
            if Site.AlarmWatch.Readers IsNot Nothing then 
                    If Me.Site.AlarmWatch.Readers.Count = ReaderAssignments.Count And  ReaderAssignments.Count>0 then
                        _selectAll=True
                    Else
                        _selectAll=False
                    End if 
            end if
        end if 
        
        ' Only SelectAll is announced here, because the Site itself did not change.
        RaisePropertyChangedEvent(Me, SelectAllPropertyChangedEventArgs)
    End Sub

    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Dim isValid As Boolean = True

        Return isValid
    End Function

End Class
