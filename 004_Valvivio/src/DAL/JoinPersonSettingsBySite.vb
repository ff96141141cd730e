' Loads, reconciles and saves per-person, per-site settings rows, and checks a person's site
' enrollment against the sites the current principal can see. The type initializer builds a shared
' schema table and a shared adapter. The adapter's select is scoped to the principal's working
' sites in the current session. Populate(personID, ...) fetches one person's rows into an empty
' clone and matches them by (Person_ID, Site_ID) against a working table. It can carry local edits
' over to the fetched rows, then merges them in and raises Deleted or Added events for rows that
' vanished or appeared. Create, Find, Save and Delete act on single rows, and the
' InSiteNotSeenByUser overloads query the database directly.
Imports System.Data.Common
Imports Valvivio.Enums
Namespace DAL
Friend Class JoinPersonSettingsBySite

  ''' <summary>
  ''' Key for ds.Tables, name passed to CreateTableAndFillSchema, and the table queried by
  ''' GetMaxRowVersion.
  ''' </summary>
  Protected Shared tableName As String = "PersonSettingsBySite"

  ''' <summary>
  ''' Shared row cache. Populate uses it as the default working table, and the populate-all overload
  ''' fills it.
  ''' </summary>
  Private Shared table As DataTable
  ''' <summary>
  ''' Built once and shared by every caller, so Populate locks its SelectCommand while it sets
  ''' parameter values and fills.
  ''' </summary>
  Protected Shared theAdapter As DbDataAdapter = CreatePersonSettingsBySiteDataAdapter()

  ''' <summary>
  ''' Raised by Populate when a row held locally has no counterpart in the freshly fetched rows.
  ''' Handlers receive the key pair, not the row.
  ''' </summary>
  Public Shared Event PersonSettingBySiteDeleted(ByVal PersID As System.Guid, ByVal SiteID As System.Guid, ByVal e As System.EventArgs)
  ''' <summary>
  ''' Raised after a merge with the working-table row for a key pair that was new to the caller.
  ''' </summary>
  Public Shared Event PersonSettingBySiteAdded(ByVal r As DataRow, ByVal e As System.EventArgs)
  ''' <summary>
  ''' Runs before any shared member is used. If the schema load leaves the table without columns,
  ''' each Populate overload calls FillSchema again before doing any work.
  ''' </summary>
  Shared Sub New()
    table = CreateTableAndFillSchema(tableName)
  End Sub

  ''' <summary>
  ''' Select uses its own connection. Delete runs as a text batch, while insert and update call
  ''' stored procedures.
  ''' </summary>
  Private Shared Function CreatePersonSettingsBySiteDataAdapter() As DbDataAdapter
    Dim adapter As DbDataAdapter = GetNewDataAdapter()

    Dim SelectCommand As DbCommand = GetNewCommand(90)
    Dim InsertCommand As DbCommand = GetNewCommand(90)
    Dim UpdateCommand As DbCommand = GetNewCommand(90)
    Dim DeleteCommand As DbCommand = GetNewCommand(90)

    ' Returns the person's rows only for sites linked to the principal in the given session, so
    ' rows at other sites never reach the working table.
    SelectCommand.CommandText = "SELECT PSBS.* FROM   PersonSettingsBySite PSBS        JOIN ValvivioPrincipalWorkingSites KPS ON PSBS.Site_ID = KPS.Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID WHERE  Person_ID = @Person_ID AND KPS.Session_ID = @Session_ID"
    SelectCommand.Connection = GetNewConnection()
    SelectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    SelectCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    SelectCommand.Parameters.Add(CreateParameter("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.SelectCommand = SelectCommand

    InsertCommand.CommandText = "InsertPersonSettingsBySite"
    InsertCommand.CommandType = CommandType.StoredProcedure
    InsertCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    InsertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    InsertCommand.Parameters.Add(CreateParameter("@IntrusionUserNumber", DbDataType.Int, 4, "IntrusionUserNumber", DataRowVersion.Current, True, ParameterDirection.Input))
    adapter.InsertCommand = InsertCommand

    UpdateCommand.CommandText = "UpdatePersonSettingsBySite"
    UpdateCommand.CommandType = CommandType.StoredProcedure
    UpdateCommand.Parameters.Add(CreateParameter("@IntrusionUserNumber", DbDataType.Int, 4, "IntrusionUserNumber", DataRowVersion.Current, True, ParameterDirection.Input))
    ' Update passes the row's original key and original RowVersion, so the procedure gets the
    ' values as loaded rather than as edited.
    UpdateCommand.Parameters.Add(CreateParameter("@Original_Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
    adapter.UpdateCommand = UpdateCommand

    ' One batch also removes the PersonOptionalFields rows for the same person and site.
    ' CommandType is left at its default, so the batch runs as text.
    DeleteCommand.CommandText = "DELETE FROM PersonSettingsBySite WHERE Person_ID = @Original_Person_ID AND Site_ID = @Original_Site_ID; " &
    "DELETE FROM [PersonOptionalFields] WHERE Person_ID = @Original_Person_ID AND Site_ID = @Original_Site_ID;"
    DeleteCommand.Parameters.Add(CreateParameter("@Original_Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    DeleteCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    adapter.DeleteCommand = DeleteCommand

    Return adapter
  End Function

  ''' <summary>
  ''' workingTable Nothing means the shared table. keepChanges together with personWasModified keeps
  ''' pending local edits; without both, fetched values replace the working rows and rows missing
  ''' from the database are only reported.
  ''' </summary>
  Friend Shared Sub Populate(ByVal personID As Guid, ByVal workingTable As DataTable, ByVal keepChanges As Boolean, ByVal personWasModified As Boolean)
    If Not DatabaseState.CanConnect Then Exit Sub

    If table.Columns.Count = 0 Then
      If Not FillSchema(table) Then Exit Sub
    End If
    If workingTable Is Nothing Then
      workingTable = table
    End If

    ' Clone copies the columns and the primary key without rows, and Rows.Find below needs that
    ' key.
    Dim tableFilledFromDb As DataTable = table.Clone()
    SyncLock theAdapter.SelectCommand
      ' The thread's principal must be a ValvivioPrincipal, or this cast throws.
      theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
      theAdapter.SelectCommand.Parameters("@Person_ID").Value = personID
      theAdapter.SelectCommand.Parameters("@Session_ID").Value = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).SessionID
      ' Exit Sub inside SyncLock releases the lock, and on a failed open nothing is merged or
      ' raised.
      If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
      Try
        theAdapter.Fill(tableFilledFromDb)
      Finally
        theAdapter.SelectCommand.Connection.Close()
      End Try
    End SyncLock

    If keepChanges Then
      If personWasModified Then
        Dim currentChanges As New List(Of DataRow)
        Dim changes As DataTable = workingTable.GetChanges()
        If Not changes Is Nothing Then
          ' CurrentRows leaves out Deleted rows, so a second Select gathers those too.
          currentChanges.AddRange(changes.Select(String.Format("Person_ID = '{0}'", personID), Nothing, DataViewRowState.CurrentRows))
          currentChanges.AddRange(changes.Select(String.Format("Person_ID = '{0}'", personID), Nothing, DataViewRowState.Deleted))
        End If

        For Each r As DataRow In currentChanges
          If r.RowState <> DataRowState.Detached Then
            ' A Deleted row has no current version, and a Modified row's key may have been edited.
            ' Both are looked up by their original key, and Added or Unchanged rows by their
            ' default version.
            Dim ver As DataRowVersion = If(r.RowState = DataRowState.Deleted Or r.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
            Dim sameRowInTableFilledFromDb As DataRow = tableFilledFromDb.Rows.Find(New Object() {r("Person_ID", ver), r("Site_ID", ver)})
            If sameRowInTableFilledFromDb Is Nothing Then
              ' A locally modified row whose record is gone from the database is turned into an
              ' insert. For example, after site B's row is removed elsewhere, the local edit is
              ' copied out, RejectChanges returns the row to Unchanged (SetAdded requires that
              ' state), SetAdded marks it Added, and the edit is written back.
              If r.RowState <> DataRowState.Added And r.RowState <> DataRowState.Deleted Then
                Dim sameRowInWorkingTable As DataRow = workingTable.Rows.Find(New Object() {r("Person_ID", ver), r("Site_ID", ver)})
                If Not sameRowInWorkingTable Is Nothing Then 'Sanity check
                  Dim clone As DataRow = workingTable.NewRow()
                  For Each c As DataColumn In workingTable.Columns
                    ' Read-only columns are skipped because assigning them throws.
                    If Not c.ReadOnly Then clone(c.ColumnName) = sameRowInWorkingTable(c.ColumnName)
                  Next

                  sameRowInWorkingTable.RejectChanges()
                  sameRowInWorkingTable.SetAdded()

                  For Each c As DataColumn In workingTable.Columns
                    If Not c.ReadOnly Then sameRowInWorkingTable(c.ColumnName) = clone(c.ColumnName)
                  Next
                End If
              ElseIf r.RowState = DataRowState.Deleted Then
                ' Deleted locally and also gone from the database: nothing remains to save, so
                ' only the event is raised.
                RaiseEvent PersonSettingBySiteDeleted(CType(r("Person_ID", DataRowVersion.Original), Guid), CType(r("Site_ID", DataRowVersion.Original), Guid), New EventArgs())
              End If
            End If
          End If
        Next
      End If


    End If

    'get current rows for passed person from workingtable
    '  find row in workingtable
    '  if found we will update the copy of the workingtablerow with this row data
    '  if not found then we add to workingTable

    Dim workingTableRows() As DataRow = workingTable.Select(String.Format("Person_ID = '{0}'", personID))

    ' The loop works on a copy of the selected rows, so state changes made inside it do not
    ' disturb the iteration.
    For Each r As DataRow In workingTableRows.ToArray()
      If r.RowState <> DataRowState.Detached Then
        Dim ver As DataRowVersion = If(r.RowState = DataRowState.Deleted Or r.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
        Dim sameRowInTableFilledFromDb As DataRow = tableFilledFromDb.Rows.Find(New Object() {r("Person_ID", ver), r("Site_ID", ver)})
        ' A non-Added row missing from the database is either kept for reinsertion or reported as
        ' deleted. Rows already turned into inserts above are Added by now and are skipped.
        If sameRowInTableFilledFromDb Is Nothing And Not r.RowState = DataRowState.Added Then
          ' An Unchanged row of a person being edited is marked Added, so the next save inserts it
          ' again instead of losing it.
          If keepChanges And personWasModified And r.RowState = DataRowState.Unchanged Then
            Dim sameRowInWorkingTable As DataRow = workingTable.Rows.Find(New Object() {r("Person_ID", ver), r("Site_ID", ver)})
            If Not sameRowInWorkingTable Is Nothing Then
              sameRowInWorkingTable.SetAdded()
            End If
          Else
            RaiseEvent PersonSettingBySiteDeleted(r("Person_ID"), r("Site_ID"), New EventArgs())
          End If
          Continue For
        ElseIf sameRowInTableFilledFromDb Is Nothing Then
          ' Added rows with no database counterpart are new local rows and are left as they are.
          Continue For
        End If
        ' Changed writable columns are copied onto the fetched row, so the merge below brings in
        ' fresh database values without dropping the local edits.
        If keepChanges Then
          If personWasModified Then
            For Each c As DataColumn In workingTable.Columns
              If Not c.ReadOnly AndAlso ColumnWasChanged(r, c) Then
                sameRowInTableFilledFromDb(c.ColumnName) = r(c.ColumnName)
              End If
            Next
          End If

        End If
      End If
    Next

    ' Site IDs of fetched rows with no live match in the working rows are collected here, and the
    ' Added event is raised for them only after the merge.
    Dim newRowsToAdd As New List(Of Guid)
    For Each tmpRowOfP As Object In tableFilledFromDb.Rows
      Dim personIDOfP As Object = tmpRowOfP("Person_ID")
      Dim siteIDOfP As Object = tmpRowOfP("Site_ID")
      Dim rc As DataRow = workingTableRows.FirstOrDefault(Function(lr As DataRow)
                                                            ' Same original-versus-default version rule as
                                                            ' above, so keys of Deleted and Modified rows are
                                                            ' compared as they were loaded.
                                                            Dim lrVer As DataRowVersion = If(lr.RowState = DataRowState.Deleted Or lr.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                                                            Return lr.RowState <> DataRowState.Detached AndAlso (Object.Equals(lr("Person_ID", lrVer), personIDOfP) And Object.Equals(lr("Site_ID", lrVer), siteIDOfP))
                                                          End Function)
      If rc Is Nothing Then 'yes, add it later
        newRowsToAdd.Add(CType(siteIDOfP, Guid))
      End If
    Next

    SyncLock workingTable
      ' Rows are matched by primary key, and preserveChanges False lets fetched values replace
      ' those of matching working rows. Columns missing from the working table are ignored.
      workingTable.Merge(tableFilledFromDb, False, MissingSchemaAction.Ignore)
    End SyncLock

    For Each newerRow As Guid In newRowsToAdd
      ' The merged row is found again in the working table, so handlers receive that row rather
      ' than the temporary clone's row.
      RaiseEvent PersonSettingBySiteAdded(workingTable.Rows.Find(New Object() {personID, newerRow}), New EventArgs())
    Next

  End Sub

  ''' <summary>
  ''' Fills the shared table with every row at the principal's working sites in any session.
  ''' DISTINCT removes duplicates the join yields when a site is linked more than once.
  ''' </summary>
  Friend Shared Sub Populate(ByVal principal As ValvivioPrincipal)
    If Not DatabaseState.CanConnect Then Exit Sub

    If table.Columns.Count = 0 Then
      If Not FillSchema(table) Then Exit Sub
    End If

    Using cn As DbConnection = GetNewConnection()
      Dim selectText As String = "SELECT DISTINCT PSBS.* FROM   PersonSettingsBySite PSBS        JOIN ValvivioPrincipalWorkingSites KPS ON PSBS.Site_ID = KPS.Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID"
      Using cmnd As DbCommand = GetNewCommand(selectText, cn, 90)
        cmnd.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "KPS.ValvivioPrincipal_ID", principal.ID))
        If OpenConnection(cn) Then
          Using theAdapter As DbDataAdapter = GetNewDataAdapter(cmnd, 90)
            ' Lock on the shared table so concurrent readers do not see a partial fill.
            SyncLock table
              theAdapter.Fill(table)
            End SyncLock
          End Using
        End If
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Does nothing while the shared table is empty. Otherwise it fetches one site's rows for persons
  ''' not flagged Deleted and adds them to the shared dataset table.
  ''' </summary>
  Friend Shared Sub PopulatePersonSettingsBySite(ByVal principal As ValvivioPrincipal, ByVal siteID As Guid)
    If Not DatabaseState.CanConnect Then Exit Sub

    If table.Columns.Count = 0 Then
      If Not FillSchema(table) Then Exit Sub
    End If
    If table.Rows.Count > 0 Then
      Dim tmpTable As DataTable = table.Clone
      Using cn As DbConnection = GetNewConnection()
        Dim selectText As String = "SELECT DISTINCT PSBS.* FROM PersonSettingsBySite PSBS " & _
        "       JOIN ValvivioPrincipalWorkingSites KPS ON PSBS.Site_ID = KPS.Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID " & _
        "       JOIN Person P ON PSBS.Person_ID = P.ID " & _
        "       WHERE P.Deleted = 0 and PSBS.Site_ID = @Site_ID "
        Using cmnd As DbCommand = GetNewCommand(selectText, cn, 90)
          cmnd.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, principal.ID))
          cmnd.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, siteID))
          If OpenConnection(cn) = False Then Exit Sub
          Using theAdapter As DbDataAdapter = GetNewDataAdapter(cmnd, 90)
            theAdapter.Fill(tmpTable)
          End Using
        End Using
      End Using

      'get the data not already present
      If tmpTable.Rows.Count > 0 Then

        ' Deleted rows are left out of the present list, so a person deleted locally but returned
        ' by the query is reported as added.
        Dim presentIDList As New List(Of Guid)(From rw In table.Rows _
                                               Where rw.RowState <> DataRowState.Deleted AndAlso CType(rw("Site_ID"), Guid) = siteID _
                                                Select CType(rw("Person_ID"), Guid))

        Dim neoNewList As New List(Of DataRow)(From rwt In tmpTable _
                                               Where Not presentIDList.Contains(CType(rwt("Person_ID"), Guid)) _
                                               Select rwt)

        'update the single table
        SyncLock ds.Tables(tableName)
          ' BeginLoadData suspends notifications and constraint checks until EndLoadData.
          ds.Tables(tableName).BeginLoadData()
          ds.Tables(tableName).Merge(tmpTable, False, MissingSchemaAction.Ignore)
          ds.Tables(tableName).EndLoadData()
        End SyncLock
        For Each r As DataRow In neoNewList
          ' Find looks each row up again in the shared dataset table after the merge.
          RaiseEvent PersonSettingBySiteAdded(Find(CType(r("Person_ID"), Guid), CType(r("Site_ID"), Guid)), New EventArgs())
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' A person held in the common table is refreshed into the shared table, and any other person
  ''' into a throwaway clone. The query is lazy, so its wrapper objects are built when enumerated
  ''' and read the table at that time.
  ''' </summary>
  Public Shared Function GetSiteSettings(ByVal person As Valvivio.Person) As IEnumerable(Of PersonSettingsBySite)
    If person.IsInCommonTable Then
      Populate(person.ID, Nothing, False, False)
      Return From row As DataRow In table Where Not row.RowState = DataRowState.Deleted AndAlso row("Person_ID").Equals(person.ID) Select New PersonSettingsBySite(row, person)
    Else
      Dim tmpTable As DataTable = table.Clone()
      Populate(person.ID, tmpTable, False, False)
      Return From row As DataRow In tmpTable Where row("Person_ID").Equals(person.ID) Select New PersonSettingsBySite(row, person)
    End If
  End Function

  ''' <summary>
  ''' Schema-only copy, suitable as a Populate or Create working table.
  ''' </summary>
  Public Shared Function GetTableCopy() As DataTable
    Return table.Clone
  End Function

  ''' <summary>
  ''' Returns the existing row for the pair or adds a new row in Added state. Common-table persons
  ''' use the shared dataset table, others the caller's workingTable, which must then be
  ''' non-Nothing.
  ''' </summary>
  Public Shared Function Create(ByVal person As Valvivio.Person, ByVal siteID As Guid, ByVal workingTable As DataTable) As DataRow
    Dim r As DataRow
    If person.IsInCommonTable Then
      Dim pid As Guid = person.ID
      r = Find(pid, siteID)
      If r Is Nothing Then
        r = ds.Tables(tableName).NewRow
        r("Person_ID") = pid
        r("Site_ID") = siteID
        ds.Tables(tableName).Rows.Add(r)
      End If
    Else
      Dim pid As Guid = person.ID
      r = workingTable.Rows.Find(New Object() {pid, siteID})
      If r Is Nothing Then
        r = workingTable.NewRow
        r("Person_ID") = person.ID
        r("Site_ID") = siteID
        workingTable.Rows.Add(r)
      End If
    End If

    Return r
  End Function

  Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
    ' Save goes through the shared adapter's insert, update or delete command and takes the
    ' caller's transaction.
    Common.Save(row, theAdapter, transaction)
  End Sub

  ''' <summary>
  ''' Key values must follow the table's primary key order (Person_ID, Site_ID). Returns Nothing
  ''' when absent.
  ''' </summary>
  Public Shared Function Find(ByVal personID As Guid, ByVal siteID As Guid) As DataRow
    Return ds.Tables(tableName).Rows.Find(New Object() {personID, siteID})
  End Function

  Public Shared Sub Delete(ByVal row As DataRow)
    DeleteRow(row)
  End Sub

  Friend Shared Function GetMaxRowVersion(ByVal personID As Guid) As Long
    Return Common.GetMaxRowVersion(tableName, "Person_ID", personID)
  End Function


  'Determines whether a person is enrolled in a site which is not in the logged in user's list of sites, returns true if
  'the user isn't part of security to select the site in question from the grid and attempt to remove enrollment
  Public Shared Function InSiteNotSeenByUser(ByVal personID As Guid) As Boolean

    'If they are visible to the user (i.e. there are no sites vs not in person security roles because there may be no intercepts which means this query won't return any rows) then there will be no rows in the result returned by the query below.
    'Therefore check if there are rows in the result set and if they are, this means some sites are NOT visible to the user meaning they can't remove enrollment for that person.
    Dim anySitesNotVisibleToUser As Boolean = True
    ' LEFT JOIN with IS NULL keeps only the person's sites that have no ValvivioPrincipalSites row
    ' for this principal. Any returned row means a hidden site.
    Dim sqlText As String = _
          "SELECT PersonSettingsBySite.Site_ID FROM PersonSettingsBySite " & _
          "LEFT JOIN ValvivioPrincipalSites ON PersonSettingsBySite.Site_ID = ValvivioPrincipalSites.Site_ID" & _
          "           AND ValvivioPrincipalSites.ValvivioPrincipal_ID = @Principal_ID " & _
          "WHERE Person_ID = @Person_ID AND ValvivioPrincipalSites.Site_ID IS NULL"
    ' anySitesNotVisibleToUser starts True, so only a query that runs and returns no rows yields
    ' False.
    Using cn As DbConnection = GetNewConnection()

      Using cm As DbCommand = GetNewCommand(sqlText, cn, 90)
        If OpenConnection(cn) Then
          ' Parameters are added after the connection opens, which is still before the command
          ' executes.
          cm.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, personID))
          cm.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID))
          Using dr As DbDataReader = cm.ExecuteReader()
            If Not dr.HasRows Then
              anySitesNotVisibleToUser = False
            End If
          End Using
        Else
          ' A failed open counts as a hidden site, the cautious answer for an enrollment removal.
          Return True
        End If
      End Using
    End Using

    Return anySitesNotVisibleToUser
  End Function

  ''' <summary>
  ''' Returns one "GivenName Surname" line per person with at least one site the principal cannot
  ''' see, or an empty string when there is none.
  ''' </summary>
  Public Shared Function InSiteNotSeenByUser(ByVal peopleIDs As List(Of Guid)) As String
    If peopleIDs.Count = 0 Then Return String.Empty
    Dim errors As New System.Text.StringBuilder()

    'If they are visible to the user (i.e. there are no sites vs not in person security roles because there may be no intercepts which means this query won't return any rows) then there will be no rows in the result returned by the query below.
    'Therefore check if there are rows in the result set and if they are, this means some sites are NOT visible to the user meaning they can't remove enrollment for that person.

    Dim siteSecQuery As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
    ' Each ID becomes a literal INSERT into a temporary table that exists only within this batch's
    ' session.
    For Each peopleID As Guid In peopleIDs
      siteSecQuery = siteSecQuery & "INSERT INTO #PeopleIDs (ID) VALUES ('" & peopleID.ToString & "');"
    Next
    ' DISTINCT on person ID and name gives one line per person even when several of their sites
    ' are hidden. The table is dropped at the end of the batch.
    siteSecQuery = siteSecQuery & "SELECT DISTINCT Person.ID, Person.GivenName + ' ' + Person.Surname AS ErrorLine FROM PersonSettingsBySite " & _
                                  "INNER JOIN Person ON PersonSettingsBySite.Person_ID = Person.ID " & _
                                  "INNER JOIN #PeopleIDs p ON PersonSettingsBySite.Person_ID = p.ID " & _
                                  "LEFT JOIN ValvivioPrincipalSites ON PersonSettingsBySite.Site_ID = ValvivioPrincipalSites.Site_ID" & _
                                  "           AND ValvivioPrincipalSites.ValvivioPrincipal_ID = @Principal_ID " & _
                                  "WHERE ValvivioPrincipalSites.Site_ID IS NULL; " & _
                                  "DROP TABLE #PeopleIDs;"
    Using cn As DbConnection = GetNewConnection

      Using cm As DbCommand = GetNewCommand(siteSecQuery, cn, 90)
        If OpenConnection(cn) Then
          cm.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID))
          Using dr As DbDataReader = cm.ExecuteReader()
            If dr.HasRows Then
              While dr.Read()
                errors.AppendLine(CStr(dr("ErrorLine")))
              End While
            End If
          End Using
        Else
          ' A failed open returns the same empty string as "no hidden sites", so callers cannot
          ' tell the two apart.
          Return String.Empty
        End If
      End Using
    End Using

    Return errors.ToString
  End Function
  ''' <summary>
  ''' Simple query to check if PersonSiteEnrollment is enforced. 
  ''' This needs to be set prior to login.
  ''' </summary>
  ''' <returns>Boolean</returns>
  Friend Shared Function CheckEnforcePersonSiteEnrollment() As Boolean
    ' Any failure, including a failed cn.Open, is logged and ends in False.
    Try
      Dim sqlText As String = "SELECT TOP 1 EnforcePeopleSiteEnrollment FROM ApplicationSettings WHERE EnforcePeopleSiteEnrollment = 1"
      If DatabaseState.CanConnect Then
        Using cn As DbConnection = GetNewConnection()
          Using cm As DbCommand = GetNewCommand(sqlText, cn, 90)
            cn.Open()
            Using dr As DbDataReader = cm.ExecuteReader()
              ' True when any ApplicationSettings row has the flag set to 1. Returning inside the
              ' Using blocks still disposes the reader, command and connection.
              Return dr.HasRows
            End Using
          End Using
        End Using
      End If
    Catch ex As Exception
      ErrorManagement.LogError(String.Format("Unable to check enforce people site enrollment: {0}", ex.ToString))
    End Try
    Return False
  End Function
End Class
End Namespace
