Imports System.Data.Common
Imports System.Data.SqlClient

Namespace DAL
''' <summary>
''' Connections, commands, adapters and parameters for SQL Server, and the one DataSet that every
''' data access class keeps its cached tables in.
''' </summary>
Friend Module Common

#Region "Shared DataSet"

    ''' <summary>
    ''' The tables of all data access classes, one per table name.
    ''' </summary>
    Public ReadOnly ds As New DataSet("Valvivio")

#End Region

#Region "Connections"

    ''' <summary>
    ''' The SQL Server edition check runs once; SoftwareRegistration clears this flag when the
    ''' licences change, so the next connection checks again.
    ''' </summary>
    Friend _dbTypeCheckRetrieved As Boolean = False
    Private _dbTypeIsValid As Boolean = False

    ''' <summary>
    ''' A new, closed connection to the database. Once the database is reachable, the edition is
    ''' checked: a full SQL Server needs the FullSQL licence, or NoLicensesAvailableException is
    ''' thrown. With multipleActiveResultSets, commands may run on the connection while a reader is
    ''' open on it.
    ''' </summary>
    Public Function GetNewConnection(Optional ByVal multipleActiveResultSets As Boolean = False) As DbConnection
        ' While the database cannot be reached the edition cannot be read; the check waits for a
        ' connection that works, and a check during which the connection failed does not count.
        If Not _dbTypeCheckRetrieved AndAlso DatabaseState.CanConnect Then
            Dim isValid As Boolean = SoftwareRegistration.DatabaseTypeIsValid
            If DatabaseState.CanConnect Then
                _dbTypeIsValid = isValid
                _dbTypeCheckRetrieved = True
            End If
        End If

        If _dbTypeCheckRetrieved AndAlso Not _dbTypeIsValid Then
            Throw New NoLicensesAvailableException(Utils.GetDataValidationResource("NoFullSQLLicense"))
        End If

        Return GetNewConnectionNoSQLServerCheck(multipleActiveResultSets)
    End Function

    ''' <summary>
    ''' A new, closed connection without the edition check, for the licence and login tables that
    ''' the check itself depends on.
    ''' </summary>
    Public Function GetNewConnectionNoSQLServerCheck(Optional ByVal multipleActiveResultSets As Boolean = False) As DbConnection
        Dim connectionString As String = ApplicationSettings.ConnectionString

        If multipleActiveResultSets Then
            Dim builder As New SqlConnectionStringBuilder(connectionString)
            builder.MultipleActiveResultSets = True
            connectionString = builder.ConnectionString
        End If

        Return New SqlConnection(connectionString)
    End Function

    ''' <summary>
    ''' Opens the connection unless it is open already. A failure is logged, marks the database
    ''' unreachable and returns False.
    ''' </summary>
    Public Function OpenConnection(ByVal connection As DbConnection) As Boolean
        If connection.State = ConnectionState.Open Then Return True

        Try
            connection.Open()
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Compares the version stored in the database with this library's major and minor version.
    ''' A newer database means this program is out of date; an older or unversioned database has
    ''' to be upgraded. Nothing is checked while the database cannot be reached.
    ''' </summary>
    Public Sub CheckDatabaseVersion()
        If Not DatabaseState.CanConnect Then Return

        Dim storedVersion As Object

        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            If Not OpenConnection(connection) Then Return

            Using command As DbCommand = GetNewCommand("SELECT TOP 1 [Version] FROM DatabaseVersion", connection, 90)
                storedVersion = command.ExecuteScalar()
            End Using
        End Using

        Dim databaseVersion As Version = Nothing
        If storedVersion Is Nothing OrElse IsDBNull(storedVersion) OrElse Not Version.TryParse(CStr(storedVersion), databaseVersion) Then
            Throw New ValvivioDatabaseVersionException
        End If

        Dim libraryVersion As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Dim required As New Version(libraryVersion.Major, libraryVersion.Minor)
        Dim stored As New Version(databaseVersion.Major, databaseVersion.Minor)

        If stored > required Then Throw New ValvivioClientOutOfDateException
        If stored < required Then Throw New ValvivioDatabaseVersionException
    End Sub

#End Region

#Region "Commands and Adapters"

    ''' <summary>
    ''' Command timeouts in seconds: 90 for the commands of the data access classes, 300 for their
    ''' deletes, which cascade through the stored procedures.
    ''' </summary>
    Public Const CommandTimeout As Integer = 90

    Public Enum CommandTimeoutValue
        [Select] = 90
        Insert = 90
        Delete = 300
    End Enum

    Public Enum CommandSource
        Code = 90
    End Enum

    Public Function GetNewCommand(Optional ByVal CommandTimeOut As Integer = 30) As DbCommand
        Return New SqlCommand() With {.CommandTimeout = CommandTimeOut}
    End Function

    Public Function GetNewCommand(ByVal commandText As String, ByVal connection As DbConnection, Optional ByVal CommandTimeOut As Integer = 30) As DbCommand
        Return New SqlCommand(commandText, DirectCast(connection, SqlConnection)) With {.CommandTimeout = CommandTimeOut}
    End Function

    ''' <summary>
    ''' Adapters leave the rows' changes pending after Update; the caller accepts them once its
    ''' transaction has committed, or rejects them after a rollback.
    ''' </summary>
    Public Function GetNewDataAdapter() As DbDataAdapter
        Return New SqlDataAdapter() With {.AcceptChangesDuringUpdate = False}
    End Function

    Public Function GetNewDataAdapter(ByVal selectCommand As DbCommand, Optional ByVal CommandTimeOut As Integer = 30) As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()
        selectCommand.CommandTimeout = CommandTimeOut
        adapter.SelectCommand = selectCommand
        Return adapter
    End Function

    Public Function GetNewDataAdapter(ByVal selectText As String, ByVal connection As DbConnection, Optional ByVal CommandTimeOut As Integer = 30) As DbDataAdapter
        Return GetNewDataAdapter(GetNewCommand(selectText, connection, CommandTimeOut), CommandTimeOut)
    End Function

#End Region

#Region "Parameters"

    Public Function CreateParameter() As DbParameter
        Return New SqlParameter()
    End Function

    ''' <summary>
    ''' A parameter bound to a source column, for the commands of a data adapter.
    ''' </summary>
    Public Function CreateParameter(ByVal ParameterName As String, ByVal DbDataType As Enums.DbDataType, ByVal Size As Integer,
                                    Optional ByVal SourceColumn As String = "",
                                    Optional ByVal SourceVersion As DataRowVersion = DataRowVersion.Current,
                                    Optional ByVal IsNullable As Boolean = False,
                                    Optional ByVal Direction As ParameterDirection = ParameterDirection.Input) As DbParameter
        Dim parameter As SqlParameter = NewParameter(ParameterName, DbDataType)
        parameter.Size = Size
        parameter.SourceColumn = SourceColumn
        parameter.SourceVersion = SourceVersion
        parameter.IsNullable = IsNullable
        parameter.Direction = Direction
        Return parameter
    End Function

    Public Function CreateParameterWithValue(ByVal ParameterName As String, ByVal DbDataType As Enums.DbDataType, ByVal Value As Object) As DbParameter
        Dim parameter As SqlParameter = NewParameter(ParameterName, DbDataType)
        parameter.Value = Value
        Return parameter
    End Function

    Public Function CreateParameterWithValue(ByVal ParameterName As String, ByVal DbDataType As Enums.DbDataType, ByVal Size As Integer, ByVal Value As Object) As DbParameter
        Dim parameter As DbParameter = CreateParameterWithValue(ParameterName, DbDataType, Value)
        parameter.Size = Size
        Return parameter
    End Function

    Public Function CreateParameterWithValue(ByVal ParameterName As String, ByVal DbDataType As Enums.DbDataType, ByVal Size As Integer, ByVal SourceColumn As String, ByVal Value As Object) As DbParameter
        Dim parameter As DbParameter = CreateParameterWithValue(ParameterName, DbDataType, Size, Value)
        parameter.SourceColumn = SourceColumn
        Return parameter
    End Function

    ''' <summary>
    ''' As CreateParameterWithValue, with Nothing sent as NULL.
    ''' </summary>
    Public Function CreateParameterCheckValue(ByVal ParameterName As String, ByVal DbDataType As Enums.DbDataType, ByVal Value As Object) As DbParameter
        Return CreateParameterWithValue(ParameterName, DbDataType, If(Value, DBNull.Value))
    End Function

    Public Function CreateParameterCheckValue(ByVal ParameterName As String, ByVal DbDataType As Enums.DbDataType, ByVal Size As Integer, ByVal Value As Object) As DbParameter
        Return CreateParameterWithValue(ParameterName, DbDataType, Size, If(Value, DBNull.Value))
    End Function

    ''' <summary>
    ''' The members of DbDataType carry the numbers of System.Data.DbType (Image and Timestamp are
    ''' both Binary); Structured and Table are SQL Server table-valued parameters.
    ''' </summary>
    Private Function NewParameter(ByVal parameterName As String, ByVal type As Enums.DbDataType) As SqlParameter
        Dim parameter As New SqlParameter()
        parameter.ParameterName = parameterName

        Select Case type
            Case Enums.DbDataType.Structured, Enums.DbDataType.Table
                parameter.SqlDbType = SqlDbType.Structured
            Case Else
                parameter.DbType = CType(type, DbType)
        End Select

        Return parameter
    End Function

#End Region

#Region "Tables and Schema"

    ''' <summary>
    ''' Reads the columns and key of the database table sourceTableName (by default the table's own
    ''' name) into table. Returns False while the database cannot be reached.
    ''' </summary>
    Public Function FillSchema(ByVal table As DataTable, Optional ByVal sourceTableName As String = Nothing) As Boolean
        If Not DatabaseState.CanConnect Then Return False

        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            If Not OpenConnection(connection) Then Return False

            Using adapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM [{0}]", If(sourceTableName, table.TableName)), connection, 90)
                SyncLock table
                    adapter.FillSchema(table, SchemaType.Source)
                End SyncLock
            End Using
        End Using

        Return True
    End Function

    ''' <summary>
    ''' The shared table tableName, created on first use with the schema of sourceTableName (by
    ''' default tableName). While the database cannot be reached the table has no columns yet, and
    ''' callers fill its schema later.
    ''' </summary>
    Public Function CreateTableAndFillSchema(ByVal tableName As String, Optional ByVal sourceTableName As String = Nothing) As DataTable
        Dim table As DataTable

        SyncLock ds
            If ds.Tables.Contains(tableName) Then Return ds.Tables(tableName)
            table = ds.Tables.Add(tableName)
        End SyncLock

        FillSchema(table, sourceTableName)
        Return table
    End Function

#End Region

#Region "Rows"

    ''' <summary>
    ''' A new detached row of the shared table, with a new ID when the table has a Guid ID column,
    ''' and the given column/value pairs set. Returns Nothing when the schema cannot be read.
    ''' </summary>
    Public Function CreateRow(ByVal tableName As String, ByVal ParamArray columnsAndValues() As Object) As DataRow
        Dim table As DataTable = ds.Tables(tableName)
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

        Dim row As DataRow = table.NewRow()

        If table.Columns.Contains("ID") AndAlso table.Columns("ID").DataType Is GetType(Guid) Then
            row("ID") = Guid.NewGuid
        End If

        For index As Integer = 0 To columnsAndValues.Length - 2 Step 2
            row(CStr(columnsAndValues(index))) = columnsAndValues(index + 1)
        Next

        Return row
    End Function

    ''' <summary>
    ''' Adds a detached row to the shared table; a row already in a table is left where it is.
    ''' With checkForExisting, a row whose key is already in the table is not added.
    ''' </summary>
    Public Sub AddRow(ByVal row As DataRow, ByVal tableName As String, Optional ByVal checkForExisting As Boolean = False)
        If row.RowState <> DataRowState.Detached Then Return

        Dim table As DataTable = ds.Tables(tableName)

        SyncLock table
            If checkForExisting AndAlso table.PrimaryKey.Length > 0 AndAlso
               table.Rows.Contains(table.PrimaryKey.Select(Function(column) row(column.ColumnName)).ToArray()) Then
                Return
            End If

            table.Rows.Add(row)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Marks the row deleted; a row never added to its table is simply dropped.
    ''' </summary>
    Public Sub DeleteRow(ByVal row As DataRow)
        If row.RowState = DataRowState.Detached OrElse row.RowState = DataRowState.Deleted Then Return

        SyncLock row.Table
            row.Delete()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes the row through the adapter inside the transaction. The change stays pending until
    ''' AcceptChanges. Returns the number of rows written.
    ''' </summary>
    Public Function Save(ByVal row As DataRow, ByVal adapter As DbDataAdapter, ByVal transaction As DbTransaction) As Integer
        Return Save(New DataRow() {row}, adapter, transaction)
    End Function

    Public Function Save(ByVal rows() As DataRow, ByVal adapter As DbDataAdapter, ByVal transaction As DbTransaction) As Integer
        If rows.Length = 0 Then Return 0

        SyncLock adapter
            SetupCommands(adapter, transaction)
            Try
                Return adapter.Update(rows)
            Finally
                ClearCommands(adapter)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes the row through the adapter on an open connection, outside any transaction.
    ''' </summary>
    Public Function Save(ByVal row As DataRow, ByVal adapter As DbDataAdapter, ByVal connection As DbConnection) As Integer
        SyncLock adapter
            SetupCommands(adapter, connection)
            Try
                Return adapter.Update(New DataRow() {row})
            Finally
                ClearCommands(adapter)
            End Try
        End SyncLock
    End Function

    Public Sub AcceptChanges(ByVal row As DataRow)
        If row.RowState = DataRowState.Detached Then Return

        SyncLock row.Table
            row.AcceptChanges()
        End SyncLock
    End Sub

    Public Sub AcceptChanges(ByVal rows() As DataRow)
        For Each row As DataRow In rows
            AcceptChanges(row)
        Next
    End Sub

    ''' <summary>
    ''' Restores the row's last accepted values; an added row leaves its table.
    ''' </summary>
    Public Sub RejectChanges(ByVal row As DataRow)
        If row.RowState = DataRowState.Detached Then Return

        SyncLock row.Table
            row.RejectChanges()
        End SyncLock
    End Sub

    ''' <summary>
    ''' True when the column's value was changed locally since the row was loaded; every column of
    ''' a row with no loaded values counts as changed.
    ''' </summary>
    Public Function ColumnWasChanged(ByVal row As DataRow, ByVal column As DataColumn) As Boolean
        If Not row.HasVersion(DataRowVersion.Original) Then Return True
        If Not row.HasVersion(DataRowVersion.Current) Then Return False
        Return Not Object.Equals(row(column, DataRowVersion.Original), row(column, DataRowVersion.Current))
    End Function

#End Region

#Region "Row Versions"

    ''' <summary>
    ''' The highest RowVersion, as loaded from the database, among the rows of the shared table.
    ''' </summary>
    Public Function GetMaxRowVersion(ByVal tableName As String) As Long
        Return GetMaxRowVersion(ds.Tables(tableName).Rows.Cast(Of DataRow)())
    End Function

    ''' <summary>
    ''' The highest loaded RowVersion among the rows of the shared table whose column holds value.
    ''' </summary>
    Public Function GetMaxRowVersion(ByVal tableName As String, ByVal columnName As String, ByVal value As Object) As Long
        Return GetMaxRowVersion(From row As DataRow In ds.Tables(tableName).Rows.Cast(Of DataRow)()
                                Where row.HasVersion(DataRowVersion.Original) AndAlso Object.Equals(row(columnName, DataRowVersion.Original), value))
    End Function

    ''' <summary>
    ''' The highest RowVersion the rows had when loaded, read as a big-endian number; rows added
    ''' since have none and are skipped. Returns 0 when no row has one.
    ''' </summary>
    Public Function GetMaxRowVersion(ByVal rows As IEnumerable(Of DataRow)) As Long
        Dim maxVersion As Long = 0

        For Each row As DataRow In rows.ToArray()
            Dim version As Long = RowVersionToLong(row)
            If version > maxVersion Then maxVersion = version
        Next

        Return maxVersion
    End Function

    ''' <summary>
    ''' The highest of the RowVersion values as loaded, each read as a big-endian number. Returns 0
    ''' when there is none.
    ''' </summary>
    Public Function GetMaxRowVersion(ByVal rowVersions As IEnumerable(Of Object)) As Long
        Dim maxVersion As Long = 0

        For Each value As Object In rowVersions.ToArray()
            Dim version As Long = RowVersionToLong(value)
            If version > maxVersion Then maxVersion = version
        Next

        Return maxVersion
    End Function

    ''' <summary>
    ''' The row's RowVersion as loaded, read as a big-endian number, or 0 when it has none.
    ''' </summary>
    Friend Function RowVersionToLong(ByVal row As DataRow) As Long
        If Not row.HasVersion(DataRowVersion.Original) OrElse Not row.Table.Columns.Contains("RowVersion") Then Return 0

        Return RowVersionToLong(row("RowVersion", DataRowVersion.Original))
    End Function

    Private Function RowVersionToLong(ByVal value As Object) As Long
        If IsDBNull(value) Then Return 0

        Dim bytes As Byte() = DirectCast(value, Byte())
        Dim result As Long = 0
        For Each b As Byte In bytes
            result = (result << 8) Or b
        Next
        Return result
    End Function

#End Region

End Module
End Namespace
