Imports Valvivio.Classes
Imports Valvivio.DAL
Imports Valvivio.Enums
''' <summary>
''' Holds principals owned either by a principal (the installation-wide list) or by a site,
''' depending on which Initialize overload the constructor calls. Only site-owned lists track
''' pending link changes: each tracked principal maps to the join row that Save will write or
''' delete.
''' </summary>
Public Class ValvivioPrincipalList
    Inherits HelperClasses.MTObservableCollection(Of ValvivioPrincipal)
    Implements IDisposable

#Region "Fields"
    Private _principal As ValvivioPrincipal
    Private _site As Site
#End Region

#Region "Methods"

    ''' <summary>
    ''' Sets up the installation-wide list. The DAL events are Shared, so they hold a reference to
    ''' this list until Dispose removes the handlers. Only this overload starts the refresh timer,
    ''' so site lists never refresh on their own.
    ''' </summary>
    Private Sub Initialize(ByVal parent As ValvivioPrincipal)
        _principal = parent
        AddHandler DAL.ValvivioPrincipals.NewPrincipalFound, AddressOf NewPrincipalFoundHandler
        AddHandler DAL.ValvivioPrincipals.PrincipalDeletedFromDatabase, AddressOf PrincipalDeletedFromDatabaseHandler

        'Enable the refresh timer
        RefreshTimer.Enabled = True

        'Add the current principal to the list
        Items.Add(Threading.Thread.CurrentPrincipal)
    End Sub

    ''' <summary>
    ''' Leaves both owners Nothing. On such a list, Add tracks nothing, WasModified returns False,
    ''' and Remove, Save, Create and Delete throw.
    ''' </summary>
    Protected Friend Sub New()
        MyBase.New()
    End Sub

    Protected Friend Sub New(ByVal collection As IEnumerable(Of ValvivioPrincipal), ByVal parent As ValvivioPrincipal)
        MyBase.New(collection)
        Initialize(parent)
    End Sub

    Protected Friend Sub New(ByVal list As List(Of ValvivioPrincipal), ByVal parent As ValvivioPrincipal)
        MyBase.New(list)
        Initialize(parent)
    End Sub

    ''' <summary>
    ''' For a list without a site, only the type, null, duplicate and self checks apply and nothing
    ''' is tracked.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As ValvivioPrincipal)
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New Security.SecurityException
        ElseIf item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a principal")
        ElseIf Me.Contains(item) Then
            Throw New ArgumentException("This principal already exists")
        ElseIf item.ID = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID Then
            Throw New InvalidOperationException("You cannot modify the current principal's site assignments.")
        ElseIf _site IsNot Nothing Then
            'Unauthorized, you must be a Edit-Users in order to see this information
            'Unless you are a Edit-SiteInformation and the site is new, in which case you are adding users in the same transaction, in which case you can see the existing users
            If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") AndAlso Not (Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso _site.IsNew) Then Throw New Security.SecurityException

            'User was already marked for deletion from this list
            If _removedPrincipals.ContainsKey(item) Then
                ' Rows already detached from their table, for example by AcceptChanges, are left
                ' as they are.
                If _removedPrincipals(item) IsNot Nothing AndAlso _removedPrincipals(item).RowState <> DataRowState.Detached Then
                    _removedPrincipals(item).RejectChanges()
                End If
                _removedPrincipals.Remove(item)
            ElseIf Not _addedPrincipals.ContainsKey(item) Then '   The user wasn't marked for addition, create new link row, mark it as added 
                'Mark the principal as new. This is important so that the principal isn't removed from the site when the principal list is refreshed
                _addedPrincipals.Add(item, JoinValvivioPrincipalSites.Create(item.ID, _site.ID))
            End If
        End If
        MyBase.Add(item)
    End Sub

    Public ReadOnly Property WasModified As Boolean
        Get
            If _site IsNot Nothing Then
                If _addedPrincipals.Count > 0 Or _removedPrincipals.Count > 0 Then Return True
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Holds the principals that were added
    ''' </summary>
    ''' <remarks></remarks>
    Private _addedPrincipals As Dictionary(Of ValvivioPrincipal, DataRow)

    ''' <summary>
    ''' Holds the principals that were removed
    ''' </summary>
    ''' <remarks></remarks>
    Private _removedPrincipals As Dictionary(Of ValvivioPrincipal, DataRow)

    ''' <summary>
    ''' Sets up a site-owned list. The audit lists are created only here, so Save, AcceptChanges and
    ''' RejectChanges must check _site before touching them. For a new site, every principal passed
    ''' in gets a link row so the first Save writes them all. A principal that appears twice in the
    ''' collection makes Dictionary.Add throw ArgumentException.
    ''' </summary>
    Private Sub Initialize(ByVal parent As Site)
        If parent Is Nothing Then Throw New ArgumentException("You must provide a site")
        _site = parent
        _addedPrincipals = New Dictionary(Of ValvivioPrincipal, DataRow)
        _removedPrincipals = New Dictionary(Of ValvivioPrincipal, DataRow)

        'If the parent site is new, track all the principals (to save all correctly when saved)
        If _site.IsNew Then
            For Each principal As ValvivioPrincipal In Items
                _addedPrincipals.Add(principal, JoinValvivioPrincipalSites.Create(principal.ID, _site.ID))
            Next
        End If

        AddHandler JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf SiteAddedToUserHandler
        AddHandler JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf SiteRemovedFromUserHandler

        addedSystemTransactions = New List(Of SystemTransaction)
        removedSystemTransactions = New List(Of SystemTransaction)
    End Sub

    Protected Friend Sub New(ByVal collection As IEnumerable(Of ValvivioPrincipal), ByVal parent As Site)
        MyBase.New(collection)
        Initialize(parent)
    End Sub

    ''' <summary>
    ''' Removing a principal pending addition discards its link row and its own site-assignment
    ''' changes, so Save writes nothing for it.
    ''' </summary>
    Public Overloads Sub Remove(ByVal item As ValvivioPrincipal)

        'Unauthorized, you must be a Edit-Users in order to see this information
        'Unless you are a Edit-SiteInformation and the site is new, in which case you are adding users in the same transaction, in which case you can see the existing users
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New Security.SecurityException
        ElseIf _site Is Nothing Then
            Throw New InvalidOperationException("You cannot remove principals from this list of principals: the owner is not a site. Please use the delete method to delete the principal")
        ElseIf Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") AndAlso Not (Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso _site.IsNew) Then
            Throw New Security.SecurityException
        ElseIf item IsNot Nothing AndAlso item.ID = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID Then
            Throw New InvalidOperationException("You cannot modify the current principal's site assignments.")
        ElseIf _site IsNot Nothing Then 'Only remove principals if this is not the top-level list
            If item Is Nothing Then
                Throw New ArgumentNullException(Nothing, "Please provide a principal")
            ElseIf Not Me.Contains(item) Then
                Throw New InvalidOperationException("This principal does not exist in the list")
            End If

            'User was previously marked for addition to the list
            If _addedPrincipals.ContainsKey(item) Then
                If _addedPrincipals(item) IsNot Nothing AndAlso _addedPrincipals(item).RowState <> DataRowState.Detached Then
                    _addedPrincipals(item).RejectChanges()
                End If
                _addedPrincipals.Remove(item)
                'Reject the changes of the principal's collections
                item.RejectSiteAssignmentsChanges()
            ElseIf Not (_removedPrincipals.ContainsKey(item)) Then 'The user wasn't marked for deletion
                'Mark it for deletion
                Dim link As DataRow = JoinValvivioPrincipalSites.Find(item.ID, _site.ID)
                ' A principal with no stored link leaves the list untracked, so Save writes
                ' nothing for it.
                If link IsNot Nothing Then  'If the link doesn't exist, don't delete it
                    _removedPrincipals.Add(item, JoinValvivioPrincipalSites.Find(item.ID, _site.ID))
                End If
            End If
        End If
        MyBase.Remove(item)
    End Sub

    ''' <summary>
    ''' Holds the change transactions that were not committed
    ''' </summary>
    ''' <remarks></remarks>
    Private addedSystemTransactions As List(Of SystemTransaction)

    ''' <summary>
    ''' Holds the removal transactions that were not committed
    ''' </summary>
    ''' <remarks></remarks>
    Private removedSystemTransactions As List(Of SystemTransaction)

    ''' <summary>
    ''' Writes pending links inside the caller's transaction but does not reset tracking. Call
    ''' AcceptChanges after commit or RejectChanges after rollback. Audit entries left by an earlier
    ''' Save are disposed first, so a repeated Save does not keep stale ones.
    ''' </summary>
    Protected Friend Sub Save(ByVal transaction As Data.Common.DbTransaction)
        'Validate the principal
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New Security.SecurityException
        ElseIf _site Is Nothing Then
            Throw New InvalidOperationException("You cannot save this list of principals: the owner is not a site")
        ElseIf Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso Not _site.IsNew Then
            ' Stricter than Add and Remove: saving needs Edit-SiteInformation unless the site is
            ' new.
            Throw New Security.SecurityException
        End If

        'Remove old added transactions
        If addedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In addedSystemTransactions
                t.Dispose()
            Next
            addedSystemTransactions.Clear()
        End If

        'Remove old removed transactions
        If removedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In removedSystemTransactions
                t.Dispose()
            Next
            removedSystemTransactions.Clear()
        End If

        'For added principals, save the link and create transactions
        If _addedPrincipals.Count > 0 Then
            Dim changes As New Text.StringBuilder
            Dim format As String = "User ({0} {1}) added to site {2} "

            ' ToList takes a snapshot because entries are removed inside the loop; enumerating
            ' Keys directly would throw InvalidOperationException.
            For Each added As ValvivioPrincipal In _addedPrincipals.Keys.ToList
                Dim row As DataRow = _addedPrincipals(added)
                'Add principal transaction
                If row IsNot Nothing AndAlso row.RowState <> DataRowState.Modified Then
                    'Save the change
                    changes.Clear()
                    JoinValvivioPrincipalSites.Save(_addedPrincipals(added), transaction)

                    ' For given name "A", surname "B" and site "S" this gives "User (A B) added to
                    ' site S " (with a trailing space).
                    changes.Append(String.Format(format, added.GivenName, added.Surname, _site.Name))

                    Dim principals As New List(Of Object)
                    principals.Add(added)
                    principals.Add(_site)

                    Dim change As SystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, principals, Nothing, _site, changes.ToString(), String.Empty)
                    change.Save(transaction)
                    'Add change to the list of added transactions
                    addedSystemTransactions.Add(change)
                Else
                    ' Entries with no row or a Modified row are dropped from tracking without
                    ' being saved. After Save, every remaining added entry has a row.
                    If row IsNot Nothing AndAlso row.RowState <> DataRowState.Detached Then row.RejectChanges()
                    _addedPrincipals.Remove(added)
                End If
            Next
        End If

        'For deleted principals, delete the link and create a transaction
        If _removedPrincipals.Count > 0 Then
            Dim updatedPrincipals As New List(Of Guid)
            Dim changes As New Text.StringBuilder
            Dim format As String = "User ({0} {1}) removed from site {2} "

            ' Entries with no row or a Detached row are dropped. The rest are deleted in the
            ' table, saved, and their IDs collected for the last-update call.
            For Each removed As ValvivioPrincipal In _removedPrincipals.Keys.ToList
                Dim row As DataRow = _removedPrincipals(removed)
                'Add principal transaction
                If row IsNot Nothing AndAlso row.RowState <> DataRowState.Detached Then
                    'Delete the row
                    changes.Clear()
                    row.Delete()
                    JoinValvivioPrincipalSites.Save(row, transaction)
                    updatedPrincipals.Add(removed.ID)
                    changes.Append(String.Format(format, removed.GivenName, removed.Surname, _site.Name))

                    Dim principals As New List(Of Object)
                    principals.Add(removed)
                    principals.Add(_site)

                    Dim change As SystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, principals, Nothing, _site, changes.ToString(), String.Empty)
                    change.Save(transaction)
                    'Add change to the list of removed transactions
                    removedSystemTransactions.Add(change)
                Else
                    _removedPrincipals.Remove(removed)
                End If
            Next

            'Update the principal's last update info
            JoinValvivioPrincipalSites.UpdatePrincipalLastUpdateInfo(updatedPrincipals, transaction)
        End If

    End Sub

    ''' <summary>
    ''' Expects Save to have run. Save has already dropped entries without a row, so the rows here
    ''' are not Nothing.
    ''' </summary>
    Protected Friend Sub AcceptChanges()
        'Only site lists track changes
        If _site Is Nothing Then
            Throw New InvalidOperationException("You cannot accept changes to this list of principals: the owner is a site")
        End If

        'Remove old added transactions
        If addedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In addedSystemTransactions
                t.Dispose()
            Next
            addedSystemTransactions.Clear()
        End If

        'Remove old removed transactions
        If removedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In removedSystemTransactions
                t.Dispose()
            Next
            removedSystemTransactions.Clear()
        End If

        'For added principals, accept the link and detach it from its table
        For Each added As ValvivioPrincipal In _addedPrincipals.Keys
            Dim row As DataRow = _addedPrincipals(added)
            ' Accepting first makes the row Unchanged; removing it afterwards detaches it, so the
            ' list no longer holds a reference to a table row.
            row.AcceptChanges()
            row.Table.Rows.Remove(row)
        Next

        For Each removed As ValvivioPrincipal In _removedPrincipals.Keys.ToList
            Dim row As DataRow = _removedPrincipals(removed)
            'If the principal's sites are loaded, refresh them
            If removed.EnrolledSitesAreLoaded Then
                row.RejectChanges()
                removed.EnrolledSites.Refresh(False)
            Else 'Otherwise accept the deletion
                row.AcceptChanges()
            End If
        Next

        'Reset changes collection
        _addedPrincipals.Clear()
        _removedPrincipals.Clear()
    End Sub

    ''' <summary>
    ''' Restores membership through Items, which raises no collection-changed notifications. Pending
    ''' additions leave the list and pending removals return to it.
    ''' </summary>
    Protected Friend Sub RejectChanges()
        'Only site lists track changes
        If _site Is Nothing Then
            Throw New InvalidOperationException("You cannot reject changes to this list of principals: the owner is a site")
        End If


        'Replace all changed principals
        For Each p As ValvivioPrincipal In _addedPrincipals.Keys
            If _addedPrincipals(p) IsNot Nothing AndAlso _addedPrincipals(p).RowState <> DataRowState.Detached Then _addedPrincipals(p).RejectChanges()
            If Me.Contains(p) Then Me.Items.Remove(p)
        Next

        For Each p As ValvivioPrincipal In _removedPrincipals.Keys
            If _removedPrincipals(p) IsNot Nothing AndAlso _removedPrincipals(p).RowState <> DataRowState.Detached Then _removedPrincipals(p).RejectChanges()
            If Not Me.Contains(p) Then Me.Items.Add(p)
        Next

        'Reset changes collection
        _addedPrincipals.Clear()
        _removedPrincipals.Clear()

        'Remove old added transactions
        If addedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In addedSystemTransactions
                t.Dispose()
            Next
            addedSystemTransactions.Clear()
        End If

        'Remove old removed transactions
        If removedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In removedSystemTransactions
                t.Dispose()
            Next
            removedSystemTransactions.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Raised for every site, so it filters on this site's ID. A link added elsewhere overrides any
    ''' local pending add or remove. The principal is resolved from the current user's Principals
    ''' list, so principals not loaded there are ignored. MyBase.Add skips the checks and tracking
    ''' in Add.
    ''' </summary>
    Private Sub SiteAddedToUserHandler(ByVal joinRow As DataRow, ByVal siteRow As DataRow)
        If _site IsNot Nothing AndAlso _site.ID = joinRow.Item("Site_ID") Then
            Dim principalID As Object = joinRow.Item("ValvivioPrincipal_ID")
            Dim mePrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If mePrincipal IsNot Nothing Then

                Dim principal As ValvivioPrincipal = mePrincipal.Principals.FirstOrDefault(Function(p) p.ID = principalID)
                If principal IsNot Nothing Then
                    'If the principal was previously scheduled for addition... 
                    If _addedPrincipals.ContainsKey(principal) Then
                        'Cancel the addition
                        If _addedPrincipals(principal) IsNot Nothing AndAlso _addedPrincipals(principal).RowState <> DataRowState.Detached Then _addedPrincipals(principal).RejectChanges()
                        _addedPrincipals.Remove(principal)
                    End If

                    'If the principal was previously scheduled for deletion... 
                    If _removedPrincipals.ContainsKey(principal) Then
                        'Cancel the deletion
                        If _removedPrincipals(principal) IsNot Nothing AndAlso _removedPrincipals(principal).RowState <> DataRowState.Detached Then _removedPrincipals(principal).RejectChanges()
                        _removedPrincipals.Remove(principal)
                    End If

                    If Not Me.Contains(principal) Then MyBase.Add(principal)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as SiteAddedToUserHandler: the external removal cancels any local pending
    ''' change, then the principal leaves the list.
    ''' </summary>
    Private Sub SiteRemovedFromUserHandler(ByVal row As DataRow)
        If _site IsNot Nothing Then
            ' The current values of a Deleted row cannot be read; reading them throws
            ' DeletedRowInaccessibleException. For Deleted or Modified rows the Original version
            ' is read instead, which gives the site and principal the link held before the change.
            Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)

            If _site.ID = row.Item("Site_ID", version) Then
                Dim principalID As Object = row.Item("ValvivioPrincipal_ID", version)
                Dim mePrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
                If mePrincipal IsNot Nothing Then
                    Dim principal As ValvivioPrincipal = mePrincipal.Principals.FirstOrDefault(Function(p) p.ID = principalID)
                    If principal IsNot Nothing Then
                        'If the principal was previously scheduled for addition... 
                        If _addedPrincipals.ContainsKey(principal) Then
                            'Cancel the addition
                            If _addedPrincipals(principal) IsNot Nothing AndAlso _addedPrincipals(principal).RowState <> DataRowState.Detached Then _addedPrincipals(principal).RejectChanges()
                            _addedPrincipals.Remove(principal)
                        End If

                        'If the principal was previously scheduled for deletion... 
                        If _removedPrincipals.ContainsKey(principal) Then
                            'Cancel the deletion
                            If _removedPrincipals(principal) IsNot Nothing AndAlso _removedPrincipals(principal).RowState <> DataRowState.Detached Then _removedPrincipals(principal).RejectChanges()
                            _removedPrincipals.Remove(principal)
                        End If

                        If Me.Contains(principal) Then MyBase.Remove(principal)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Creates a new principal
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shadows Function Create() As ValvivioPrincipal
        If _principal Is Nothing Then
            Throw New InvalidOperationException("You cannot create a principal using a site's principal list")
        ElseIf Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        ElseIf Not ((Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) AndAlso Threading.Thread.CurrentPrincipal.IsInRole("Add-Users")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        'Create new principal
        Dim p As ValvivioPrincipal = ValvivioPrincipal.Create()
        ' While the new principal is unsaved, a rejection removes it from the list and disposes
        ' it. Either outcome detaches both handlers.
        AddHandler p.NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
        AddHandler p.NewItemWasRejected, AddressOf NewItemWasRejectedHandler
        'Add principal to collection
        MyBase.Add(p)
        'Return new principal
        Return p
    End Function

    ''' <summary>
    ''' Adds a clone of p rather than p itself, with the same permission rules as Create().
    ''' </summary>
    Public Shadows Function Create(ByVal p As ValvivioPrincipal) As Object
        If _principal Is Nothing Then
            Throw New InvalidOperationException("You cannot create a principal using a site's principal list")
        ElseIf Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        ElseIf Not ((Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) AndAlso Threading.Thread.CurrentPrincipal.IsInRole("Add-Users")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        'Create new principal
        Dim newPrincipal As ValvivioPrincipal = p.Clone()
        AddHandler newPrincipal.NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
        AddHandler newPrincipal.NewItemWasRejected, AddressOf NewItemWasRejectedHandler
        'Add principal to collection
        MyBase.Add(newPrincipal)

        'Return new principal
        Return newPrincipal
    End Function

    ''' <summary>
    ''' Needs Master or Administrator, plus Delete-Users. Returns whether the item was in the list.
    ''' </summary>
    Public Shadows Function Delete(ByVal item As ValvivioPrincipal) As Boolean
        If _principal Is Nothing Then
            Throw New InvalidOperationException("You cannot delete a principal using a site's principal list")
        ElseIf Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        ElseIf Not ((Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) AndAlso Threading.Thread.CurrentPrincipal.IsInRole("Delete-Users")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        'Delete principal
        item.Delete()
        'Remove principal from collection
        Return MyBase.Remove(item)
    End Function

    Private Sub NewItemWasAcceptedHandler(ByVal sender As ValvivioPrincipal)
        RemoveHandler sender.NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
        RemoveHandler sender.NewItemWasRejected, AddressOf NewItemWasRejectedHandler
    End Sub

    Private Sub NewItemWasRejectedHandler(ByVal sender As ValvivioPrincipal)
        RemoveHandler sender.NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
        RemoveHandler sender.NewItemWasRejected, AddressOf NewItemWasRejectedHandler
        MyBase.Remove(sender)
        sender.Dispose()
    End Sub

    ''' <summary>
    ''' Created on first access. The interval is ApplicationSettings.RefreshTime in milliseconds.
    ''' Elapsed runs on a thread-pool thread, so Refresh checks that thread's CurrentPrincipal.
    ''' </summary>
    Protected ReadOnly Property RefreshTimer As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf TimedRefresh
            End If
            Return _refreshTimer
        End Get
    End Property
    Private _refreshTimer As Timers.Timer
    Private Sub TimedRefresh(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        Refresh(True)
    End Sub
    ''' <summary>
    ''' Refresh the list of principals
    ''' </summary>
    ''' <param name="preserveChanges"></param>
    ''' <remarks></remarks>
    Public Sub Refresh(ByVal preserveChanges As Boolean)
        'Refresh is available to all users
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New Security.SecurityException
        End If

        If _principal IsNot Nothing Then
            'Only those users whose Rowversion is greater than this one should be updated
            Dim maxRowVersion As Int64 = DAL.ValvivioPrincipals.GetMaxRowVersion()
            'Refresh the list of principals
            DAL.ValvivioPrincipals.Populate(_principal.ID, preserveChanges)

            'This will reload all info for all the users that were changed in any way
            'Update the rights for the current user
            For Each p As ValvivioPrincipal In Items
                p.CheckForChanges(maxRowVersion)
            Next

        ElseIf _site IsNot Nothing Then
            'Refresh the site users collection (it should only add new users, preserving the existing principals, and only update principals that don't have unsaved changes)
            If Not preserveChanges Then RejectChanges()
            Dim owner As ValvivioPrincipal = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            owner.Principals.Refresh(preserveChanges)

            'Refresh the users in the site 
            'Repopulate the list (to exclude non-existing users, link tables)
            JoinValvivioPrincipalSites.PopulateSiteUsers(_site.ID, preserveChanges)
            'Get all the users in the site (not just the ones loaded)
            Dim siteUsers As List(Of Guid) = JoinValvivioPrincipalSites.GetUserIDsInSite(_site.ID)

            'Check for deleted users
            If siteUsers IsNot Nothing Then
                'Remove all users in the list that are not in the site (and weren't added)
                For Each user As ValvivioPrincipal In Items.ToList
                    ' Principals pending addition stay even though the database does not list them
                    ' yet.
                    If Not siteUsers.Contains(user.ID) AndAlso Not _addedPrincipals.ContainsKey(user) Then MyBase.Remove(user)
                Next

                'Reset the deletion list
                For Each user As ValvivioPrincipal In _removedPrincipals.Keys.ToList
                    ' A pending removal whose link is already gone from the database is finalised
                    ' locally: Delete followed by AcceptChanges removes the row from its table.
                    If Not siteUsers.Contains(user.ID) AndAlso _removedPrincipals.ContainsKey(user) Then
                        If _removedPrincipals(user) IsNot Nothing AndAlso _removedPrincipals(user).RowState <> DataRowState.Detached Then
                            _removedPrincipals(user).Delete()
                        End If
                        _removedPrincipals(user).AcceptChanges()
                        _removedPrincipals.Remove(user)
                    End If
                Next

                For Each p As Guid In siteUsers
                    If Me.Items.FirstOrDefault(Function(u) u.ID = p) Is Nothing Then
                        'Get the user from the parent principals list, and add him to the site list
                        Dim user As ValvivioPrincipal = owner.Principals.FirstOrDefault(Function(u) u.ID = p)
                        ' Site users that are not in the owner's Principals list are skipped.
                        If user IsNot Nothing Then MyBase.Add(user)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' MyBase.Add skips the checks in Add for principals found by the DAL.
    ''' </summary>
    Private Sub NewPrincipalFoundHandler(ByVal row As DataRow)
        MyBase.Add(New ValvivioPrincipal(row))
    End Sub

    Private Sub PrincipalDeletedFromDatabaseHandler(ByVal id As Guid)
        Dim p As ValvivioPrincipal = Me.FirstOrDefault(Function(x) x.ID = id)
        If p IsNot Nothing Then
            ' The principal is removed from the list before it is told of its deletion.
            MyBase.Remove(p)
            p.DeletedFromDatabase()
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                'Disconnect the items from the parent principal (into this global principal) (check for Nothing to avoid unwanted deletions)
                If _principal IsNot Nothing Then
                    ' The Shared DAL events would otherwise keep this list alive and keep calling
                    ' it.
                    RemoveHandler DAL.ValvivioPrincipals.NewPrincipalFound, AddressOf NewPrincipalFoundHandler
                    RemoveHandler DAL.ValvivioPrincipals.PrincipalDeletedFromDatabase, AddressOf PrincipalDeletedFromDatabaseHandler

                    If _refreshTimer IsNot Nothing Then
                        ' Close stops further Elapsed events before the handler is removed and the
                        ' timer disposed.
                        _refreshTimer.Close()
                        RemoveHandler _refreshTimer.Elapsed, AddressOf TimedRefresh
                        _refreshTimer.Dispose()
                    End If

                    For Each p As ValvivioPrincipal In Items
                        ' The owner principal is skipped so that disposing its own list does not
                        ' dispose it.
                        If _principal IsNot Nothing AndAlso Not p.Equals(_principal) Then 'Disconnect all principals except the global principal
                            p.Dispose()
                        End If
                    Next
                End If

                'Disconnect the site events
                If _site IsNot Nothing Then
                    'Site events
                    RemoveHandler JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf SiteAddedToUserHandler
                    RemoveHandler JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf SiteRemovedFromUserHandler
                    'Added principals
                    If _addedPrincipals IsNot Nothing Then
                        For Each row As ValvivioPrincipal In _addedPrincipals.Keys
                            If _addedPrincipals(row) IsNot Nothing AndAlso _addedPrincipals(row).RowState <> DataRowState.Detached Then _addedPrincipals(row).RejectChanges()
                        Next
                        _addedPrincipals.Clear()
                        _addedPrincipals = Nothing
                    End If
                    'Removed principals
                    If _removedPrincipals IsNot Nothing Then
                        For Each row As ValvivioPrincipal In _removedPrincipals.Keys
                            If _removedPrincipals(row) IsNot Nothing AndAlso _removedPrincipals(row).RowState <> DataRowState.Detached Then _removedPrincipals(row).RejectChanges()
                        Next
                        _removedPrincipals.Clear()
                        _removedPrincipals = Nothing
                    End If
                End If

                ' ClearItems raises a Reset notification to any bound listeners.
                Me.ClearItems()
                _principal = Nothing
                _site = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
