Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Security
Imports System.Threading
Imports Valvivio.HelperClasses

''' <summary>
''' The credentials of a person. New credentials are linked to the person when he is saved;
''' removed ones are deleted then.
''' </summary>
Public Class CredentialList
    Inherits MTObservableCollection(Of Credential)
    Implements IDisposable

#Region "Events"
    Friend Event CredentialAddedToSiteEvent(ByVal credential As Credential, ByVal site As Site)
    Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
#End Region

#Region "Fields"
    Private _person As Person
    Private _addedCredentials As New List(Of Credential)
    Private _removedCredentials As New List(Of Credential)
    Private _deletionEntries As New List(Of SystemTransaction)
    Private _isLoading As Boolean
    Private disposedValue As Boolean
#End Region

#Region "Constructors"
    Protected Friend Sub New(ByVal person As Person)
        _person = person
        _isLoading = True
        If Not person.IsNew Then
            For Each loaded As Credential In DAL.JoinPersonCredentials.GetCredentials(person).ToList
                MyBase.InsertItem(Count, loaded)
                Watch(loaded)
            Next
        End If
        _isLoading = False
    End Sub
#End Region

#Region "Create and Remove"
    ''' <summary>
    ''' A new credential of the type for the person, enrolled in the person's sites when the user
    ''' prefers so, with a PIN when PINs are made automatically.
    ''' </summary>
    Public Function Create(ByVal type As Enums.CredentialType) As Credential
        CheckAddPermission()
        Dim result As New Credential(_person, type)
        Add(result)
        Return result
    End Function

    ''' <summary>
    ''' As Create, with the card number given (as a transaction shows it).
    ''' </summary>
    Public Function Create(ByVal type As Enums.CredentialType, ByVal cardNumber As String) As Credential
        CheckAddPermission()
        Dim result As New Credential(_person, type)
        If type <> Enums.CredentialType.PINOnly Then result.CardNumber = cardNumber
        Add(result)
        Return result
    End Function

    ''' <summary>
    ''' A new credential of another type with the activity, security level and site settings of
    ''' the credential.
    ''' </summary>
    Public Function AddClone(ByVal credential As Credential, ByVal type As Enums.CredentialType) As Credential
        CheckAddPermission()
        Dim result As Credential = credential.CloneAs(type)
        Add(result)
        Return result
    End Function

    Private Shared Sub CheckAddPermission()
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("Add-Credentials") Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
    End Sub

    ''' <summary>
    ''' Removes every credential of the person; each is deleted when the person is saved.
    ''' </summary>
    Public Sub RemoveAll()
        For Each item As Credential In Items.ToList
            Remove(item)
        Next
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Credential)
        If item Is Nothing OrElse Contains(item) Then Return
        If Not _isLoading Then
            If _removedCredentials.Contains(item) Then
                _removedCredentials.Remove(item)
                item.RejectChanges()
            ElseIf item.IsNew AndAlso Not _addedCredentials.Contains(item) Then
                _addedCredentials.Add(item)
            End If
        End If
        MyBase.InsertItem(index, item)
        Watch(item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As Credential = Items(index)
        If Not _isLoading Then
            If _addedCredentials.Contains(item) Then
                _addedCredentials.Remove(item)
                item.RejectChanges()
            Else
                item.Delete()
                _removedCredentials.Add(item)
            End If
        End If
        Unwatch(item)
        MyBase.RemoveItem(index)
    End Sub

    ''' <summary>
    ''' Clear lets go of the credentials (when the person is released) without deleting them.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        For Each item As Credential In Items
            Unwatch(item)
        Next
        MyBase.ClearItems()
    End Sub

    Private Sub Watch(ByVal item As Credential)
        AddHandler item.AddedToSiteEvent, AddressOf CredentialAddedToSite
        AddHandler item.ChildCollectionChanged, AddressOf CredentialChildCollectionChanged
        AddHandler item.ChildPropertyChanged, AddressOf CredentialChildPropertyChanged
        AddHandler item.PropertyChanged, AddressOf CredentialChildPropertyChanged
    End Sub

    Private Sub Unwatch(ByVal item As Credential)
        RemoveHandler item.AddedToSiteEvent, AddressOf CredentialAddedToSite
        RemoveHandler item.ChildCollectionChanged, AddressOf CredentialChildCollectionChanged
        RemoveHandler item.ChildPropertyChanged, AddressOf CredentialChildPropertyChanged
        RemoveHandler item.PropertyChanged, AddressOf CredentialChildPropertyChanged
    End Sub

    Private Sub CredentialAddedToSite(ByVal credential As Credential, ByVal site As Site)
        RaiseEvent CredentialAddedToSiteEvent(credential, site)
    End Sub

    Private Sub CredentialChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub

    Private Sub CredentialChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        RaiseEvent ChildPropertyChanged(sender, e)
    End Sub
#End Region

#Region "Lookups"
    ''' <summary>
    ''' True when another credential of this person, or any credential in the database, has the raw
    ''' hexadecimal number.
    ''' </summary>
    Public Function CredentialExists(ByVal excludeID As Guid, ByVal hexNumber As String) As Boolean
        If String.IsNullOrWhiteSpace(hexNumber) Then Return False
        If Items.Any(Function(c) c.ID <> excludeID AndAlso String.Equals(c.RawHexNumber, hexNumber, StringComparison.OrdinalIgnoreCase)) Then Return True
        Return DAL.Credential.CredentialExists(excludeID, hexNumber)
    End Function

    ''' <summary>
    ''' True when another credential of this person, or any credential in the database, has the
    ''' E-Plex hexadecimal number.
    ''' </summary>
    Public Function EPlexCredentialExists(ByVal excludeID As Guid, ByVal ePlexHexNumber As String) As Boolean
        If String.IsNullOrWhiteSpace(ePlexHexNumber) Then Return False
        If Items.Any(Function(c) c.ID <> excludeID AndAlso String.Equals(c.EPlexHexNumber, ePlexHexNumber, StringComparison.OrdinalIgnoreCase)) Then Return True
        Return DAL.Credential.CredentialExists(excludeID, ePlexHexNumber)
    End Function
#End Region

#Region "Save"
    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each item As Credential In Items
            item.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Writes the removed credentials (with the panels' deletions and a log entry each), then the
    ''' others; new ones are linked to the person. uploadCredential sends every credential to the
    ''' panels of its sites even when unchanged.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction, ByVal uploadCredential As Boolean)
        For Each entry As SystemTransaction In _deletionEntries
            entry.RejectChanges()
        Next
        _deletionEntries.Clear()

        For Each removed As Credential In _removedCredentials
            If Not _person.IsDeleted Then DAL.ServerPackage.CredentialPackages(removed, transaction, "D")
            Dim entry As New SystemTransaction(Enums.SystemTransactionType.CredentialDeleted, Utils.GetEnumResource(Enums.SystemTransactionType.CredentialDeleted), New List(Of Object)({removed, _person}), Nothing)
            entry.Save(transaction)
            _deletionEntries.Add(entry)
            removed.Save(transaction, False)
        Next

        For Each item As Credential In Items
            Dim isNew As Boolean = item.IsNew
            item.Save(transaction, uploadCredential)
            If isNew Then
                Dim link As DataRow = DAL.JoinPersonCredentials.Find(_person.ID, item.ID)
                If link Is Nothing Then link = DAL.JoinPersonCredentials.Create(_person.ID, item.ID)
                If link.RowState = DataRowState.Detached OrElse link.RowState = DataRowState.Added Then DAL.JoinPersonCredentials.Save(link, transaction)
            End If
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each entry As SystemTransaction In _deletionEntries
            entry.AcceptChanges()
            entry.Dispose()
        Next
        _deletionEntries.Clear()

        For Each removed As Credential In _removedCredentials
            ' The database took the link away with the credential (UpdateCredential).
            Dim link As DataRow = DAL.JoinPersonCredentials.Find(_person.ID, removed.ID)
            If link IsNot Nothing Then
                DAL.JoinPersonCredentials.Delete(link)
                DAL.JoinPersonCredentials.AcceptChanges(New DataRow() {link})
            End If
            removed.AcceptChanges()
            removed.Dispose()
        Next
        _removedCredentials.Clear()

        For Each item As Credential In Items
            Dim link As DataRow = DAL.JoinPersonCredentials.Find(_person.ID, item.ID)
            If link IsNot Nothing AndAlso link.RowState = DataRowState.Added Then DAL.JoinPersonCredentials.AcceptChanges(New DataRow() {link})
            item.AcceptChanges()
        Next
        _addedCredentials.Clear()
    End Sub

    ''' <summary>
    ''' Removed credentials come back, new ones leave, the others lose their changes.
    ''' </summary>
    Public Sub RejectChanges()
        For Each entry As SystemTransaction In _deletionEntries
            entry.RejectChanges()
        Next
        _deletionEntries.Clear()

        _isLoading = True
        For Each removed As Credential In _removedCredentials
            removed.RejectChanges()
            MyBase.InsertItem(Count, removed)
            Watch(removed)
        Next
        _removedCredentials.Clear()

        For Each added As Credential In _addedCredentials
            If Contains(added) Then
                Unwatch(added)
                MyBase.RemoveItem(IndexOf(added))
            End If
            Dim link As DataRow = DAL.JoinPersonCredentials.Find(_person.ID, added.ID)
            If link IsNot Nothing Then link.RejectChanges()
            added.RejectChanges()
            added.Dispose()
        Next
        _addedCredentials.Clear()

        For Each item As Credential In Items
            item.RejectChanges()
        Next
        _isLoading = False
    End Sub

    ''' <summary>
    ''' Reloads the person's credentials: gone ones leave, new ones join, the others take the
    ''' database's changes (keeping their own with keepChanges).
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        If _person.IsNew Then Return
        Dim previousVersions As Dictionary(Of Guid, Long) = Items.Where(Function(c) Not c.IsNew).ToDictionary(Function(c) c.ID, Function(c) c.OriginalRowVersion)
        Dim modifiedIDs As List(Of Guid) = Items.Where(Function(c) c.WasModified).Select(Function(c) c.ID).ToList

        DAL.JoinPersonCredentials.Populate(_person.ID)
        DAL.Credential.Populate(_person.ID, keepChanges, modifiedIDs)

        _isLoading = True
        Dim loaded As List(Of Credential) = DAL.JoinPersonCredentials.GetCredentials(_person).ToList
        Dim loadedIDs As New HashSet(Of Guid)(loaded.Select(Function(c) c.ID))

        For Each item As Credential In Items.ToList
            If item.IsNew Then Continue For
            If Not loadedIDs.Contains(item.ID) AndAlso Not modifiedIDs.Contains(item.ID) Then
                Unwatch(item)
                MyBase.RemoveItem(IndexOf(item))
                item.Dispose()
            Else
                item.Refresh(keepChanges, If(previousVersions.ContainsKey(item.ID), previousVersions(item.ID), 0L))
            End If
        Next

        Dim present As New HashSet(Of Guid)(Items.Select(Function(c) c.ID))
        For Each candidate As Credential In loaded
            If present.Contains(candidate.ID) OrElse _removedCredentials.Any(Function(r) r.ID = candidate.ID) Then
                candidate.Dispose()
            Else
                MyBase.InsertItem(Count, candidate)
                Watch(candidate)
            End If
        Next
        _isLoading = False
    End Sub

    ''' <summary>
    ''' After the user's working sites changed, each credential filters its site settings again.
    ''' </summary>
    Friend Sub RefreshSites()
        For Each item As Credential In Items
            item.RefreshSites()
        Next
    End Sub
#End Region

#Region "Bulk Operations"
    ''' <summary>
    ''' The sites of the credentials that the user cannot see, as text for a message; empty when he
    ''' sees them all.
    ''' </summary>
    Public Shared Function InSiteNotSeenByUser(ByVal credentialIDs As List(Of Guid)) As String
        Dim current As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If current Is Nothing OrElse credentialIDs Is Nothing OrElse credentialIDs.Count = 0 Then Return String.Empty
        Return DAL.Credential.InSiteNotSeenByUser(credentialIDs, current.ID)
    End Function

    ''' <summary>
    ''' The IDs (column ID, the table's key) of the credentials of the people the criteria find
    ''' that also meet the credential criteria (card number, PIN, activity).
    ''' </summary>
    Public Shared Function GetFilteredCredentialsTable(ByVal criteria As PersonSearchCriteria) As DataTable
        Return DAL.Credential.GetFilteredCredentials(criteria.GetFilteredPeopleTable(), criteria)
    End Function

    ''' <summary>
    ''' The people owning one of the credentials who have no credential with a PIN; E-Plex locks
    ''' need one.
    ''' </summary>
    Public Shared Function EPlexPeopleCredentialsNoPINs(ByVal credentialIDs As List(Of Guid)) As List(Of Guid)
        If credentialIDs Is Nothing OrElse credentialIDs.Count = 0 Then Return New List(Of Guid)
        Return DAL.Credential.PeopleWithoutPIN(credentialIDs)
    End Function

    ''' <summary>
    ''' Deletes the credentials in one transaction; the panels get the deletions credential by
    ''' credential, or one full upload per site with fullUpload.
    ''' </summary>
    Public Shared Function BulkDelete(ByVal credentialIDs As List(Of Guid), ByVal fullUpload As Boolean) As Boolean
        If Not Thread.CurrentPrincipal.IsInRole("Delete-Credentials") Then Throw New SecurityException(Utils.GetDataValidationResource("NoDeletePermission"))
        Return RunBulk(credentialIDs, fullUpload, True,
                       Sub(id, transaction) DAL.Credential.BulkDelete(id, CurrentPrincipalID, transaction),
                       Enums.SystemTransactionType.CredentialDeleted)
    End Function

    ''' <summary>
    ''' Sets IsActive on the credentials, or adds them to or removes them from groups of a site
    ''' (CredentialGroupsUpdateSetting).
    ''' </summary>
    Public Shared Function BulkUpdate(ByVal settings As CredentialBulkUpdateSettings) As Boolean
        If Not Thread.CurrentPrincipal.IsInRole("Edit-Credentials") Then Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        Dim removesAccess As Boolean = settings.UpdateSettings.Any(Function(s) TypeOf s Is CredentialGroupsUpdateSetting AndAlso Not DirectCast(s, CredentialGroupsUpdateSetting).AddGroup)
        Return RunBulk(settings.CredentialIDs, settings.FullUpload, removesAccess,
                       Sub(id, transaction)
                           For Each setting As CredentialUpdateSetting In settings.UpdateSettings
                               Dim groups As CredentialGroupsUpdateSetting = TryCast(setting, CredentialGroupsUpdateSetting)
                               If groups Is Nothing Then
                                   DAL.Credential.BulkUpdate(id, setting.PropertyToUpdate, setting.Value, CurrentPrincipalID, transaction)
                               Else
                                   DAL.Credential.BulkUpdateGroups(id, groups.Site.ID, groups.GroupIDs, groups.AddGroup, transaction)
                               End If
                           Next
                       End Sub,
                       Enums.SystemTransactionType.Updated)
    End Function

    Private Shared ReadOnly Property CurrentPrincipalID As Guid
        Get
            Dim current As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            Return If(current Is Nothing, Guid.Empty, current.ID)
        End Get
    End Property

    ''' <summary>
    ''' Runs change for each credential in one transaction with the panel packages ("D" before a
    ''' change that takes access away, "U" after any other) and one log entry per credential.
    ''' </summary>
    Private Shared Function RunBulk(ByVal credentialIDs As List(Of Guid), ByVal fullUpload As Boolean, ByVal removesAccess As Boolean,
                                    ByVal change As Action(Of Guid, DbTransaction), ByVal transactionType As Enums.SystemTransactionType) As Boolean
        If credentialIDs Is Nothing OrElse credentialIDs.Count = 0 Then Return True
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return False

        Dim logEntries As New List(Of SystemTransaction)
        Try
            Using connection As DbConnection = DAL.Common.GetNewConnection()
                If Not DAL.Common.OpenConnection(connection) Then Return False
                Using transaction As DbTransaction = connection.BeginTransaction()
                    Try
                        If removesAccess AndAlso Not fullUpload Then
                            For Each id As Guid In credentialIDs
                                DAL.Credential.QueuePackages(id, "D", transaction)
                            Next
                        End If

                        For Each id As Guid In credentialIDs
                            change(id, transaction)
                            Dim entry As New SystemTransaction(transactionType, Utils.GetEnumResource(transactionType), Nothing, Nothing, "", DAL.Credential.GetNumber(id, transaction))
                            entry.Save(transaction)
                            logEntries.Add(entry)
                        Next

                        If fullUpload Then
                            DAL.ServerPackage.CredentialBulkUpdateFullUpload(credentialIDs, transaction)
                        ElseIf Not removesAccess Then
                            For Each id As Guid In credentialIDs
                                DAL.Credential.QueuePackages(id, "U", transaction)
                            Next
                        End If

                        transaction.Commit()
                    Catch ex As Exception
                        transaction.Rollback()
                        For Each entry As SystemTransaction In logEntries
                            entry.RejectChanges()
                        Next
                        ErrorManagement.LogError(ex.ToString)
                        Return False
                    End Try
                End Using
            End Using
        Catch ex As SqlClient.SqlException
            ErrorManagement.LogError(ex.ToString)
            DAL.DbExtensions.DatabaseState.CanConnect = False
            Return False
        End Try

        For Each entry As SystemTransaction In logEntries
            entry.AcceptChanges()
            entry.Dispose()
        Next
        Return True
    End Function
#End Region

#Region "IDisposable Support"
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                For Each item As Credential In Items
                    item.Dispose()
                Next
                ClearItems()
                _addedCredentials.Clear()
                _removedCredentials.Clear()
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
