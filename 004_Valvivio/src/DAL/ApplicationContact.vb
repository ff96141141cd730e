' Keeps the ApplicationContact rows in the shared DataSet `Common.ds` in step with the database
' table of that name, and hands out the customer and dealer contacts. One shared adapter holds a
' select of every row and an update through a stored procedure, and both `Populate` and `Save` use
' it. `Populate` reads the database into an empty copy of the table and merges it into
' `Common.ds`, optionally keeping local edits. Each getter calls `Populate` first, then filters by
' ContactType.
Imports System.Data.Common
Imports System.Drawing.Imaging
Imports Valvivio.Enums
Imports Valvivio.Extensions
Imports Valvivio.Generic
Imports Telerik

Namespace DAL
    Friend Class ApplicationContact

        ' Fields
        Private Shared tableName As String = "ApplicationContact"
        ''' <summary>
        ''' Created once when the class is first used. Its select connection is opened and closed on
        ''' each `Populate` call.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateApplicationContactDataAdapter()
        ''' <summary>
        ''' Its column count only signals whether the schema could be loaded; row data is read from
        ''' and merged into `Common.ds`.
        ''' </summary>
        Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

        ' Methods
        Private Shared Function CreateApplicationContactDataAdapter() As DbDataAdapter
            Dim newAdapter As DbDataAdapter = Common.GetNewDataAdapter
            Dim selectCommand As DbCommand = Common.GetNewCommand(90)
            Dim updateCommand As DbCommand = Common.GetNewCommand(90)

            selectCommand.CommandText = "SELECT * FROM ApplicationContact"
            selectCommand.Connection = Common.GetNewConnectionNoSQLServerCheck
            newAdapter.SelectCommand = selectCommand

            ' Only an update command is set; this adapter has no insert or delete command.
            updateCommand.CommandText = "UpdateApplicationContact"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(Common.CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Address", Enums.DbDataType.NVarChar, 50, "Address", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@City", Enums.DbDataType.NVarChar, 50, "City", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Province", Enums.DbDataType.NVarChar, 50, "Province", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@PostalCode", Enums.DbDataType.NVarChar, 50, "PostalCode", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Country", Enums.DbDataType.NVarChar, 50, "Country", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@ContactName", Enums.DbDataType.NVarChar, 50, "ContactName", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Telephone", Enums.DbDataType.NVarChar, 50, "Telephone", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Email", Enums.DbDataType.NVarChar, 255, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Fax", Enums.DbDataType.NVarChar, 50, "Fax", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@WebSite", Enums.DbDataType.NVarChar, 50, "WebSite", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@IsRegistered", Enums.DbDataType.Bit, 1, "IsRegistered", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The parameter names differ from the column names: @DealerID reads ValvivioDealerID
            ' and @ClientID reads ValvivioClientID.
            updateCommand.Parameters.Add(Common.CreateParameter("@DealerID", Enums.DbDataType.Int, 4, "ValvivioDealerID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@ClientID", Enums.DbDataType.Int, 4, "ValvivioClientID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' These two read the Original row version, the values as last loaded or accepted, so
            ' edits to ID or RowVersion don't change what is sent here.
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            newAdapter.UpdateCommand = updateCommand

            Return newAdapter
        End Function

        Friend Shared Sub Populate(Optional ByVal keepChanges As Boolean = False)
            ' When the flag is already False, no database access is tried. A failed open below
            ' sets it, so later calls return at once.
            If DbExtensions.DatabaseState.CanConnect = False Then Return

            ' The schema fill is tried only while the table has no columns; if it fails, nothing
            ' is loaded.
            If table.Columns.Count = 0 AndAlso Common.FillSchema(table) = False Then Return

            Dim dsChanges As List(Of DataRow)
            ' `Clone` copies the schema without rows, so this table receives only what the
            ' database returns, apart from the in-memory rows.
            Dim oldData As DataTable = Common.ds.Tables(tableName).Clone
            Dim dbChanges As IEnumerable(Of DataRow)
            Dim dbChangesList As List(Of DataRow)
            Dim fromDB As Exception

            ' The connection object is shared, so the lock keeps two callers from opening or
            ' closing it at the same time.
            SyncLock theAdapter.SelectCommand
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch fromDB
                    ErrorManagement.LogError(fromDB.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return
                End Try

                Try
                    ' `Finally` closes the connection even when `Fill` throws; the exception still
                    ' reaches the caller.
                    theAdapter.Fill(oldData)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' A deferred query over the in-memory rows, run again for each lookup below.
            dbChanges = From r As DataRow In Common.ds.Tables(tableName)

            dsChanges = New List(Of DataRow)(oldData.AsEnumerable)
            dbChangesList = New List(Of DataRow)

            ' With `keepChanges`, database rows whose in-memory row is Unchanged go to
            ' `dbChangesList` and are later merged without preserving changes. The rest stay in
            ' `dsChanges` and are merged preserving local current values. Example: row A unchanged
            ' locally is overwritten from the database. Row B edited locally keeps its edited
            ' values, and only its original values are refreshed.
            If keepChanges Then
                ' The copy is needed because `dsChanges` is changed inside the loop.
                For Each row As DataRow In dsChanges.ToArray
                    Dim ID As Guid = CType(row("ID"), Guid)

                    Dim query As DataRow = (From r As DataRow In dbChanges
                                            Where Object.Equals(r("ID"), ID)
                                            ).FirstOrDefault

                    If query IsNot Nothing AndAlso query.RowState = DataRowState.Unchanged Then
                        dbChangesList.Add(row)
                        dsChanges.Remove(row)
                    End If
                Next
            End If

            SyncLock Common.ds.Tables(tableName)
                ' When `keepChanges` is False, every row lands in `dsChanges` and this merge does
                ' nothing.
                If dbChangesList.Count > 0 Then Common.ds.Merge(dbChangesList.ToArray, False, MissingSchemaAction.Ignore)
                If dsChanges.Count > 0 Then Common.ds.Merge(dsChanges.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End Sub

        Public Shared Function GetCustomerContact() As CustomerContact
            Populate()
            ' Nothing is returned when the schema never loaded.
            If table.Columns.Count = 0 Then Return Nothing

            ' Only the first row of type Customer is returned; any further ones are ignored.
            ' `Count` runs the query once and `ElementAtOrDefault` runs it again.
            Dim listCustomers As EnumerableRowCollection(Of CustomerContact) = From row As DataRow In Common.ds.Tables(tableName)
                            Where row("ContactType") = ApplicationContactType.Customer
                            Select New CustomerContact(row)

            If listCustomers.Count > 0 Then
                Return listCustomers.ElementAtOrDefault(0)
            End If

            Return Nothing
        End Function

        Public Shared Function GetDealerContact() As DealerContact
            Populate()
            If table.Columns.Count = 0 Then Return Nothing

            ' Same as `GetCustomerContact`, but for the Dealer type.
            Dim listCustomers As EnumerableRowCollection(Of DealerContact) = From row As DataRow In Common.ds.Tables(tableName)
                            Where row("ContactType") = ApplicationContactType.Dealer
                            Select New DealerContact(row)

            If listCustomers.Count > 0 Then
                Return listCustomers.ElementAtOrDefault(0)
            End If

            Return Nothing
        End Function

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            ' A Detached row with no Original version is put back into the shared table before
            ' saving.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ' If the contact was just created and we are here, it means that the contact
                ' was once added to a datatable, then removed from the table (a link doesn't exist anymore)
                ' When it gets "moved back" it's state returns to detached
                Common.ds.Tables(ApplicationContact.tableName).Rows.Add(row)
            End If

            ' The shared adapter and the caller's transaction are passed on, so this update joins
            ' whatever the transaction covers.
            Common.Save(row, ApplicationContact.theAdapter, transaction)
        End Sub

        Friend Shared Function GetMaxRowVersion() As Long
            ' Hands the table name to `Common` for the lookup.
            Return Common.GetMaxRowVersion(tableName)
        End Function

    End Class
End Namespace
