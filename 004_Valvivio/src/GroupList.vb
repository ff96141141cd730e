Imports System.Data.Common
Imports Valvivio.HelperClasses

''' <summary>
''' Groups in one of two roles, chosen by the constructor. A site's list holds all its groups,
''' which are made with the site and only edited. A credential's list holds the groups assigned to
''' a credential at one site: adding or removing a group adds or deletes the credential's link row
''' (CredentialSiteGroups), which Save writes.
''' </summary>
Public Class GroupList
    Inherits MTObservableCollection(Of Group)
    Implements IDisposable

#Region "Fields"

    Private _site As Site
    Private _credentialSettings As CredentialSettingsBySite

    ''' <summary>
    ''' The link rows of a credential's list added or deleted since the last accept, and the rows
    ''' written by Save, accepted or rejected once the transaction outcome is known.
    ''' </summary>
    Private _changedLinks As New List(Of DataRow)
    Private _savedRows As New List(Of DataRow)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' All the groups of the site.
    ''' </summary>
    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(DAL.JoinSiteGroups.GetSiteGroups(site))
        _site = site
    End Sub

    ''' <summary>
    ''' The groups assigned to a credential at the settings' site.
    ''' </summary>
    Protected Friend Sub New(ByVal credentialSettings As CredentialSettingsBySite)
        MyBase.New(DAL.JoinCredentialSiteGroups.GetCredentialSiteGroups(credentialSettings.Credential.ID, credentialSettings.Site))
        _site = credentialSettings.Site
        _credentialSettings = credentialSettings
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property WasModified() As Boolean
        Get
            If _credentialSettings IsNot Nothing Then Return _changedLinks.Count > 0
            Return Items.Any(Function(g) g.WasModified)
        End Get
    End Property

#End Region

#Region "Collection Changes"

    ''' <summary>
    ''' In a credential's list, adding a group links it to the credential; a group already in
    ''' the list is not added twice.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Group)
        If _credentialSettings IsNot Nothing Then
            If Items.Contains(item) Then Return
            Dim link As DataRow = DAL.JoinCredentialSiteGroups.Create(_credentialSettings.Credential.ID, _site.ID, item.ID)
            If link.RowState = DataRowState.Deleted Then link.RejectChanges()
            If Not _changedLinks.Contains(link) Then _changedLinks.Add(link)
        End If
        MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' In a credential's list, removing a group deletes its link.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        If _credentialSettings IsNot Nothing Then UnlinkGroup(Items(index))
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub ClearItems()
        If _credentialSettings IsNot Nothing Then
            For Each item As Group In Items
                UnlinkGroup(item)
            Next
        End If
        MyBase.ClearItems()
    End Sub

    Private Sub UnlinkGroup(ByVal item As Group)
        Dim link As DataRow = DAL.JoinCredentialSiteGroups.Find(_credentialSettings.Credential.ID, _site.ID, item.ID)
        If link Is Nothing Then Return
        ' A link added since the last accept leaves the table outright and is not saved.
        Dim wasAdded As Boolean = link.RowState = DataRowState.Added
        DAL.JoinCredentialSiteGroups.Delete(link)
        If wasAdded Then
            _changedLinks.Remove(link)
        ElseIf Not _changedLinks.Contains(link) Then
            _changedLinks.Add(link)
        End If
    End Sub

#End Region

#Region "Saving"

    ''' <summary>
    ''' Saves the site's groups in a transaction of their own, then accepts the changes. Throws
    ''' ValvivioDatabaseConnectionLostException when the database cannot be reached, and
    ''' ValvivioConcurrencyException when a group was changed elsewhere since it was loaded.
    ''' </summary>
    Public Sub Save()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Throw New ValvivioDatabaseConnectionLostException

        Using connection As DbConnection = DAL.Common.GetNewConnection()
            If Not DAL.Common.OpenConnection(connection) Then Throw New ValvivioDatabaseConnectionLostException
            Using transaction As DbTransaction = connection.BeginTransaction()
                Try
                    Save(transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using

        AcceptChanges()
    End Sub

    ''' <summary>
    ''' Makes the groups of a new site, numbered 1 to Site.MaxGroups and named after their
    ''' number ("Group 12"), inside the site's transaction.
    ''' </summary>
    Friend Shared Sub InsertNewGroupsForSite(ByVal site As Site, ByVal transaction As DbTransaction)
        Dim principal As ValvivioPrincipal = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        DAL.Group.CreateGroups(transaction, site.ID, principal.ID, Utils.GetResource("Group"), Site.MaxGroups)
    End Sub

    ''' <summary>
    ''' Writes the changed groups of a site, or the changed links of a credential, inside the
    ''' transaction. The changes stay pending until AcceptChanges.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _credentialSettings IsNot Nothing Then
            For Each link As DataRow In _changedLinks.ToArray()
                If link.RowState = DataRowState.Detached Then Continue For
                DAL.JoinCredentialSiteGroups.Save(link, transaction)
                If Not _savedRows.Contains(link) Then _savedRows.Add(link)
            Next
        Else
            For Each item As Group In Items
                If item.WasModified Then item.Save(transaction)
            Next
        End If
    End Sub

    Friend Sub AcceptChanges()
        If _credentialSettings IsNot Nothing Then
            DAL.Common.AcceptChanges(_savedRows.ToArray())
            _savedRows.Clear()
            _changedLinks.Clear()
        Else
            For Each item As Group In Items
                item.AcceptChanges()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Drops the pending changes: a site's groups return to their loaded values; a credential's
    ''' links are restored and the list reloaded from them.
    ''' </summary>
    Public Sub RejectChanges()
        If _credentialSettings IsNot Nothing Then
            For Each link As DataRow In _changedLinks
                DAL.Common.RejectChanges(link)
            Next
            _changedLinks.Clear()
            _savedRows.Clear()
            ReloadItems()
        Else
            For Each item As Group In Items
                item.RejectChanges()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Marks every group of a deleted site deleted; they leave the database with the site.
    ''' </summary>
    Friend Sub Delete()
        For Each item As Group In Items
            item.Delete()
        Next
    End Sub

    ''' <summary>
    ''' Called when the credential's settings were deleted elsewhere while being edited: the
    ''' link rows leave the table as detached copies, so the next save inserts them again.
    ''' </summary>
    Friend Sub CredModifiedDeleted()
        If _credentialSettings Is Nothing Then Return
        _changedLinks.Clear()
        For Each item As Group In Items
            Dim copy As DataRow = DAL.JoinCredentialSiteGroups.CredModifiedDeleted(_credentialSettings.Credential.ID, _site.ID, item.ID)
            If copy IsNot Nothing Then _changedLinks.Add(copy)
        Next
    End Sub

#End Region

#Region "IDisposable"

    ''' <summary>
    ''' Lets go of the groups of a site that is being disposed; the list is left empty.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each item As Group In Items
            item.Dispose()
        Next
        Items.Clear()
    End Sub

#End Region

#Region "Refresh and Validation"

    ''' <summary>
    ''' Reloads the groups or links from the database. With keepChanges, pending edits survive;
    ''' without, they are dropped first.
    ''' </summary>
    Public Sub Refresh(ByVal keepChanges As Boolean)
        If Not keepChanges Then RejectChanges()

        If _credentialSettings IsNot Nothing Then
            DAL.JoinCredentialSiteGroups.Populate(_credentialSettings.Credential.ID, _site.ID, keepChanges, WasModified)
            ReloadItems()
        Else
            Dim maxRowVersion As Long = DAL.Group.GetMaxRowVersion(_site.ID)
            DAL.Group.Populate(_site.ID, keepChanges, (From g As Group In Items Where g.WasModified Select g.ID).ToList())
            For Each item As Group In Items
                item.CheckForChanges(maxRowVersion)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Validates every group of the list; True when none has an error.
    ''' </summary>
    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim valid As Boolean = True
        For Each item As Group In Items
            valid = item.Validate(validationErrors) And valid
        Next
        Return valid
    End Function

    ''' <summary>
    ''' Puts the credential's linked groups back into the list without recording changes.
    ''' </summary>
    Private Sub ReloadItems()
        Dim groups As List(Of Group) = (From link As DataRow In DAL.Common.ds.Tables("CredentialSiteGroups").AsEnumerable()
                                        Where link.RowState <> DataRowState.Deleted AndAlso
                                              Object.Equals(link("Credential_ID"), _credentialSettings.Credential.ID) AndAlso
                                              Object.Equals(link("Site_ID"), _site.ID)
                                        Join g As Group In _site.Groups On link("Group_ID") Equals g.ID
                                        Select g).ToList()
        Items.Clear()
        For Each g As Group In groups
            Items.Add(g)
        Next
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

#End Region

End Class
