Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared cache and adapter for visit rows, and the attendee links of the visits
''' (PeopleByVisit), which are written by command.
''' </summary>
Friend Class Visit
#Region "Events"
    ''' <summary>
    ''' A reload brought a newer copy of the visit's row.
    ''' </summary>
    Public Shared Event VisitModified(ByVal visitID As Guid)
    ''' <summary>
    ''' A visit row of the shared table changed, was committed or rolled back.
    ''' </summary>
    Public Shared Event VisitChanged(ByVal e As DataRowChangeEventArgs)
#End Region

    ''' <summary>
    ''' AddRow, CreateRow and CreateTableAndFillSchema all find the shared table by this name.
    ''' </summary>
    Private Shared tableName As String = "Visit"
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared field initializers run before the body of Shared Sub New, so the adapter exists
    ''' before the table and its handler do.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateVisitDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        ' Attached once, for the life of the shared table: each row change, including those made
        ' by Merge inside its SyncLock, raises VisitChanged on the thread doing the change, while
        ' that lock is still held.
        AddHandler table.RowChanged, AddressOf OnRowChanged
    End Sub

#Region "Data Adapter Creation"
    Private Shared Function CreateVisitDataAdapter() As DbDataAdapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(CommandTimeoutValue.Delete)

        'Select Command: the visits of the people enrolled in the user's working sites.
        selectCommand.CommandText = "SELECT DISTINCT V.* FROM Visit V JOIN PeopleByVisit PBV ON PBV.Visit_ID = V.ID " &
                                    "JOIN PersonSettingsBySite PSBS ON PSBS.Person_ID = PBV.Person_ID " &
                                    "JOIN ValvivioPrincipalWorkingSites KPS ON KPS.Site_ID = PSBS.Site_ID AND KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID " &
                                    "WHERE V.Deleted = 0"
        selectCommand.Connection = GetNewConnection()
        ' The value is set on each Populate call, while the command is locked.
        selectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.SelectCommand = selectCommand

        'Insert Command
        insertCommand.CommandText = "InsertVisit"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Arrival", DbDataType.DateTime, 8, "Arrival", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Departure", DbDataType.DateTime, 8, "Departure", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Status", DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Comment", DbDataType.NVarChar, -1, "Comment", DataRowVersion.Current, True, ParameterDirection.Input))
        newAdapter.InsertCommand = insertCommand

        'Update Command
        updateCommand.CommandText = "UpdateVisit"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Arrival", DbDataType.DateTime, 8, "Arrival", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Departure", DbDataType.DateTime, 8, "Departure", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Status", DbDataType.Int, 4, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Comment", DbDataType.NVarChar, -1, "Comment", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.UpdateCommand = updateCommand

        'Delete Command: the visit is marked deleted and loses its attendees.
        deleteCommand.CommandText = "UPDATE Visit SET Deleted = 1 WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion; " &
                                    "IF @@ROWCOUNT > 0 DELETE FROM PeopleByVisit WHERE Visit_ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.DeleteCommand = deleteCommand

        Return newAdapter
    End Function
#End Region

#Region "Populate"
    ''' <summary>
    ''' Reloads the visits the principal sees and merges them into the shared table, keeping local
    ''' edits with keepChanges; VisitModified is raised for each visit that came back newer.
    ''' </summary>
    Public Shared Sub Populate(ByVal principal As ValvivioPrincipal, Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Return
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

        ' Clone copies only the schema, so the fill does not touch the shared table until Merge.
        Dim newTable As DataTable = table.Clone
        ' The select command, its parameter and its connection are shared, so the lock keeps two
        ' callers from swapping principal IDs between setting the value and Fill.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principal.ID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return
            Try
                theAdapter.Fill(newTable)
            Finally
                ' The connection closes even when Fill throws.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        Merge(newTable, keepChanges)
    End Sub

    ''' <summary>
    ''' Loads the visits of one person into the shared table.
    ''' </summary>
    Public Shared Sub Populate(ByVal personID As Guid, Optional ByVal keepChanges As Boolean = False)
        ' This overload builds its own connection and command, so it needs no lock on the shared
        ' adapter.
        If Not DatabaseState.CanConnect Then Return
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

        Dim newTable As DataTable = table.Clone
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return
            Using command As DbCommand = GetNewCommand("SELECT V.* FROM Visit V JOIN PeopleByVisit PBV ON PBV.Visit_ID = V.ID WHERE PBV.Person_ID = @Person_ID AND V.Deleted = 0", connection, CommandTimeout)
                command.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, CommandTimeout)
                    adapter.Fill(newTable)
                End Using
            End Using
        End Using

        Merge(newTable, keepChanges)
    End Sub

    ''' <summary>
    ''' Compares before merging, because the merge overwrites the cached RowVersion. Only cached
    ''' rows that are not deleted count: with a cached RowVersion of 1000 and a fetched one of 1005
    ''' the visit is reported, an equal value is not, and a visit new to the cache raises nothing.
    ''' </summary>
    Private Shared Sub Merge(ByVal newTable As DataTable, ByVal keepChanges As Boolean)
        Dim modifiedIDs As New List(Of Guid)
        SyncLock table
            For Each newRow As DataRow In newTable.Rows
                Dim current As DataRow = table.Rows.Find(newRow("ID"))
                If current IsNot Nothing AndAlso current.RowState <> DataRowState.Deleted AndAlso
                   TimestampOperators.Compare(newRow("RowVersion"), RowVersionToLong(current)) > 0 Then
                    modifiedIDs.Add(CType(newRow("ID"), Guid))
                End If
            Next
            ' newTable is a clone of table, so Ignore drops nothing. With keepChanges, the current
            ' values of locally modified rows stay and only their original values are refreshed.
            table.Merge(newTable, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        ' The events are raised after the lock is released, so other threads can reach the table
        ' while the handlers run.
        For Each id As Guid In modifiedIDs
            RaiseEvent VisitModified(id)
        Next
    End Sub

    Private Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        RaiseEvent VisitChanged(e)
    End Sub
#End Region

#Region "Get Functions"
    ''' <summary>
    ''' The visits of the person, read from the database into the shared table.
    ''' </summary>
    Public Shared Function GetVisits(ByVal personID As Guid) As IEnumerable(Of DataRow)
        ' The shared table also holds visits loaded for other people and principals, so the ID
        ' list read from PeopleByVisit narrows the result to this person.
        Populate(personID, False)
        ' No columns means the schema could not be read, so there is nothing to filter.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of DataRow)()
        Dim visitIDs As List(Of Guid) = GetVisitIDs(personID)
        ' ToList takes a snapshot, so later merges into the table neither change the result nor
        ' break an enumeration in progress.
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso visitIDs.Contains(CType(row("ID"), Guid))
                Select row).ToList
    End Function

    ''' <summary>
    ''' The visits the principal sees, read from the database into the shared table.
    ''' </summary>
    Public Shared Function GetVisits(ByVal principal As ValvivioPrincipal) As IEnumerable(Of DataRow)
        Populate(principal, False)
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of DataRow)()
        ' A visit deleted in the database is no longer returned by the fill, but its row can stay
        ' cached; because the delete command also dropped its PeopleByVisit links, this ID list
        ' leaves it out.
        Dim visitIDs As List(Of Guid) = ReadIDs("SELECT DISTINCT PBV.Visit_ID FROM PeopleByVisit PBV JOIN PersonSettingsBySite PSBS ON PSBS.Person_ID = PBV.Person_ID " &
                                                "JOIN ValvivioPrincipalWorkingSites KPS ON KPS.Site_ID = PSBS.Site_ID WHERE KPS.ValvivioPrincipal_ID = @ID", principal.ID)
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso Not CBool(row("Deleted")) AndAlso visitIDs.Contains(CType(row("ID"), Guid))
                Select row).ToList
    End Function

    ''' <summary>
    ''' The IDs of the people attending the visit, as saved.
    ''' </summary>
    Public Shared Function GetAttendeeIDs(ByVal visitID As Guid) As List(Of Guid)
        ' The join with Person skips attendees whose person is marked deleted.
        Return ReadIDs("SELECT Person_ID FROM PeopleByVisit PBV JOIN Person P ON P.ID = PBV.Person_ID WHERE PBV.Visit_ID = @ID AND P.Deleted = 0", visitID)
    End Function

    Private Shared Function GetVisitIDs(ByVal personID As Guid) As List(Of Guid)
        Return ReadIDs("SELECT Visit_ID FROM PeopleByVisit WHERE Person_ID = @ID", personID)
    End Function

    Private Shared Function ReadIDs(ByVal commandText As String, ByVal id As Guid) As List(Of Guid)
        Dim result As New List(Of Guid)
        If Not DatabaseState.CanConnect Then Return result
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return result
            Using command As DbCommand = GetNewCommand(commandText, connection, CommandTimeout)
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
                Using reader As DbDataReader = command.ExecuteReader()
                    While reader.Read()
                        result.Add(reader.GetGuid(0))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function
#End Region

#Region "Data Methods"
    Public Shared Function Create() As DataRow
        ' The new row is not added to the shared table here; Save adds it if it is still detached.
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Writes the row; a new row joins the shared table first.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Adding the row makes it Added, so the adapter writes it through the insert command.
        If row.RowState = DataRowState.Detached Then AddRow(row, tableName)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AddAttendee(ByVal visitID As Guid, ByVal personID As Guid, ByVal transaction As DbTransaction)
        ' The existence check makes a repeated call harmless: adding the same attendee twice
        ' leaves one link.
        ExecuteAttendee("IF NOT EXISTS (SELECT 1 FROM PeopleByVisit WHERE Visit_ID = @Visit_ID AND Person_ID = @Person_ID) " &
                        "INSERT INTO PeopleByVisit (Visit_ID, Person_ID) VALUES (@Visit_ID, @Person_ID)", visitID, personID, transaction)
    End Sub

    Public Shared Sub RemoveAttendee(ByVal visitID As Guid, ByVal personID As Guid, ByVal transaction As DbTransaction)
        ' Removing a link that does not exist changes nothing.
        ExecuteAttendee("DELETE FROM PeopleByVisit WHERE Visit_ID = @Visit_ID AND Person_ID = @Person_ID", visitID, personID, transaction)
    End Sub

    Private Shared Sub ExecuteAttendee(ByVal commandText As String, ByVal visitID As Guid, ByVal personID As Guid, ByVal transaction As DbTransaction)
        ' Running on the transaction's connection, in that transaction, makes the link changes
        ' commit or roll back together with the visit row saved in the same transaction.
        Using command As DbCommand = GetNewCommand(commandText, transaction.Connection, CommandTimeout)
            command.Transaction = transaction
            command.Parameters.Add(CreateParameterWithValue("@Visit_ID", DbDataType.UniqueIdentifier, 16, visitID))
            command.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))
            command.ExecuteNonQuery()
        End Using
    End Sub
#End Region
End Class
End Namespace
