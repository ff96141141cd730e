Imports System.Collections.Specialized
Imports System.Data.Common
Imports System.Security
Imports System.Threading
Imports Valvivio.HelperClasses

''' <summary>
''' The people of one owner: a user's people (those enrolled in his working sites, and those in
''' no site), or the attendees of a visit. A user's list loads its people from the database; a
''' visit's list records which people attend and saves that with the visit.
''' </summary>
Public Class PersonList
    Inherits MTObservableCollection(Of Person)
    Implements IDisposable

#Region "Fields"
    Private _principal As ValvivioPrincipal
    Private _visit As Visit
    ''' <summary>
    ''' The attendees of a visit as last saved or loaded, to tell additions and removals apart.
    ''' </summary>
    Private _savedAttendeeIDs As New List(Of Guid)
    Private _isLoading As Boolean
    Private disposedValue As Boolean
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The people the user works with.
    ''' </summary>
    Protected Friend Sub New(ByVal principal As ValvivioPrincipal)
        _principal = principal
        Load()
        AddHandler DAL.Person.ModifiedPersonRemovedID, AddressOf PersonRemovedFromDatabase
    End Sub

    ''' <summary>
    ''' The attendees of the visit.
    ''' </summary>
    Protected Friend Sub New(ByVal visit As Visit)
        _visit = visit
        LoadAttendees()
    End Sub
#End Region

#Region "Loading"
    Private Sub Load()
        _isLoading = True
        For Each row As DataRow In DAL.Person.GetPeople(_principal)
            MyBase.InsertItem(Count, New Person(row))
        Next
        _isLoading = False
    End Sub

    ''' <summary>
    ''' The attendees are taken from the user's people where loaded, so that one person is one
    ''' object; the others are read on their own.
    ''' </summary>
    Private Sub LoadAttendees()
        _isLoading = True
        _savedAttendeeIDs = DAL.Visit.GetAttendeeIDs(_visit.ID)
        For Each personID As Guid In _savedAttendeeIDs
            Dim attendee As Person = FindPerson(personID)
            If attendee IsNot Nothing AndAlso Not Contains(attendee) Then MyBase.InsertItem(Count, attendee)
        Next
        _isLoading = False
    End Sub

    Private Shared Function FindPerson(ByVal personID As Guid) As Person
        Dim current As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If current IsNot Nothing AndAlso current.PeopleAreLoaded Then
            Dim loaded As Person = current.People.FirstOrDefault(Function(p) p.ID = personID)
            If loaded IsNot Nothing Then Return loaded
        End If
        Dim row As DataRow = DAL.Person.GetPersonRowFromDb(personID)
        If row Is Nothing OrElse CBool(row("Deleted")) Then Return Nothing
        Return New Person(personID)
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' A new person, added to the user's list; it leaves the list again if its changes are
    ''' rejected before it was saved.
    ''' </summary>
    Public Function Create() As Person
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not (Thread.CurrentPrincipal.IsInRole("Add-People") OrElse Thread.CurrentPrincipal.IsInRole("Add-Visitors")) Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
        Dim result As New Person()
        AddHandler result.NewItemWasRejected, AddressOf NewPersonRejected
        MyBase.InsertItem(Count, result)
        Return result
    End Function

    ''' <summary>
    ''' Deletes the person in the database at once and takes it off the list.
    ''' </summary>
    Public Sub Delete(ByVal person As Person)
        If Not Thread.CurrentPrincipal.IsInRole("Delete-People") Then Throw New SecurityException(Utils.GetDataValidationResource("NoDeletePermission"))
        If person Is Nothing Then Throw New ArgumentNullException("person")

        If person.IsNew Then
            MyBase.Remove(person)
            person.Dispose()
            Return
        End If

        ' The type is read while the row can still be read: the deletion's permission check
        ' needs it once the row is marked deleted.
        Dim personType As PersonType = person.Type
        person.Delete()
        person.SaveDeletedPerson()
        MyBase.Remove(person)
    End Sub

    ''' <summary>
    ''' Reloads the list: people gone from the database or from the user's sites leave it, new
    ''' ones join it, and the others announce their changes. Without keepChanges, pending edits
    ''' are dropped.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        If _visit IsNot Nothing Then
            RefreshAttendees(keepChanges)
            Return
        End If
        If Not DAL.Person.Populate(_principal, keepChanges) Then Return

        _isLoading = True
        Dim rows As IEnumerable(Of DataRow) = DAL.Person.GetPeople(_principal)
        Dim loadedIDs As New HashSet(Of Guid)(rows.Select(Function(r) CType(r("ID"), Guid)))

        For Each p As Person In Items.ToList
            If Not p.IsNew AndAlso Not loadedIDs.Contains(p.ID) Then
                MyBase.Remove(p)
                p.Dispose()
            Else
                p.Refresh(keepChanges)
            End If
        Next

        Dim present As New HashSet(Of Guid)(Items.Select(Function(p) p.ID))
        For Each row As DataRow In rows
            If Not present.Contains(CType(row("ID"), Guid)) Then MyBase.InsertItem(Count, New Person(row))
        Next
        _isLoading = False
    End Sub

    Private Sub RefreshAttendees(ByVal keepChanges As Boolean)
        If keepChanges AndAlso WasModified Then Return
        _isLoading = True
        MyBase.ClearItems()
        _isLoading = False
        LoadAttendees()
    End Sub

    ''' <summary>
    ''' After the user's working sites changed: reloads the people, then each person filters its
    ''' site and credential settings for the new sites.
    ''' </summary>
    Public Sub RefreshSites()
        Refresh(True)
        For Each p As Person In Items.ToList
            p.RefreshSites()
        Next
    End Sub

    ''' <summary>
    ''' The IDs (column ID, the table's key) of the people that the criteria find.
    ''' </summary>
    Public Function GetFilteredPeopleTable(ByVal criteria As PersonSearchCriteria) As DataTable
        Return criteria.GetFilteredPeopleTable()
    End Function

    ''' <summary>
    ''' The people of the list that the criteria find.
    ''' </summary>
    Public Function GetPeople(ByVal criteria As PersonSearchCriteria) As List(Of Person)
        Dim found As DataTable = criteria.GetFilteredPeopleTable()
        Return Items.Where(Function(p) found.Rows.Find(p.ID) IsNot Nothing).ToList
    End Function

    ''' <summary>
    ''' True when the attendees differ from the saved ones.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            If _visit Is Nothing Then Return Items.Any(Function(p) p.WasModified)
            Return Count <> _savedAttendeeIDs.Count OrElse Items.Any(Function(p) Not _savedAttendeeIDs.Contains(p.ID))
        End Get
    End Property

    ''' <summary>
    ''' Writes the attendees of the visit: people added join it, people removed leave it.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _visit Is Nothing Then Return
        Dim currentIDs As List(Of Guid) = Items.Select(Function(p) p.ID).ToList
        For Each added As Guid In currentIDs.Except(_savedAttendeeIDs)
            DAL.Visit.AddAttendee(_visit.ID, added, transaction)
        Next
        For Each removed As Guid In _savedAttendeeIDs.Except(currentIDs)
            DAL.Visit.RemoveAttendee(_visit.ID, removed, transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        If _visit Is Nothing Then Return
        _savedAttendeeIDs = Items.Select(Function(p) p.ID).ToList
    End Sub

    ''' <summary>
    ''' For a visit, the saved attendees come back.
    ''' </summary>
    Public Sub RejectChanges()
        If _visit Is Nothing Then
            For Each p As Person In Items.ToList
                p.RejectChanges()
            Next
            Return
        End If
        _isLoading = True
        MyBase.ClearItems()
        For Each personID As Guid In _savedAttendeeIDs
            Dim attendee As Person = FindPerson(personID)
            If attendee IsNot Nothing Then MyBase.InsertItem(Count, attendee)
        Next
        _isLoading = False
    End Sub

    Private Sub NewPersonRejected(ByVal sender As Object)
        Dim rejected As Person = TryCast(sender, Person)
        If rejected Is Nothing Then Return
        RemoveHandler rejected.NewItemWasRejected, AddressOf NewPersonRejected
        If Contains(rejected) Then MyBase.Remove(rejected)
    End Sub

    Private Sub PersonRemovedFromDatabase(ByVal personID As Guid)
        Dim removed As Person = Items.FirstOrDefault(Function(p) p.ID = personID)
        If removed IsNot Nothing AndAlso Not removed.WasModified Then
            MyBase.Remove(removed)
            removed.DeletedFromDatabase()
        End If
    End Sub

    ''' <summary>
    ''' A visit's attendees need the visit rights; the user's list takes new people through
    ''' Create only.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Person)
        If _visit IsNot Nothing AndAlso Not _isLoading Then
            If Not (Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse Thread.CurrentPrincipal.IsInRole("Edit-Visits")) Then
                Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
            End If
            If item Is Nothing OrElse Contains(item) Then Return
        End If
        MyBase.InsertItem(index, item)
    End Sub
#End Region

#Region "Bulk Operations"
    ''' <summary>
    ''' The sites of the people that the user cannot see, as text for a message; empty when he
    ''' sees them all.
    ''' </summary>
    Public Shared Function InSiteNotSeenByUser(ByVal peopleIDs As List(Of Guid)) As String
        Return DAL.JoinPersonSettingsBySite.InSiteNotSeenByUser(peopleIDs)
    End Function

    ''' <summary>
    ''' Deletes the people (with their credentials) in one transaction; the panels get the
    ''' deletions person by person, or one full upload per site with fullUpload.
    ''' </summary>
    Public Shared Function BulkDelete(ByVal peopleIDs As List(Of Guid), ByVal fullUpload As Boolean) As Boolean
        If Not Thread.CurrentPrincipal.IsInRole("Delete-People") Then Throw New SecurityException(Utils.GetDataValidationResource("NoDeletePermission"))
        Return RunBulk(peopleIDs, fullUpload, "D",
                       Sub(id, transaction) DAL.Person.BulkDelete(id, CurrentPrincipalID, transaction),
                       Enums.SystemTransactionType.Deleted, Nothing)
    End Function

    ''' <summary>
    ''' Sets the properties named by the settings (IsActive, Accessibility) on all the people.
    ''' </summary>
    Public Shared Function BulkUpdate(ByVal settings As PersonBulkUpdateSettings) As Boolean
        If Not Thread.CurrentPrincipal.IsInRole("Edit-People") Then Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        Return RunBulk(settings.PersonIDs, settings.FullUpload, "U",
                       Sub(id, transaction)
                           For Each setting As PersonUpdateSetting In settings.UpdateSettings
                               DAL.Person.BulkUpdate(id, setting.PropertyToUpdate, setting.Value, CurrentPrincipalID, transaction)
                           Next
                       End Sub,
                       Enums.SystemTransactionType.Updated, Nothing)
    End Function

    Public Shared Function BulkAddToSite(ByVal peopleIDs As List(Of Guid), ByVal site As Site, ByVal fullUpload As Boolean) As Boolean
        If Not Thread.CurrentPrincipal.IsInRole("Edit-People") Then Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        Return RunBulk(peopleIDs, fullUpload, "U",
                       Sub(id, transaction) DAL.Person.AddToSite(id, site.ID, transaction),
                       Enums.SystemTransactionType.Added, site)
    End Function

    ''' <summary>
    ''' Takes the people out of the site; their credentials leave the site too.
    ''' </summary>
    Public Shared Function BulkRemoveFromSite(ByVal peopleIDs As List(Of Guid), ByVal site As Site, ByVal fullUpload As Boolean) As Boolean
        If Not Thread.CurrentPrincipal.IsInRole("Edit-People") Then Throw New SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        Return RunBulk(peopleIDs, fullUpload, "D",
                       Sub(id, transaction) DAL.Person.RemoveFromSite(id, site.ID, transaction),
                       Enums.SystemTransactionType.Removed, site)
    End Function

    Private Shared ReadOnly Property CurrentPrincipalID As Guid
        Get
            Dim current As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            Return If(current Is Nothing, Guid.Empty, current.ID)
        End Get
    End Property

    ''' <summary>
    ''' Runs change for each person in one transaction with the panel packages (packageType per
    ''' person's credentials before a deletion, after anything else) and one log entry per person.
    ''' Returns False when the database cannot be reached or the change fails.
    ''' </summary>
    Private Shared Function RunBulk(ByVal peopleIDs As List(Of Guid), ByVal fullUpload As Boolean, ByVal packageType As String,
                                    ByVal change As Action(Of Guid, DbTransaction), ByVal transactionType As Enums.SystemTransactionType,
                                    ByVal site As Site) As Boolean
        If peopleIDs Is Nothing OrElse peopleIDs.Count = 0 Then Return True
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return False

        Dim logEntries As New List(Of SystemTransaction)
        Try
            Using connection As DbConnection = DAL.Common.GetNewConnection()
                If Not DAL.Common.OpenConnection(connection) Then Return False
                Using transaction As DbTransaction = connection.BeginTransaction()
                    Try
                        ' Packages for removed access are made while the credentials still
                        ' reach the sites.
                        If packageType = "D" AndAlso Not fullUpload Then
                            For Each id As Guid In peopleIDs
                                DAL.ServerPackage.UpdateAllPersonCredentialPackages(id, transaction, packageType)
                            Next
                        End If

                        For Each id As Guid In peopleIDs
                            change(id, transaction)
                            Dim entry As New SystemTransaction(transactionType, Utils.GetEnumResource(transactionType), Nothing, site, "", DAL.Person.GetName(id, transaction))
                            entry.Save(transaction)
                            logEntries.Add(entry)
                        Next

                        If fullUpload Then
                            DAL.ServerPackage.PersonBulkUpdateFullUpload(peopleIDs, transaction)
                        ElseIf packageType <> "D" Then
                            For Each id As Guid In peopleIDs
                                DAL.ServerPackage.UpdateAllPersonCredentialPackages(id, transaction, packageType)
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
                If _principal IsNot Nothing Then
                    RemoveHandler DAL.Person.ModifiedPersonRemovedID, AddressOf PersonRemovedFromDatabase
                    For Each p As Person In Items
                        p.Dispose()
                    Next
                End If
                MyBase.ClearItems()
                _principal = Nothing
                _visit = Nothing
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
