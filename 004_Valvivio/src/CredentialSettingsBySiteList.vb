Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' The settings of a credential at each of its sites. Taking the credential out of a site marks
''' the settings for deletion; they stay in the list until the save, and adding the site again
''' before then takes the mark off.
''' </summary>
Public Class CredentialSettingsBySiteList
    Inherits MTObservableCollection(Of CredentialSettingsBySite)
    Implements IDisposable

    Friend Event CredentialSettingsBySiteUnMarkedForDeletionEvent(ByVal sender As CredentialSettingsBySite)
    Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

    Private _credential As Credential
    Private disposedValue As Boolean

    Protected Friend Sub New(ByVal credential As Credential)
        _credential = credential
        If Not credential.IsNew Then
            For Each settings As CredentialSettingsBySite In DAL.JoinCredentialSettingsBySite.GetSiteSettings(credential).ToList
                MyBase.InsertItem(Count, settings)
                Watch(settings)
            Next
        End If
    End Sub

#Region "Create and Remove"
    ''' <summary>
    ''' The settings for the site: new ones, or the existing ones (with the deletion mark taken
    ''' off). Nothing for a site the user does not work with.
    ''' </summary>
    Public Function Create(ByVal site As Site) As CredentialSettingsBySite
        If site Is Nothing OrElse Not ValvivioPrincipal.EnrolledSitesFilter(site) Then Return Nothing

        Dim existing As CredentialSettingsBySite = Items.FirstOrDefault(Function(s) s.Equals(site))
        If existing IsNot Nothing Then
            If existing.MarkedForDeletion Then
                existing.MarkedForDeletion = False
                RaiseEvent CredentialSettingsBySiteUnMarkedForDeletionEvent(existing)
            End If
            Return existing
        End If

        Dim result As New CredentialSettingsBySite(site, _credential)
        Add(result)
        Return result
    End Function

    ''' <summary>
    ''' A copy of the settings for the target credential (see CredentialSettingsBySite.Clone).
    ''' </summary>
    Public Function Create(ByVal target As Credential, ByVal settings As CredentialSettingsBySite) As CredentialSettingsBySite
        If settings Is Nothing OrElse settings.Site Is Nothing Then Return Nothing
        If Items.Any(Function(s) s.Equals(settings.Site)) Then Return Nothing
        Dim result As CredentialSettingsBySite = settings.Clone(target)
        Add(result)
        Return result
    End Function

    ''' <summary>
    ''' Marks the settings for the site for deletion; new settings leave the list at once.
    ''' Returns the settings, or Nothing when the credential has none there.
    ''' </summary>
    Public Overloads Function Remove(ByVal site As Site) As CredentialSettingsBySite
        Dim settings As CredentialSettingsBySite = Items.FirstOrDefault(Function(s) s.Equals(site))
        If settings Is Nothing Then Return Nothing
        If settings.IsNew Then
            Remove(settings)
            settings.RejectChanges()
        Else
            settings.MarkedForDeletion = True
        End If
        Return settings
    End Function

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As CredentialSettingsBySite)
        If item Is Nothing OrElse Contains(item) Then Return
        MyBase.InsertItem(index, item)
        Watch(item)
        RaiseEvent ChildCollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, item, index))
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As CredentialSettingsBySite = Items(index)
        Unwatch(item)
        MyBase.RemoveItem(index)
        RaiseEvent ChildCollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, item, index))
    End Sub

    Private Sub Watch(ByVal item As CredentialSettingsBySite)
        AddHandler item.PropertyChanged, AddressOf SettingsPropertyChanged
        AddHandler item.ChildCollectionChanged, AddressOf SettingsCollectionChanged
    End Sub

    Private Sub Unwatch(ByVal item As CredentialSettingsBySite)
        RemoveHandler item.PropertyChanged, AddressOf SettingsPropertyChanged
        RemoveHandler item.ChildCollectionChanged, AddressOf SettingsCollectionChanged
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
        For Each item As CredentialSettingsBySite In Items
            item.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Writes the settings; those marked for deletion are deleted.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each item As CredentialSettingsBySite In Items
            If item.MarkedForDeletion Then item.Delete()
            item.Save(transaction)
        Next
    End Sub

    ''' <summary>
    ''' Settings deleted by the save leave the list.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each item As CredentialSettingsBySite In Items.ToList
            Dim deleted As Boolean = item.MarkedForDeletion
            item.AcceptChanges()
            If deleted Then
                Remove(item)
                item.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' New settings leave the list; marked ones lose the mark; the others their changes.
    ''' </summary>
    Public Sub RejectChanges()
        For Each item As CredentialSettingsBySite In Items.ToList
            If item.IsNew Then
                Remove(item)
                item.RejectChanges()
                item.Dispose()
            Else
                item.RejectChanges()
                If item.MarkedForDeletion Then item.MarkedForDeletion = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reloads the credential's settings: gone ones leave, new ones join, the others refresh.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        If _credential.IsNew Then Return
        Dim previousVersion As Long = DAL.JoinCredentialSettingsBySite.GetMaxRowVersion(_credential.ID)
        Dim loaded As List(Of CredentialSettingsBySite) = DAL.JoinCredentialSettingsBySite.GetSiteSettings(_credential).ToList

        For Each item As CredentialSettingsBySite In Items.ToList
            If item.IsNew Then Continue For
            Dim match As CredentialSettingsBySite = loaded.FirstOrDefault(Function(l) l.Equals(item))
            If match Is Nothing AndAlso Not (keepChanges AndAlso item.WasModified) Then
                Remove(item)
                item.Dispose()
            Else
                item.CheckForChanges(previousVersion)
                item.Refresh(keepChanges)
            End If
        Next
        For Each candidate As CredentialSettingsBySite In loaded
            If Items.Any(Function(i) i.Equals(candidate)) Then
                candidate.Dispose()
            Else
                Add(candidate)
            End If
        Next
    End Sub
#End Region

#Region "IDisposable Support"
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                For Each item As CredentialSettingsBySite In Items
                    Unwatch(item)
                    item.Dispose()
                Next
                MyBase.ClearItems()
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
