Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The sites a person is enrolled in, with his settings there. Enrolments removed leave the list
''' at once and are deleted when the person is saved.
''' </summary>
Public Class PersonSettingsBySiteList
    Inherits MTObservableCollection(Of PersonSettingsBySite)
    Implements IDisposable

    ''' <summary>
    ''' Forwards the collection changes of each enrolment's children; Watch and Unwatch keep the
    ''' subscription in step with membership.
    ''' </summary>
    Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

    Private _person As Person
    ''' <summary>
    ''' For a person outside the shared table, the table his enrolment rows are kept in.
    ''' </summary>
    Private _workingTable As DataTable
    ''' <summary>
    ''' Stored enrolments taken out of the list, already marked deleted; they wait for Save to write
    ''' the deletion and AcceptChanges to dispose them, unless Add or RejectChanges restores them.
    ''' </summary>
    Private _removedSettings As New List(Of PersonSettingsBySite)
    ''' <summary>
    ''' While True, RemoveItem detaches an enrolment without rolling it back or deleting it.
    ''' </summary>
    Private _isLoading As Boolean
    Private disposedValue As Boolean

    Protected Friend Sub New(ByVal person As Person)
        _person = person
        _isLoading = True
        If Not person.IsNew Then
            For Each settings As PersonSettingsBySite In DAL.JoinPersonSettingsBySite.GetSiteSettings(person).ToList
                ' The working table is taken from the first loaded enrolment whose directTable is
                ' set.
                If _workingTable Is Nothing AndAlso settings.directTable IsNot Nothing Then _workingTable = settings.directTable
                ' Inserts through the base class and watches explicitly, so the override's Nothing
                ' and duplicate check is not applied to loaded rows.
                MyBase.InsertItem(Count, settings)
                Watch(settings)
            Next
        End If
        ' Only when no loaded enrolment supplied a table and the person is outside the common
        ' table is a fresh copy taken; otherwise it can stay Nothing.
        If _workingTable Is Nothing AndAlso Not person.IsInCommonTable Then _workingTable = DAL.JoinPersonSettingsBySite.GetTableCopy()
        _isLoading = False
    End Sub

#Region "Enrolment"
    ''' <summary>
    ''' Enrolls the person in the site; an enrolment removed since the last save comes back.
    ''' Returns the settings for the site.
    ''' </summary>
    Public Overloads Function Add(ByVal site As Site) As PersonSettingsBySite
        Dim existing As PersonSettingsBySite = Items.FirstOrDefault(Function(s) s.Equals(site))
        If existing IsNot Nothing Then Return existing

        ' A removed enrolment for the site is revived: its deletion is rejected and it re-enters
        ' through Add, and so through InsertItem, which watches it again.
        Dim removed As PersonSettingsBySite = _removedSettings.FirstOrDefault(Function(s) s.Site IsNot Nothing AndAlso s.Site.Equals(site))
        If removed IsNot Nothing Then
            _removedSettings.Remove(removed)
            removed.RejectChanges()
            Add(removed)
            Return removed
        End If

        Dim result As New PersonSettingsBySite(_person, site, _workingTable)
        Add(result)
        Return result
    End Function

    ''' <summary>
    ''' Takes the person out of the site. Returns False when he was not enrolled there.
    ''' </summary>
    Public Overloads Function Remove(ByVal site As Site) As Boolean
        Dim settings As PersonSettingsBySite = Items.FirstOrDefault(Function(s) s.Equals(site))
        If settings Is Nothing Then Return False
        ' Goes through the collection's Remove, so RemoveItem chooses between rollback and
        ' deletion.
        Return Remove(settings)
    End Function

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As PersonSettingsBySite)
        ' Nothing and duplicates are ignored silently.
        If item Is Nothing OrElse Contains(item) Then Return
        MyBase.InsertItem(index, item)
        Watch(item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As PersonSettingsBySite = Items(index)
        Unwatch(item)
        ' Outside loading, an enrolment that was never saved is rolled back and forgotten, while a
        ' saved one is marked deleted and kept for Save.
        If Not _isLoading Then
            If item.IsNew Then
                item.RejectChanges()
            Else
                item.Delete()
                _removedSettings.Add(item)
            End If
        End If
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>
    ''' Watches three events: the enrolment's own property changes and the property and collection
    ''' changes of its children. Unwatch must remove the same three, or the list keeps forwarding
    ''' events from items it no longer holds.
    ''' </summary>
    Private Sub Watch(ByVal item As PersonSettingsBySite)
        AddHandler item.PropertyChanged, AddressOf SettingsPropertyChanged
        AddHandler item.ChildCollectionChanged, AddressOf SettingsCollectionChanged
        AddHandler item.ChildPropertyChanged, AddressOf SettingsPropertyChanged
    End Sub

    Private Sub Unwatch(ByVal item As PersonSettingsBySite)
        RemoveHandler item.PropertyChanged, AddressOf SettingsPropertyChanged
        RemoveHandler item.ChildCollectionChanged, AddressOf SettingsCollectionChanged
        RemoveHandler item.ChildPropertyChanged, AddressOf SettingsPropertyChanged
    End Sub

    Private Sub SettingsPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        RaiseEvent ChildPropertyChanged(sender, e)
    End Sub

    Private Sub SettingsCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub
#End Region

#Region "Save"
    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each item As PersonSettingsBySite In Items
            item.Validate(validationErrors)
        Next
        ' Errors already in the passed list also make this False.
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Deletes the removed enrolments, then writes the others.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        ' Deletions go first, then the remaining enrolments, in the caller's transaction.
        For Each removed As PersonSettingsBySite In _removedSettings
            removed.Save(transaction)
        Next
        For Each item As PersonSettingsBySite In Items
            item.Save(transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        ' After a successful save, removed enrolments are accepted, disposed and forgotten.
        For Each removed As PersonSettingsBySite In _removedSettings
            removed.AcceptChanges()
            removed.Dispose()
        Next
        _removedSettings.Clear()
        For Each item As PersonSettingsBySite In Items
            item.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' Removed enrolments come back, new ones leave, the others lose their changes.
    ''' </summary>
    Public Sub RejectChanges()
        ' Restored enrolments re-enter through InsertItem and are watched again.
        _isLoading = True
        For Each removed As PersonSettingsBySite In _removedSettings
            removed.RejectChanges()
            InsertItem(Count, removed)
        Next
        _removedSettings.Clear()
        For Each item As PersonSettingsBySite In Items.ToList
            If item.IsNew Then
                ' New enrolments are taken out through the base class and unwatched here, so
                ' RemoveItem's delete logic is bypassed, then rolled back and disposed.
                MyBase.RemoveItem(IndexOf(item))
                Unwatch(item)
                item.RejectChanges()
                item.Dispose()
            Else
                item.RejectChanges()
            End If
        Next
        _isLoading = False
    End Sub

    ''' <summary>
    ''' Reloads the enrolments: gone ones leave, new ones join, the others refresh.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        ' A new person has nothing stored, so Refresh does nothing, not even rejecting changes.
        If _person.IsNew Then Return
        If Not keepChanges Then RejectChanges()
        Dim previousVersion As Long = DAL.JoinPersonSettingsBySite.GetMaxRowVersion(_person.ID)
        Dim loaded As List(Of PersonSettingsBySite) = DAL.JoinPersonSettingsBySite.GetSiteSettings(_person).ToList

        _isLoading = True
        For Each item As PersonSettingsBySite In Items.ToList
            If item.IsNew Then Continue For
            ' A saved enrolment missing from the reload is dropped and disposed whatever
            ' keepChanges says; the others check their row version against previousVersion and
            ' refresh their own children.
            If Not loaded.Any(Function(l) l.Equals(item)) Then
                MyBase.RemoveItem(IndexOf(item))
                Unwatch(item)
                item.Dispose()
            Else
                item.CheckForChanges(previousVersion)
                item.Refresh(keepChanges)
            End If
        Next
        For Each candidate As PersonSettingsBySite In loaded
            ' Loaded enrolments already held or waiting for deletion are disposed, so a pending
            ' removal survives the refresh.
            If Items.Any(Function(i) i.Equals(candidate)) OrElse _removedSettings.Any(Function(r) r.Equals(candidate)) Then
                candidate.Dispose()
            Else
                InsertItem(Count, candidate)
            End If
        Next
        _isLoading = False
    End Sub
#End Region

#Region "IDisposable Support"
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Uses the base ClearItems, so enrolments are disposed without being deleted;
                ' disposedValue is set even when disposing is False.
                _isLoading = True
                For Each item As PersonSettingsBySite In Items
                    Unwatch(item)
                    item.Dispose()
                Next
                MyBase.ClearItems()
                _removedSettings.Clear()
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
