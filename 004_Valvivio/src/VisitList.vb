Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The visits of a person. A visit removed from the list is deleted when the person is saved.
''' </summary>
Public Class VisitList
    Inherits MTObservableCollection(Of Visit)
    Implements IDisposable

    ''' <summary>
    ''' ChildCollectionChanged carries both this list's own adds and removes and each visit's
    ''' forwarded child collection changes. ChildPropertyChanged forwards the visits' property
    ''' changes.
    ''' </summary>
    Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

    Private _person As Person
    ''' <summary>
    ''' Removed visits that were already saved sit here, marked deleted, until Save writes them and
    ''' AcceptChanges or RejectChanges empties the list.
    ''' </summary>
    Private _removedVisits As New List(Of Visit)
    ''' <summary>
    ''' While True, inserts and removals skip the permission checks, the removal bookkeeping and
    ''' ChildCollectionChanged. Loading, rejecting, refreshing and disposing therefore do not count
    ''' as user edits.
    ''' </summary>
    Private _isLoading As Boolean
    Private disposedValue As Boolean

    ''' <summary>
    ''' This is set only by the principal constructor, which leaves _person as Nothing, so LoadRows
    ''' reads the principal's visits.
    ''' </summary>
    Private _principal As ValvivioPrincipal

    Protected Friend Sub New(ByVal person As Person)
        _person = person
        Load()
    End Sub

    ''' <summary>
    ''' All the visits of the people the user works with (ValvivioPrincipal.Visits).
    ''' </summary>
    Protected Friend Sub New(ByVal principal As ValvivioPrincipal)
        _principal = principal
        Load()
    End Sub

    ''' <summary>
    ''' The principal takes precedence. A new person has no saved visits, so no query is made.
    ''' </summary>
    Private Function LoadRows() As IEnumerable(Of DataRow)
        If _principal IsNot Nothing Then Return DAL.Visit.GetVisits(_principal)
        If _person.IsNew Then Return Enumerable.Empty(Of DataRow)()
        Return DAL.Visit.GetVisits(_person.ID)
    End Function

    Private Sub Load()
        _isLoading = True
        For Each row As DataRow In LoadRows()
            Dim loaded As New Visit(row)
            ' MyBase.InsertItem bypasses the override, so loaded visits get no permission or
            ' duplicate check.
            MyBase.InsertItem(Count, loaded)
            Watch(loaded)
        Next
        _isLoading = False
    End Sub

    Private Sub Watch(ByVal item As Visit)
        AddHandler item.PropertyChanged, AddressOf VisitPropertyChanged
        AddHandler item.ChildCollectionChanged, AddressOf VisitCollectionChanged
    End Sub

    Private Sub Unwatch(ByVal item As Visit)
        RemoveHandler item.PropertyChanged, AddressOf VisitPropertyChanged
        RemoveHandler item.ChildCollectionChanged, AddressOf VisitCollectionChanged
    End Sub

#Region "Collection Changes"
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Visit)
        ' Either Add-Visits or Edit-Visits allows an insert; inserts made while loading are
        ' exempt.
        If Not _isLoading AndAlso Not (Threading.Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Edit-Visits")) Then
            Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
        ' Nothing, or a visit already in the list, is ignored without error, so a visit cannot
        ' appear twice.
        If item Is Nothing OrElse Contains(item) Then Return
        MyBase.InsertItem(index, item)
        Watch(item)
        If Not _isLoading Then RaiseEvent ChildCollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item))
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As Visit = Items(index)
        If Not _isLoading Then
            ' Removing needs Edit-Visits alone. A saved visit is marked deleted and kept for Save,
            ' while a new visit simply leaves the list with nothing to write.
            If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Visits") Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
            If Not item.IsNew Then
                item.Delete()
                _removedVisits.Add(item)
            End If
        End If
        ' The visit is unwatched before it is removed, so it stops forwarding events to this list.
        Unwatch(item)
        MyBase.RemoveItem(index)
        If Not _isLoading Then RaiseEvent ChildCollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, item, index))
    End Sub

    Private Sub VisitPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        RaiseEvent ChildPropertyChanged(sender, e)
    End Sub

    Private Sub VisitCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub
#End Region

#Region "Save"
    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each item As Visit In Items
            item.Validate(validationErrors)
        Next
        ' The result counts every error in the list, including any the caller passed in. A
        ' non-empty list passed in therefore yields False even when all visits are valid.
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Writes the removed visits, then the new and changed ones with their attendees.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        ' Deletions are written first, then new and changed visits. A visit whose only change is
        ' in its attendees is saved too.
        For Each removed As Visit In _removedVisits
            removed.Save(transaction)
        Next
        For Each item As Visit In Items
            If item.IsNew OrElse item.WasModified OrElse item.Attendees.WasModified Then item.Save(transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each removed As Visit In _removedVisits
            removed.AcceptChanges()
            ' Once accepted, removed visits are disposed and forgotten.
            removed.Dispose()
        Next
        _removedVisits.Clear()
        For Each item As Visit In Items
            item.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' Removed visits come back; new ones leave the list.
    ''' </summary>
    Public Sub RejectChanges()
        ' Removed visits come back at the end of the list, not at their old positions. After that,
        ' visits still new are unwatched, removed and disposed, and the others are rejected.
        _isLoading = True
        For Each removed As Visit In _removedVisits
            removed.RejectChanges()
            MyBase.InsertItem(Count, removed)
            Watch(removed)
        Next
        _removedVisits.Clear()
        For Each item As Visit In Items.ToList
            If item.IsNew Then
                Unwatch(item)
                MyBase.RemoveItem(IndexOf(item))
                item.Dispose()
            Else
                item.RejectChanges()
            End If
        Next
        _isLoading = False
    End Sub

    ''' <summary>
    ''' Reloads the person's visits: gone ones leave, new ones join, the others refresh.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        ' Without keepChanges, local edits are undone first. A new person has nothing to reload,
        ' while a principal list always reloads because _person is Nothing.
        If Not keepChanges Then RejectChanges()
        If _person IsNot Nothing AndAlso _person.IsNew Then Return
        _isLoading = True
        Dim rows As List(Of DataRow) = LoadRows().ToList
        ' Example: the list holds A, B and a new N, and the database holds B and C. A is removed
        ' and disposed, B and N refresh, and C is added at the end.
        Dim ids As New HashSet(Of Guid)(rows.Select(Function(r) CType(r("ID"), Guid)))
        For Each item As Visit In Items.ToList
            If Not item.IsNew AndAlso Not ids.Contains(item.ID) Then
                Unwatch(item)
                MyBase.RemoveItem(IndexOf(item))
                item.Dispose()
            Else
                item.Refresh(keepChanges)
            End If
        Next
        ' This set is taken after the removals, so rows already in the list are not loaded a
        ' second time.
        Dim present As New HashSet(Of Guid)(Items.Select(Function(v) v.ID))
        For Each row As DataRow In rows
            If Not present.Contains(CType(row("ID"), Guid)) Then
                Dim loaded As New Visit(row)
                MyBase.InsertItem(Count, loaded)
                Watch(loaded)
            End If
        Next
        _isLoading = False
    End Sub
#End Region

#Region "IDisposable Support"
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Each visit is unwatched and released. _isLoading stays True afterwards, so the
                ' disposed list checks no permissions and raises no events.
                For Each item As Visit In Items
                    Unwatch(item)
                    item.Release(True, False)
                Next
                _isLoading = True
                MyBase.ClearItems()
                _removedVisits.Clear()
            End If
        End If
        ' disposedValue is set even when disposing is False.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
