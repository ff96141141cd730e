Imports Valvivio.Enums
Imports System.Data.Common
Imports System.Collections.ObjectModel

Namespace DAL
    Friend Class JoinAlarmWatchReaders

        Protected Shared tableName As String = "AlarmWatchReaders"

        'the schema can be set before use.  Fill Schema fills the table with the
        'correct columns so you don't have to remember them
        Private Shared table As DataTable


        '*********DATABASE COLUMNS AND ADAPTER! DANGER!!!*******
        Protected Shared siteColumnName As String = "Site_ID"
        Protected Shared readerColumnName As String = "Reader_ID"

        ''' <summary>
        ''' Built once for the type and reused by every Populate and Save call.
        ''' </summary>
        Protected Shared theAdapter As System.Data.Common.DbDataAdapter = CreateAlarmWatchReadersDataAdapter()

        Friend Shared Event AlarmWatchReaderRemoved(SiteID As Guid, ReaderID As Guid)
        Friend Shared Event AlarmWatchReaderAdded(SiteID As Guid, ReaderID As Guid)

        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub


        ''' <summary>
        ''' Creates a new dataadapter to select records from the database
        ''' when the row is changed, the insert and delete statements will automatically be called
        ''' this function only builds the commands. It does not fill the data table
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Must return a new instance each time method is called so that
        ''' the old commands from the old adapater are not used in the next query
        ''' the adapter does not get GC'd so you get frozen readers</remarks>
        Private Shared Function CreateAlarmWatchReadersDataAdapter() As DbDataAdapter
            ' Only select, insert and delete commands are set. No UpdateCommand is assigned.
            Dim adapter As DbDataAdapter = GetNewDataAdapter()
            Dim CreateAWRFromSiteAndReader,
                    createAWRFromAWRReader, CreateReaderAlarmWatchFromUserAndReader As DbCommand

            Dim selectAWRFromSite As DbCommand = GetNewCommand(90) 'does not get disposed because we will reuse it
            CreateAWRFromSiteAndReader = GetNewCommand(90)
            CreateReaderAlarmWatchFromUserAndReader = GetNewCommand(90)
            createAWRFromAWRReader = GetNewCommand(90)


            ' CREATE TABLE [dbo].[AlarmWatchReaders](
            '    [Site_ID] [uniqueidentifier] NOT NULL,
            '    [Reader_ID] [uniqueidentifier] NOT NULL,
            '    )

            selectAWRFromSite.CommandText = "SELECT * " & _
                "FROM AlarmWatchReaders " & _
                    "WHERE Site_ID = @Site_ID"
            selectAWRFromSite.Connection = GetNewConnection()
            selectAWRFromSite.Parameters.Add(CreateParameter("@Site_ID",
                                             DbDataType.UniqueIdentifier,
                                             16, "Site_ID", DataRowVersion.Current,
                                             False, ParameterDirection.Input))
            adapter.SelectCommand = selectAWRFromSite

            'I should do all these commands with stored procedures to protect from injection
            'this makes it so you're not constantly having type conversion issues when you do queries from code
            'the code to conver the date varies from region to region, the sql server version SHOULD be invariant
            'you're still gonna have to deal with enums though


            CreateAWRFromSiteAndReader.CommandText = "InsertAlarmWatchReaders"
            CreateAWRFromSiteAndReader.CommandType = CommandType.StoredProcedure
            CreateAWRFromSiteAndReader.Parameters.Add(CreateParameter("@Site_ID",
                                       DbDataType.UniqueIdentifier,
                                       16, "Site_ID", DataRowVersion.Current,
                                       False, ParameterDirection.Input))
            CreateAWRFromSiteAndReader.Parameters.Add(CreateParameter("@Reader_ID",
                                                      DbDataType.UniqueIdentifier,
                                                      16, "Reader_ID", DataRowVersion.Current,
                                                      False, ParameterDirection.Input))
            adapter.InsertCommand = CreateAWRFromSiteAndReader

            createAWRFromAWRReader.CommandText = "DELETE FROM AlarmWatchReaders" & " " & _
                "WHERE Site_ID = @Original_Site_ID AND " & _
                      "Reader_ID = @Original_Reader_ID"
            ' Deleted rows only carry original values, so the DELETE matches on
            ' DataRowVersion.Original.
            createAWRFromAWRReader.Parameters.Add(CreateParameter("@Original_Site_ID",
                                          DbDataType.UniqueIdentifier, 16, "Site_ID",
                                          DataRowVersion.Original, False, ParameterDirection.Input))
            createAWRFromAWRReader.Parameters.Add(CreateParameter("@Original_Reader_ID",
                                          DbDataType.UniqueIdentifier, 16, "Reader_ID",
                                          DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = createAWRFromAWRReader
            Return adapter
        End Function


        ''' <summary>
        ''' this function grabs records from the database and inserts them into a datatable
        ''' </summary>
        ''' <param name="siteID"></param>
        ''' <remarks></remarks>
        Overloads Shared Sub Populate(siteID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)
            ' When the database is marked unreachable nothing is loaded, and local rows and events
            ' are left as they are.
            If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub
            ' When the schema is still empty it is filled first. If that fails, nothing is loaded.
            If table.Columns.Count = 0 Then If Not Common.FillSchema(table) Then Exit Sub


            ' Clone copies the columns and primary key, so Rows.Find works on (Site_ID, Reader_ID)
            ' below.
            Dim tempTable As DataTable = ds.Tables(tableName).Clone
            ' The adapter and its select command are shared by all callers. The lock keeps one
            ' caller's parameter and connection from being used by another.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID

                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock


            Dim notOnNewDtReaderAlarmWatch As New List(Of DataRow)(table.Select(String.Format("Site_ID = '{0}' ", siteID), Nothing, DataViewRowState.OriginalRows))
            notOnNewDtReaderAlarmWatch.AddRange(table.Select(String.Format("Site_ID = '{0}' ", siteID), Nothing, DataViewRowState.Deleted))
            For Each dr As DataRow In notOnNewDtReaderAlarmWatch
                ' A row removed earlier in this loop is Detached by now and is skipped.
                If dr.RowState <> DataRowState.Detached Then
                    ' Deleted rows have no current values and modified rows may have changed keys,
                    ' so both are compared by their original Site_ID and Reader_ID, as the
                    ' database still holds them.
                    Dim q As DataRowVersion = If(dr.RowState = DataRowState.Deleted Or dr.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                    Dim match As DataRow = tempTable.Rows.Find(New Object() {dr("Site_ID", q), dr("Reader_ID", q)})
                    ' A local row the database no longer returns is dropped, unless keepChanges
                    ' and wasModified are both set and the row is unchanged. Then it is marked
                    ' Added so a later save inserts it again.
                    If match Is Nothing And dr.RowState <> DataRowState.Added Then
                        'If we had made changes, then deleted our site, we wouldn't want to lose our changes
                        'if we create a new table we still want those changes
                        If keepChanges And wasModified And dr.RowState = DataRowState.Unchanged Then
                            Dim secondMatch As DataRow = Common.ds.Tables(tableName).Rows.Find(New Object() {dr("Site_ID", q), dr("Reader_ID", q)})
                            If secondMatch IsNot Nothing Then secondMatch.SetAdded()
                            Continue For
                        End If

                        'remove rows not returned from database for security purposes
                        RaiseEvent AlarmWatchReaderRemoved(dr(siteColumnName, q), dr(readerColumnName, q))

                        ' Rows.Remove discards the row without marking it deleted, so no DELETE is
                        ' sent for it on save.
                        SyncLock ds.Tables(tableName)
                            Common.ds.Tables(tableName).Rows.Remove(dr)
                        End SyncLock
                    End If
                End If

            Next

            ' These are database rows with no local row for this site, so AlarmWatchReaderAdded is
            ' raised for them.
            Dim newDT As New List(Of DataRow)


            For Each x In tempTable.Rows
                Dim readerID As Object = x("Reader_ID")


                Dim dr As DataRow = notOnNewDtReaderAlarmWatch.FirstOrDefault(
                    Function(row As DataRow)
                        Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                        Return Not (row.RowState = DataRowState.Detached OrElse
                                    Not (Object.Equals(row("Site_ID", version), siteID) And Object.Equals(row("Reader_ID", version), readerID)))
                    End Function)

                'if it wasn't found, then it's a new row

                If dr Is Nothing Then newDT.Add(x)

            Next

            ' With preserveChanges False, values from the database overwrite local values on rows
            ' with the same key. Columns the local table lacks are ignored.
            SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Merge(tempTable, False, MissingSchemaAction.Ignore)
            End SyncLock

            'Every time new data is brought to the program to the program it will go here
            For Each x In newDT
                RaiseEvent AlarmWatchReaderAdded(x(siteColumnName), x(readerColumnName))
            Next
        End Sub

        ''' <summary>
        ''' Reloads the site's links from the database first. Returns an empty collection when the
        ''' site has none.
        ''' </summary>
        Shared Function GetAlarmWatchReaders(s As Valvivio.Site) As ObservableCollection(Of Global.Valvivio.Reader)
            Populate(s.ID)

            Dim dtIDs = ds.Tables(tableName).AsEnumerable.Where(Function(dr) dr.RowState <> DataRowState.Deleted AndAlso CType(dr("Site_ID"), Guid) = s.ID).Select(Function(dr) dr)

            Dim collection As New ObservableCollection(Of Global.Valvivio.Reader)

            If dtIDs.Count > 0 Then
                For Each x As Global.Valvivio.Panel In s.Panels
                    ' This is an exact type test, so panels of a type derived from ACU are not
                    ' searched.
                    If x.GetType Is GetType(Global.Valvivio.ACU) Then
                        Dim readers As ObservableCollection(Of Global.Valvivio.Reader) = DirectCast(x, Global.Valvivio.ACU).Readers

                        For Each y In (From dr In dtIDs
                                        Join rt In readers On dr.Item("Reader_ID") Equals rt.ID
                                        Where CType(dr("Reader_ID"), Guid) = rt.ID
                                        Select rt)

                            collection.Add(y)
                        Next
                    End If
                Next
            End If


            Return collection
        End Function


        ''' <summary>
        ''' finds the row linking the site and reader, or creates it in the table
        ''' </summary>
        ''' <param name="siteID"></param>
        ''' <param name="readerID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Overloads Shared Function Create(siteID As Guid, readerID As Guid) As DataRow
            ' Returns the existing link if there is one. Otherwise it adds a new row in the Added
            ' state, which is inserted on the next save.
            Create = Find(siteID, readerID)
            If Create Is Nothing Then
                Create = table.NewRow
                Create.Item(siteColumnName) = siteID
                Create.Item(readerColumnName) = readerID
                table.Rows.Add(Create)
                Return Create
            End If

        End Function

        Overloads Shared Function Find(siteID As Guid, readerID As Guid) As DataRow
            ' Key values must be given in primary key order, site first and then reader.
            Return ds.Tables(tableName).Rows.Find({siteID, readerID})

        End Function

        Shared Shadows Sub Delete(row As DataRow)
            Common.DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Added rows go through the InsertAlarmWatchReaders procedure and deleted rows through the
        ''' DELETE by original keys.
        ''' </summary>
        Overloads Shared Sub Save(row As DataRow, transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Overloads Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Shared Shadows Sub Add(row As DataRow)
            Common.AddRow(row, tableName)
        End Sub

        Shared Shadows Sub AcceptChanges(rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub


    End Class
End Namespace
