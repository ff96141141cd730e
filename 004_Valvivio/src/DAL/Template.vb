' Loads the Template table of the shared dataset ds from the database and keeps it in step, either
' for one site or for the common set whose Site_ID is null. It also hands the rows out as Map or
' CardTemplate objects. One shared adapter is built when the class initializes: it holds the
' select query and the insert, update and delete stored procedures. Populate uses the select to
' fill a scratch copy of the table, and Save uses the adapter through Common.Save. Populate
' removes local rows the server no longer returns, merges in server rows with a higher RowVersion,
' and raises the shared events for each removal or addition. GetMaps and GetCommonCardTemplates
' both call Populate before reading.
Imports System
Imports System.Linq
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.DAL.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class Template

#Region " Declarations "

    Private Shared tableName As String = "Template"
    Private Shared theAdapter As DbDataAdapter = CreateMapDataAdapter()
    ''' <summary>
    ''' Shared initializers run in textual order, so this has to stay below tableName, which it
    ''' reads.
    ''' </summary>
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

#End Region

#Region " Constructors "
#End Region

#Region " Properties (Shared) "
#End Region

#Region " Methods (Private Shared) "

    ''' <summary>
    ''' Builds the single adapter that every Populate and Save call shares, so its commands and
    ''' their connection are shared state too.
    ''' </summary>
    Private Shared Function CreateMapDataAdapter() As DbDataAdapter

        Dim a As DbDataAdapter = GetNewDataAdapter()
        Dim SelectCommand As DbCommand = GetNewCommand(90)
        Dim insertCommand As DbCommand = GetNewCommand(90)
        Dim updateCommand As DbCommand = GetNewCommand(90)
        Dim deleteCommand As DbCommand = GetNewCommand(90)

        ' A site ID returns that site's rows plus the common rows with null Site_ID; Guid.Empty
        ' matches no site, so it returns only the common rows.
        SelectCommand.CommandText = "SELECT * FROM Template WHERE Site_ID = @Site_ID OR Site_ID IS NULL ORDER BY Name"
        SelectCommand.Connection = GetNewConnection()
        SelectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        a.SelectCommand = SelectCommand

        insertCommand.CommandText = "InsertMap"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Contents", DbDataType.Image, -1, "Contents", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Height", DbDataType.Decimal, 14, "Height", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Width", DbDataType.Decimal, 14, "Width", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CardTemplateType", DbDataType.Int, 4, "CardTemplateType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@BackgroundImage", DbDataType.UniqueIdentifier, 16, "BackgroundImage", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ResizeDynamicContentToFit", DbDataType.Bit, 1, "ResizeDynamicContentToFit", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        a.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateMap"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Contents", DbDataType.Image, -1, "Contents", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Height", DbDataType.Decimal, 14, "Height", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Width", DbDataType.Decimal, 14, "Width", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@BackgroundImage", DbDataType.UniqueIdentifier, 16, "BackgroundImage", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ResizeDynamicContentToFit", DbDataType.Bit, 1, "ResizeDynamicContentToFit", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CardTemplateType", DbDataType.Int, 4, "CardTemplateType", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The key and RowVersion are taken from the Original row version, so the procedure
        ' receives the row as it was loaded rather than as edited.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        a.UpdateCommand = updateCommand

        deleteCommand.CommandText = "sp_deleteMap"
        deleteCommand.CommandType = CommandType.StoredProcedure
        deleteCommand.CommandTimeout = 300
        ' A deleted DataRow keeps only its Original version, so the ID must be read from there.
        deleteCommand.Parameters.Add(CreateParameter("@mapID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        a.DeleteCommand = deleteCommand
        Return a

    End Function

    ''' <summary>
    ''' Synchronizes the local rows for one site, or for the common set when siteID is Guid.Empty,
    ''' with the server; keepChanges decides whether local edits survive the merge.
    ''' </summary>
    Public Shared Sub Populate(siteID As Guid, templateType As Type, Optional keepChanges As Boolean = False)

        If Not DatabaseState.CanConnect Then Exit Sub
        ' A table with no columns means the schema was never loaded; if FillSchema also fails
        ' there is nothing to merge into.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Clone copies the schema, including the primary key, without the data; Rows.Find further
        ' down needs that key.
        Dim t As DataTable = ds.Tables(tableName).Clone()
        ' The command's parameter value and connection are shared by all callers, so setting and
        ' using them must not interleave.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' Clearing the flag makes later calls stop at the first check instead of retrying
                ' the connection.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(t)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        Dim existingRows As IEnumerable(Of DataRow)
        ' Picks the local rows that correspond to this call: rows for the given site, or rows with
        ' null Site_ID for the common set.
        If Not Equals(siteID, System.Guid.Empty) Then
            existingRows = ds.Tables(tableName).AsEnumerable.Where(Function(r) (Not r.RowState = DataRowState.Deleted) AndAlso (Not IsDBNull(r("Site_ID"))) AndAlso Equals(r("Site_ID"), siteID))
        Else
            existingRows = ds.Tables(tableName).AsEnumerable.Where(Function(r) (Not r.RowState = DataRowState.Deleted) AndAlso (IsDBNull(r("Site_ID"))))
        End If

        'remove any rows that are not on the server
        SyncLock ds.Tables(tableName)
            ' existingRows is a lazy query, so it is copied with ToArray first; removing rows
            ' while enumerating the live table would fail.
            For Each r As DataRow In existingRows.ToArray
                ' A row missing from the server result is reported through TemplateDeleted and
                ' then dropped locally.
                If t.Rows.Find(r("ID")) Is Nothing Then
                    RaiseEvent TemplateDeleted(r("ID"), templateType)
                    ds.Tables(tableName).Rows.Remove(r)
                End If
            Next
        End SyncLock

        ' The query runs again at this point, so rows removed above do not count toward the
        ' maximum.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(existingRows)

        ' Keeps only server rows newer than the local maximum. For example, with a local maximum
        ' of 500, server rows at 480 and 510 leave just the 510 row.
        Dim rowsToAdd As New List(Of DataRow)(t.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))
        'create temp tables
        Dim tNew As DataTable = ds.Tables(tableName).Clone
        Dim tUpdate As DataTable = ds.Tables(tableName).Clone
        ' The loop removes items from rowsToAdd, so it walks a copy.
        For Each r As DataRow In rowsToAdd.ToArray
            Dim id = r("ID")
            Dim eRow As DataRow = existingRows.FirstOrDefault(Function(x) Equals(x("ID"), id))

            ' A row with no local match is new: it raises an add event and always goes to tNew.
            If eRow Is Nothing Then
                If templateType Is GetType(Map) Then
                    ' For maps, the event is skipped when the ID is Guid.Empty, but the row is
                    ' still imported.
                    If Not Equals(id, Guid.Empty) Then
                        RaiseEvent MapTemplateAdded(r, templateType, siteID)
                    End If
                Else
                    RaiseEvent TemplateAdded(r, templateType)
                End If
                tNew.ImportRow(r)
                rowsToAdd.Remove(r)
            Else
                ' An untouched local row goes to tUpdate, which merges with preserveChanges False
                ' so the server values overwrite it. An edited row, or any row when keepChanges is
                ' False, goes to tNew instead.
                If keepChanges AndAlso eRow.RowState = DataRowState.Unchanged Then
                    tUpdate.ImportRow(r)
                Else
                    tNew.ImportRow(r)
                End If
            End If
        Next

        SyncLock ds.Tables(tableName)
            If tUpdate.Rows.Count > 0 Then
                ds.Tables(tableName).Merge(tUpdate, False, MissingSchemaAction.Ignore)
            End If
            If tNew.Rows.Count > 0 Then
                ' With keepChanges True, local edits survive this merge. For example, an edited
                ' row keeps its current values while its original values take the server's.
                ds.Tables(tableName).Merge(tNew, keepChanges, MissingSchemaAction.Ignore)
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Finds the highest Original RowVersion among the common rows, those with null Site_ID. Rows
    ''' with no Original version, such as newly added ones, are ignored.
    ''' </summary>
    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion((ds.Tables(tableName).AsEnumerable.Where(Function(row) row.HasVersion(DataRowVersion.Original) AndAlso (Not IsDBNull(row("RowVersion", DataRowVersion.Original))) AndAlso IsDBNull(row("Site_ID"))).Select(Function(row) row("RowVersion", DataRowVersion.Original))))
    End Function

    ''' <summary>
    ''' Works the same way as the common overload, but limited to rows whose Site_ID equals siteID.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(siteID As Guid) As Long
        Return Common.GetMaxRowVersion((ds.Tables(tableName).AsEnumerable.Where(Function(row) row.HasVersion(DataRowVersion.Original) AndAlso (Not IsDBNull(row("RowVersion", DataRowVersion.Original))) AndAlso (Not IsDBNull(row("Site_ID"))) AndAlso Equals(row("Site_ID"), siteID))).Select(Function(row) row("RowVersion", DataRowVersion.Original)))
    End Function

    Public Shared Function GetMaps(site As Global.Valvivio.Site) As IEnumerable(Of Map)
        Populate(site.ID, GetType(Map))

        ' If the schema still failed to load, the filter below cannot read Site_ID, so this
        ' returns an empty sequence.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Map)()

        ' The query is deferred, so the Map objects are created on enumeration, from the table's
        ' contents at that moment.
        Dim temp = From r As DataRow In table.Rows _
                    Where r.RowState <> DataRowState.Deleted AndAlso Equals(r("Site_ID"), site.ID) _
                    Select New Map(r, site)

        Return temp
    End Function

    Public Shared Function GetCommonCardTemplates() As IEnumerable(Of CardTemplate)
        Populate(System.Guid.Empty, GetType(CardTemplate))
        ' Returns only the common rows; Site_ID = Guid.Empty matches no site, so Populate loads
        ' just these.
        Dim templates = From r As DataRow In ds.Tables(tableName).AsEnumerable() _
                        Where r.RowState <> DataRowState.Deleted AndAlso IsDBNull(r("Site_ID")) _
                        Select New CardTemplate(r)
        Return templates
    End Function

#End Region

#Region " Methods (Public Shared) "

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Wraps the single row in an array so it uses the same Common.Save path, with the shared
    ''' adapter and the caller's transaction.
    ''' </summary>
    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        Dim rows() As DataRow = {row}
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub Add(row As DataRow)
        AddRow(row, tableName)
    End Sub

    Friend Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub
#End Region

#Region " Events (Shared) "
    ''' <summary>
    ''' MapTemplateAdded and TemplateAdded are raised by Populate for new server rows, and
    ''' TemplateDeleted for rows that disappeared; handlers run inside Populate, and TemplateDeleted
    ''' runs while the table lock is held.
    ''' </summary>
    Public Shared Event MapTemplateAdded(sender As DataRow, type As Type, siteID As System.Guid)
    Public Shared Event TemplateAdded(sender As DataRow, type As Type)
    Public Shared Event TemplateDeleted(sender As Guid, type As Type)
#End Region


End Class
End Namespace
