' Keeps an in-memory table of principal-to-site link rows in step with the database and sends
' local edits back to it. Populate and PopulateSiteUsers follow the same steps. They fill a clone
' with fresh rows and remove cached rows the database no longer has, raising SiteRemovedFromUser
' first. They then merge the fresh rows and raise SiteAddedToUser for links that were not cached
' before. GetSites builds on Populate to turn link rows into Site objects. Save sends rows through
' the shared adapter, whose insert and update also stamp the principal's LastUpdate columns;
' GetUserIDsInSite and GetUsersInSite read the database directly and leave the cache alone.
Imports System.Data.Common

Namespace DAL

''' <summary>
''' Shared cache of user-to-site link rows, keyed on (ValvivioPrincipal_ID, Site_ID). Every member
''' is Shared, so all callers work on the same table and adapter.
''' </summary>
Friend Class JoinValvivioPrincipalSites

#Region "Fields"
    ''' <summary>
    ''' Passed to CreateTableAndFillSchema, and also used as the key in the ds.Tables(tableName)
    ''' lookups of PopulateSiteUsers, Save and Find.
    ''' </summary>
    Protected Shared tableName As String = "ValvivioPrincipalSites"
    ''' <summary>
    ''' Rows.Find is called on this table with two-value arrays, which works only while its primary
    ''' key is the pair (ValvivioPrincipal_ID, Site_ID) in that order.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Built once when the type initialises, before the shared constructor body runs. Every caller
    ''' shares its commands, so parameter values are set and used inside SyncLock blocks to keep one
    ''' caller from overwriting another's values.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised only after a merge, with the cached link row and its Site row, and only for links
    ''' that were not cached before the load and whose Site_ID is found in the Site table.
    ''' </summary>
    Friend Shared Event SiteAddedToUser(ByVal joinRow As DataRow, ByVal siteRow As DataRow)
    ''' <summary>
    ''' Raised before the row leaves the cache, so handlers still get an attached row whose fields
    ''' can be read.
    ''' </summary>
    Friend Shared Event SiteRemovedFromUser(ByVal row As DataRow)
#End Region

#Region "Constructors"
    Shared Sub New()

        ' Populate and PopulateSiteUsers check for a table with no columns and retry
        ' Common.FillSchema before loading, so a schema that fails to load here can still be
        ' filled later.
        table = CreateTableAndFillSchema(tableName)

    End Sub
#End Region

#Region "Methods"

#Region "Public"

    ''' <summary>
    ''' Reloads every link row for one principal. If the cache holds (P,A) and (P,B) and the
    ''' database returns (P,B) and (P,C), then (P,A) is removed with a SiteRemovedFromUser event,
    ''' all rows are merged, and SiteAddedToUser is raised for (P,C).
    ''' </summary>
    Public Shared Sub Populate(ByVal principalID As Guid, ByVal preserveChanges As Boolean)
        ' After any failed open has cleared CanConnect, each later call returns here and leaves
        ' the cache as it is.
        If DbExtensions.DatabaseState.CanConnect = False Then Exit Sub

        If table.Columns.Count = 0 Then
            ' Without columns there is no primary key, and the Find calls below could not run, so
            ' the load stops.
            If Common.FillSchema(table) = False Then
                Exit Sub
            End If
        End If

        ' ---------------------------------------------------------------
        ' get the unique identifer of every row that we need to add
        ' later on the Sites will be populated and the we make the
        ' necessary join table rows
        ' ---------------------------------------------------------------
        Site.Populate(principalID, True) ' we need to get ALL sites to be able to join the rows
        ' ---------------------------------------------------------------

        Dim freshTable As DataTable = table.Clone
        ' close off the creation command
        SyncLock theAdapter.SelectCommand
            ' The parameter is set inside the lock so another caller cannot change it between this
            ' assignment and Fill.
            theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principalID
            Try
                ' If the open fails, the error is logged, the database is marked unreachable and
                ' the method returns, so freshTable is dropped and the cache stays untouched.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString()) 'use the most basic error handling
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                ' Filling a clone gives freshTable the same columns and key as the cache. Finally
                ' closes the connection even when Fill throws, and the exception still reaches the
                ' caller.
                theAdapter.Fill(freshTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        ' Matches on the GUID's string form inside quotes. The result can include Added rows,
        ' which the loop skips.
        Dim rows() As DataRow = table.Select(String.Format("ValvivioPrincipal_ID = '{0}'", principalID))
        For Each wrongData As DataRow In rows
            ' Added rows are local and unsaved, so they are never compared or removed here.
            If wrongData.RowState = DataRowState.Added Then Continue For
            ' Only rows that exist in the cache but not in the fresh result are dropped, so the
            ' merge below cannot leave stale links behind.
            If freshTable.Rows.Find(New Object() {wrongData("ValvivioPrincipal_ID"), wrongData("Site_ID")}) Is Nothing Then
                RaiseEvent SiteRemovedFromUser(wrongData)
                SyncLock table
                    ' A SiteRemovedFromUser handler may already have removed the row, so it is
                    ' checked before Remove.
                    If wrongData.RowState <> DataRowState.Detached Then
                        ' Rows.Remove takes the row out of the cache rather than marking it
                        ' Deleted, so a later Save sends no DELETE for it.
                        table.Rows.Remove(wrongData)
                    End If
                End SyncLock
            End If
        Next

        ' The check runs before the merge because every fresh row would be found in the cache
        ' afterwards. In the example above, only C is collected.
        Dim siteIDsToAdd As New List(Of Guid)()
        For Each freshRow As DataRow In freshTable.Rows
            Dim oldRow As DataRow = table.Rows.Find(New Object() {freshRow("ValvivioPrincipal_ID"), freshRow("Site_ID")})
            If oldRow Is Nothing Then
                Dim row As DataRow = ds.Tables("Site").Rows.Find(freshRow("Site_ID"))
                If row IsNot Nothing Then
                    siteIDsToAdd.Add(row("ID"))
                End If
            End If
        Next

        ' Merge matches rows by primary key. With preserveChanges True, local edits to a matching
        ' row are kept; with False, the fetched values overwrite them.
        SyncLock ds.Tables(tableName) 'prevent loading twice
            ' now we have removed all data not needed anymore
            ' so we can merge the table without fear of leaving
            ' bad data
            table.Merge(freshTable, preserveChanges)
        End SyncLock

        ' --------------------------------------------------------------------------------
        Dim newRow As DataRow
        Dim siteRow As DataRow
        ' The events are raised after the merge so that handlers find the new row in the cache.
        For Each siteID As Guid In siteIDsToAdd
            newRow = table.Rows.Find(New Object() {principalID, siteID})
            If newRow IsNot Nothing Then
                siteRow = ds.Tables("Site").Rows.Find(newRow("Site_ID"))
                If siteRow IsNot Nothing Then
                    RaiseEvent SiteAddedToUser(newRow, siteRow)
                End If
            End If
        Next
        ' --------------------------------------------------------------------------------

    End Sub

    ''' <summary>
    ''' Does the same refresh as Populate, but for one site across all principals. It uses its own
    ''' adapter and connection and so never waits on the lock of the shared adapter.
    ''' </summary>
    Public Shared Sub PopulateSiteUsers(ByVal siteID As Guid, ByVal preserveChanges As Boolean)
        If DbExtensions.DatabaseState.CanConnect = False Then Exit Sub

        If table.Columns.Count = 0 Then
            If Common.FillSchema(table) = False Then
                Exit Sub
            End If
        End If

        Dim freshTable As DataTable = ds.Tables(tableName).Clone
        ' close off the creation command
        Using freshAdapter As DbDataAdapter = GetNewDataAdapter()
            Using freshCommand As DbConnection = GetNewConnection()
                freshAdapter.SelectCommand = GetNewCommand(90)
                freshAdapter.SelectCommand.Connection = freshCommand
                freshAdapter.SelectCommand.CommandText = "SELECT * FROM ValvivioPrincipalSites WHERE Site_ID = @Site_ID"
                ' The site filter is built on a new command each call, so the shared adapter's
                ' principal filter is not disturbed.
                freshAdapter.SelectCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                freshAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    freshAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString()) 'use the most basic error handling
                    DbExtensions.DatabaseState.CanConnect = False
                    ' Leaving from inside the Using blocks still disposes the connection and the
                    ' adapter.
                    Exit Sub
                End Try
                ' If Fill throws, the Using blocks still dispose the connection, and the exception
                ' reaches the caller.
                freshAdapter.Fill(freshTable)
                freshAdapter.SelectCommand.Connection.Close()
            End Using
        End Using

        ' OriginalRows covers unchanged, modified and deleted rows, so links are compared by the
        ' keys they had when loaded. Added rows have no original version and are left out, so
        ' local additions survive the refresh.
        Dim oldDataRows As List(Of DataRow) = New List(Of DataRow)(table.Select(String.Format("Site_ID = '{0}' ", siteID), vbNullString, DataViewRowState.OriginalRows))
        oldDataRows.AddRange(table.Select(String.Format("Site_ID = '{0}' ", siteID), vbNullString, DataViewRowState.Deleted))

        For Each oldRow As DataRow In oldDataRows

            'see if the row has been changed (deleted) since it was orginally downloaded
            Dim newRecVers As DataRowVersion = If(oldRow.RowState = DataRowState.Deleted Or oldRow.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
            ' A row that something else has already detached has nothing to compare, so it is
            ' skipped.
            If oldRow.RowState = DataRowState.Detached Then Continue For 'if new row, next

            ' Deleted and modified rows are read through their Original version, because a deleted
            ' row's current values cannot be read and a modified row's current key may differ from
            ' the database key.
            Dim row As DataRow = freshTable.Rows.Find(New Object() {oldRow("ValvivioPrincipal_ID", newRecVers), oldRow("Site_ID", newRecVers)})
            If row Is Nothing Then
                RaiseEvent SiteRemovedFromUser(oldRow)
                SyncLock table
                    ' An unchanged row is removed outright. Otherwise RejectChanges restores it: a
                    ' Modified or Deleted row returns to Unchanged and is then removed, so no
                    ' local edit to a link the database has dropped is kept.
                    If oldRow.RowState = DataRowState.Unchanged Then
                        table.Rows.Remove(oldRow)
                    Else
                        ' this is still about same issue of adding and deleting before saving changes
                        oldRow.RejectChanges()
                        If oldRow.RowState = DataRowState.Unchanged Then table.Rows.Remove(oldRow)
                    End If
                End SyncLock
            End If
        Next

        ' This list holds ValvivioPrincipal_ID values, and the loop below pairs each one with
        ' siteID to find the merged row.
        Dim siteIDsToAdd As New List(Of Guid)()
        For Each freshRow As DataRow In freshTable.Rows
            Dim oldRow As DataRow = table.Rows.Find(New Object() {freshRow("ValvivioPrincipal_ID"), freshRow("Site_ID")})
            If oldRow Is Nothing Then
                Dim row As DataRow = ds.Tables("Site").Rows.Find(freshRow("Site_ID"))
                If row IsNot Nothing Then
                    siteIDsToAdd.Add(freshRow("ValvivioPrincipal_ID"))
                End If
            End If
        Next


        ' The lock is taken on the same object that Populate locks, so the two merges do not run
        ' at the same time.
        SyncLock ds.Tables(tableName) 'prevent loading twice
            ' now we have removed all data not needed anymore
            ' so we can merge the table without fear of leaving
            ' bad data
            ds.Tables(tableName).Merge(freshTable, preserveChanges)
        End SyncLock


        ' --------------------------------------------------------------------------------
        Dim newRow As DataRow
        Dim siteRow As DataRow
        ' The events are raised after the merge so that handlers find the new row in the cache.
        For Each valvivioPrincipalID As Guid In siteIDsToAdd
            newRow = table.Rows.Find(New Object() {valvivioPrincipalID, siteID})
            If newRow IsNot Nothing Then
                siteRow = ds.Tables("Site").Rows.Find(newRow("Site_ID"))
                If siteRow IsNot Nothing Then
                    RaiseEvent SiteAddedToUser(newRow, siteRow)
                End If
            End If
        Next
        ' --------------------------------------------------------------------------------

    End Sub

    ''' <summary>
    ''' Refreshes the principal's links with preserveChanges False, so fetched values overwrite
    ''' local edits to matching rows, and then joins the link rows to the Site rows.
    ''' </summary>
    Public Shared Function GetSites(ByVal principalID As Guid) As IEnumerable(Of Global.Valvivio.Site)
        Dim sites As HelperClasses.MTObservableCollection(Of Global.Valvivio.Site) = ApplicationSettings.Sites
        Populate(principalID, False)

        ' If there is no site collection, or either table has no schema, an empty sequence is
        ' returned.
        If sites Is Nothing OrElse ds.Tables("Site").Columns.Count = 0 OrElse table.Columns.Count = 0 Then
            Return Enumerable.Empty(Of Global.Valvivio.Site)()
        End If

        ' Deleted rows are left out because their fields cannot be read as current values. The
        ' list is a snapshot, so later changes to the cache do not affect this join.
        Dim joinRows As New List(Of DataRow)((From r As DataRow In table.Rows Where Not r.RowState = DataRowState.Deleted))

        ' The query runs lazily when it is enumerated. Each matching link is mapped to the object
        ' in ApplicationSettings.Sites with the same ID; a link with no such object yields Nothing
        ' at that position. Object.Equals compares the boxed Guids by value.
        Return From otherTableRow As DataRow In ds.Tables("Site").AsEnumerable()
               Join joinTableRow As DataRow In joinRows
               On otherTableRow("ID") Equals joinTableRow("Site_ID")
               Where Object.Equals(joinTableRow("ValvivioPrincipal_ID"), principalID)
               Select sites.FirstOrDefault(Function(x) Object.Equals(x.ID, joinTableRow("Site_ID")))
    End Function

    ''' <summary>
    ''' The row enters the cache in the Added state and reaches the database only through Save. A
    ''' pair that is already cached makes Rows.Add throw a ConstraintException.
    ''' </summary>
    Public Shared Function Create(ByVal principalID As Guid, ByVal siteID As Guid) As DataRow

        Dim row As DataRow = table.NewRow()

        row("ValvivioPrincipal_ID") = principalID
        row("Site_ID") = siteID

        table.Rows.Add(row)

        Return row
    End Function

    ''' <summary>
    ''' Both the insert and the update command also stamp LastUpdate and LastUpdateBy on the
    ''' principal. If the current thread principal is not a ValvivioPrincipal, nothing is saved and
    ''' no error is raised.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        'need to add to the table before saving otherwise the trigger in the database will 
        'fire and the row we just saved will be lost. It will then clash with the reloaded
        'data when we try to populate the principals
        If row.RowState = DataRowState.Detached Then
            AddRow(row, tableName, False)
        End If

        Dim user As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If user IsNot Nothing Then
            SyncLock theAdapter
                ' Both commands are stamped because Common.Save may run either one, depending on
                ' the row state. The current local time is passed through ConvertDateToUTCDate
                ' first.
                theAdapter.UpdateCommand.Parameters("@LastUpdate").Value = ConvertDateToUTCDate(Now)
                theAdapter.UpdateCommand.Parameters("@LastUpdateBy").Value = user.ID
                theAdapter.InsertCommand.Parameters("@LastUpdate").Value = ConvertDateToUTCDate(Now)
                theAdapter.InsertCommand.Parameters("@LastUpdateBy").Value = user.ID
                Common.Save(row, theAdapter, transaction)
            End SyncLock
        End If


    End Sub

    ''' <summary>
    ''' Works like the single-row Save but passes all rows to Common.Save in one call.
    ''' </summary>
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

        'need to add to the table before saving otherwise the trigger in the database will 
        'fire and the row we just saved will be lost. It will then clash with the reloaded
        'data when we try to populate the principals
        For Each row As DataRow In rows
            ' Only rows that have never had an original version are re-added, so a loaded row that
            ' was detached later is not put back as a new insert.
            If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        Dim user As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If user IsNot Nothing Then
            SyncLock theAdapter
                theAdapter.UpdateCommand.Parameters("@LastUpdate").Value = ConvertDateToUTCDate(Now)
                theAdapter.UpdateCommand.Parameters("@LastUpdateBy").Value = user.ID
                theAdapter.InsertCommand.Parameters("@LastUpdate").Value = ConvertDateToUTCDate(Now)
                theAdapter.InsertCommand.Parameters("@LastUpdateBy").Value = user.ID
                Common.Save(rows, theAdapter, transaction)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Hands the row to Common.AcceptChanges.
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    ''' <summary>
    ''' Hands the rows to Common.AcceptChanges.
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' An Added row becomes Detached and leaves the cache. A Modified or Deleted row gets its
    ''' original values back.
    ''' </summary>
    Public Shared Sub RejectChanges(ByVal row As DataRow)
        row.RejectChanges()
    End Sub

    ''' <summary>
    ''' Applies RejectChanges to each row in turn, with the same state rules as the single-row
    ''' version.
    ''' </summary>
    Public Shared Sub RejectChanges(ByVal rows() As DataRow)
        For Each row As DataRow In rows
            row.RejectChanges()
        Next
    End Sub

    ''' <summary>
    ''' Looks only in the cache and returns Nothing when the pair is not held; the database is not
    ''' queried.
    ''' </summary>
    Public Shared Function Find(ByVal principalID As Guid, ByVal siteID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {principalID, siteID})
    End Function

    ''' <summary>
    ''' Reads straight from the database. Nothing is returned both when the connection fails and
    ''' when the site has no links, and duplicate IDs are kept.
    ''' </summary>
    Public Shared Function GetUserIDsInSite(ByVal siteID As Guid) As List(Of Guid)
        Dim listOfIDs As List(Of Guid) = Nothing
        Dim sql As String = "SELECT ValvivioPrincipal_ID FROM ValvivioPrincipalSites WHERE Site_ID = @SiteID"

        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand(sql, connection, 90)
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString()) 'use the most basic error handling
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                ' The parameter is added after the open succeeds, so on failure the method has
                ' already returned.
                command.Parameters.Add(CreateParameterWithValue("@SiteID", Enums.DbDataType.UniqueIdentifier, 16, siteID))
                Using reader As DbDataReader = command.ExecuteReader
                    If reader.HasRows Then
                        listOfIDs = New List(Of Guid)()

                        While reader.Read()
                            ' The reader value is converted to Guid implicitly when it is added to
                            ' the list.
                            listOfIDs.Add(reader("ValvivioPrincipal_ID"))
                        End While
                    End If
                End Using
            End Using
        End Using

        Return listOfIDs
    End Function

    ''' <summary>
    ''' Maps the site's principal IDs to objects in the current principal's Principals collection.
    ''' IDs with no match are skipped, and Contains stops the same principal from being added twice.
    ''' Nothing is returned if there is no principal or GetUserIDsInSite returned Nothing.
    ''' </summary>
    Public Shared Function GetUsersInSite(ByVal siteID As Guid) As List(Of ValvivioPrincipal)
        Dim user As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If user Is Nothing Then
            Return Nothing
        End If

        Dim listOfIDs As List(Of Guid) = GetUserIDsInSite(siteID)
        If listOfIDs Is Nothing Then
            Return Nothing
        End If

        Dim listOfActualUsers As New List(Of ValvivioPrincipal)()

        For Each id As Guid In listOfIDs
            Dim dbUser As ValvivioPrincipal = user.Principals.FirstOrDefault(Function(p) Object.Equals(p.ID, id))
            If dbUser IsNot Nothing AndAlso listOfActualUsers.Contains(dbUser) = False Then
                listOfActualUsers.Add(dbUser)
            End If
        Next
        Return listOfActualUsers

    End Function

    ''' <summary>
    ''' Stamps LastUpdate and LastUpdateBy on many principals in one statement, run inside the
    ''' caller's transaction, which must not be Nothing because its connection is used.
    ''' </summary>
    Public Shared Sub UpdatePrincipalLastUpdateInfo(ByVal userIDs As List(Of Guid), ByVal transaction As DbTransaction)
        Dim user As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If user Is Nothing Then
            Exit Sub
        End If

        ' An empty list returns early, so the statement is never built with an empty in().
        If userIDs Is Nothing OrElse userIDs.Count <= 0 Then
            Exit Sub
        End If

        Dim lastUpdate As DateTime = ConvertDateToUTCDate(Now)

        Dim ids As New Text.StringBuilder()

        ' For two IDs g1 and g2, this builds 'g1','g2', adding a comma after every ID except the
        ' last.
        For index As Int32 = 0 To userIDs.Count - 1
            ids.Append("'")
            ids.Append(userIDs(index).ToString())
            ids.Append("'")
            If index < (userIDs.Count - 1) Then
                ids.Append(",")
            End If
        Next

        Dim sql As String = String.Format("Update ValvivioPrincipal Set LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy Where ID in({0})", ids.ToString())

        ' The command uses the transaction's connection and is enlisted in the transaction, so the
        ' update commits or rolls back with the caller's other work.
        Using c As DbCommand = GetNewCommand(sql, transaction.Connection, 90)
            c.Transaction = transaction
            c.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, user.ID))
            c.Parameters.Add(CreateParameterWithValue("@LastUpdate", Enums.DbDataType.DateTime, 8, lastUpdate))
            c.ExecuteNonQuery()
        End Using

    End Sub

#End Region

#Region "Private"

    ''' <summary>
    ''' Builds the shared adapter: select by principal, insert and update that also stamp the
    ''' principal's LastUpdate columns, and delete by original key.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        With selectCommand
            .CommandText = "SELECT * FROM ValvivioPrincipalSites WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID"
            ' Only the select command gets a connection in this method.
            .Connection = GetNewConnection()

            .Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        End With
        da.SelectCommand = selectCommand

        With updateCommand
            ' The SET clause writes the key columns back with their own values, so the lasting
            ' effect of an update is the LastUpdate stamp on the principal.
            .CommandText = "UPDATE ValvivioPrincipalSites Set ValvivioPrincipal_ID = @ValvivioPrincipal_ID, Site_ID = @Site_ID  " & _
                 "WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID AND Site_ID = @Site_ID; " & _
                 " Update ValvivioPrincipal Set LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy Where ID = @ValvivioPrincipal_ID; "

            .Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' These parameters have no source column, so Save must set their values before each
            ' call.
            .Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8))
            .Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16))
        End With
        da.UpdateCommand = updateCommand

        With insertCommand
            .CommandText = "INSERT INTO ValvivioPrincipalSites (ValvivioPrincipal_ID, Site_ID) VALUES (@ValvivioPrincipal_ID, @Site_ID); " & _
                 "Update ValvivioPrincipal Set LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy Where ID = @ValvivioPrincipal_ID; "

            .Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8))
            .Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16))
        End With
        da.InsertCommand = insertCommand

        With deleteCommand
            ' The delete reads the Original row version because a Deleted row has no Current
            ' values.
            .CommandText = "DELETE FROM ValvivioPrincipalSites WHERE ValvivioPrincipal_ID = @Original_ValvivioPrincipal_ID AND Site_ID = @Original_Site_ID; "

            .Parameters.Add(CreateParameter("@Original_ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            .Parameters.Add(CreateParameter("@Original_Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        End With
        da.DeleteCommand = deleteCommand

        Return da
    End Function
#End Region

#End Region

End Class

End Namespace
