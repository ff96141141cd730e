' Manages a pool of license records in the AvailableLicenses table: finding one for an owner,
' claiming it by writing owner, workstation, software name and assignment date, and releasing it
' by nulling those four columns. GetAvailableLicense reads into a cloned table, merges the result
' into the shared cached table and returns the cached row, which Claim then edits and writes back
' inside a caller's transaction. The Claim and Release wrappers for panels and logins chain lookup
' and claim or release. Their parameterless versions open their own connection and transaction and
' commit or roll back. Count and availability queries read the table directly. A failed connection
' open is logged and sets DatabaseState.CanConnect to False, which makes later calls return early.
Imports Valvivio.DAL
Imports Valvivio.DAL.Common
Imports Valvivio.DAL.Utils
Imports Valvivio.DAL.ErrorManagement
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.Enums
Imports System.Data.Common

Namespace DAL
Friend Class AvailableLicenses

#Region "Member Data"
    ''' <summary>
    ''' Names the shared schema table and the rows made by Create, and is the key used to find the
    ''' table in ds when saving.
    ''' </summary>
    Private Shared tableName As String = "AvailableLicenses"
    ''' <summary>
    ''' When False, the lookup for Basic-family types no longer reuses a row already assigned to the
    ''' same owner, workstation and software, and only hands out rows whose DateAssigned is null.
    ''' </summary>
    Public Shared Property RecycleLogins() As Boolean = True
    Public Shared Event AvailableLicensesAdded(ByVal row As DataRow)
    Public Shared Event AvailableLicensesRemoved(ByVal id As Guid)
    Public Shared Event ModifiedAvailableLicensesRemoved(ByVal id As DataRow)
#End Region 'Member Data - examples of what to put here: mostly ds's, data adapters, datarows and datatables

#Region "Data Access"

    ''' <summary>
    ''' Built once when the class is first used and reused by every Save, so its commands and
    ''' parameter mappings apply to all rows this class saves.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateAvailableLicensesDataAdapter()
    ''' <summary>
    ''' Shared cache that every found license row is merged into. Rows.Find in GetAvailableLicense
    ''' needs this table to have a primary key on ID, so the schema fill has to supply one.
    ''' </summary>
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)
    ''' <summary>
    ''' Selects the whole table. Inserts and updates go through stored procedures whose parameters
    ''' take values from the row's Current version, matched by column name, so column names in the
    ''' table must match these source columns.
    ''' </summary>
    Private Shared Function CreateAvailableLicensesDataAdapter() As DbDataAdapter
        Dim result As DbDataAdapter = GetNewDataAdapter
        Dim da_Select, da_Update, da_Insert, da_Delete As DbCommand
        da_Select = GetNewCommand(90) 'select
        da_Update = GetNewCommand(90) 'update
        da_Insert = GetNewCommand(90) 'insert
        da_Delete = GetNewCommand(90) 'delete
        '
        da_Select.CommandText = "SELECT [AvailableLicenses].* FROM [AvailableLicenses] "
        da_Select.Connection = GetNewConnectionNoSQLServerCheck()
        result.SelectCommand = da_Select 'assign the select command to the adapter
        '
        da_Insert.CommandText = "InsertAvailableLicenses"
        da_Insert.CommandType = CommandType.StoredProcedure
        ' The insert sends every column, including ID and LicenseType, so a new row must have its
        ' ID and type set before Save.
        da_Insert.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da_Insert.Parameters.Add(CreateParameter("@License_ID", DbDataType.UniqueIdentifier, 16, "License_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da_Insert.Parameters.Add(CreateParameter("@LicenseType", DbDataType.Int, 4, "LicenseType", DataRowVersion.Current, False, ParameterDirection.Input))
        da_Insert.Parameters.Add(CreateParameter("@Owner_ID", DbDataType.UniqueIdentifier, 16, "Owner_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da_Insert.Parameters.Add(CreateParameter("@WorkStation", DbDataType.NVarChar, 255, "WorkStation", DataRowVersion.Current, False, ParameterDirection.Input))
        da_Insert.Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, ParameterDirection.Input))

        da_Insert.Parameters.Add(CreateParameter("@DateAssigned", DbDataType.DateTime, 8, "DateAssigned", DataRowVersion.Current, False, ParameterDirection.Input))
        da_Insert.Connection = GetNewConnectionNoSQLServerCheck
        result.InsertCommand = da_Insert
        '
        da_Update.CommandText = "UpdateAvailableLicenses"
        da_Update.CommandType = CommandType.StoredProcedure
        da_Update.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da_Update.Parameters.Add(CreateParameter("@Owner_ID", DbDataType.UniqueIdentifier, 16, "Owner_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da_Update.Parameters.Add(CreateParameter("@WorkStation", DbDataType.NVarChar, 255, "WorkStation", DataRowVersion.Current, False, ParameterDirection.Input))
        da_Update.Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, ParameterDirection.Input))
        da_Update.Parameters.Add(CreateParameter("@DateAssigned", DbDataType.DateTime, 8, "DateAssigned", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Identifies the record to update by the row's current ID value.
        da_Update.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        result.UpdateCommand = da_Update
        '
        da_Delete.CommandText = "UPDATE AvailableLicenses SET [Owner_ID] = null, [WorkStation] = null, [SoftwareName] = null, [DateAssigned] = null WHERE  [ID] = @Original_ID "
        da_Delete.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        result.DeleteCommand = da_Delete
        '
        Return result
    End Function
#End Region 'Data Access




#Region "Public Interface"

    ''' <summary>
    ''' Uses the machine name of the principal's software connection as the workstation to match and
    ''' record.
    ''' </summary>
    Public Shared Function GetAvailableLogInLicense(ByVal currentValvivioOwner As ValvivioPrincipal) As AssignablePrincpalLicense
        Return GetAvailableLogInLicense(currentValvivioOwner, currentValvivioOwner.SoftwareConnection.MachineName)
    End Function

    ''' <summary>
    ''' Finds a Basic-family row and claims it in its own transaction. It returns a license only if
    ''' the row ends up with an owner. Claim sets Owner_ID back to DBNull when its update matches no
    ''' record, so the final check drops a failed claim. For example, if the owner already holds a
    ''' row on this machine with this software, that row is found first and re-stamped with a new
    ''' date.
    ''' </summary>
    Public Shared Function GetAvailableLogInLicense(ByVal currentValvivioOwner As ValvivioPrincipal, machineName As String) As AssignablePrincpalLicense
        Dim availableLicenseRow As DataRow = Nothing
        ' A Nothing owner or a database already marked unreachable returns Nothing without any
        ' query.
        If DatabaseState.CanConnect AndAlso Not currentValvivioOwner Is Nothing Then

            ' Passing no transaction makes the lookup open its own connections, so the search runs
            ' outside the claim transaction below.
            availableLicenseRow = GetAvailableLicense(currentValvivioOwner.ID, LicenseType.Basic, Nothing, machineName)
            If Not availableLicenseRow Is Nothing Then
                Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                    Try
                        ' An open failure marks the database unreachable so that later calls skip
                        ' their queries.
                        connection.Open()
                    Catch ex As Exception
                        LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return Nothing
                    End Try
                    ' Claim builds its command from transaction.Connection, so it must be given a
                    ' live transaction on an open connection.
                    Using transaction As DbTransaction = connection.BeginTransaction
                        If Claim(availableLicenseRow, currentValvivioOwner.ID, transaction, GetResource("NoAvailableClientLicenses"), machineName) Then
                            transaction.Commit()
                        Else
                            transaction.Rollback()
                        End If
                    End Using
                End Using
            End If
            ' Rechecks Owner_ID instead of the Claim result, so a row that stayed unowned after a
            ' failed claim yields Nothing.
            If (Not availableLicenseRow Is Nothing) AndAlso Not IsDBNull(availableLicenseRow.Item("Owner_ID")) Then
                Return New AssignablePrincpalLicense(availableLicenseRow, currentValvivioOwner)
            End If
        End If
        Return Nothing
    End Function




    'These methods are temp until we have a graphical way of 
    'managing the available licenses


    Public Shared Function ClaimReverseNetworkLicense(ByVal parent As Global.Valvivio.Panel, ByVal row As DataRow, ByVal transaction As DbTransaction) As DataRow
        ' With no row passed, it looks one up inside the caller's transaction, preferring a row
        ' this panel already owns and otherwise any unassigned reverse-network row. Finding none
        ' throws NoLicensesAvailableException. The claim records the local machine name.
        If row Is Nothing Then
            row = GetAvailableLicense(parent.ID, LicenseType.ReverseNetworkSingle, transaction)
        End If
        If Not row Is Nothing Then
            Claim(row, parent.ID, transaction, GetResource("NoAvailableReverseNetworkLicenses"), Environment.MachineName)
        Else
            Throw New NoLicensesAvailableException(GetResource("NoAvailableReverseNetworkLicenses"))
        End If
        Return row
    End Function
    Public Shared Function ClaimReverseNetworkLicense(ByVal parent As Global.Valvivio.Panel, ByVal transaction As DbTransaction) As AssignableReverseNetworkLicense
        ' The row overload either returns a row or throws, so the result here is wrapped together
        ' with the panel as its parent.
        Dim result As DataRow = ClaimReverseNetworkLicense(parent, Nothing, transaction)
        If Not result Is Nothing Then
            Return New AssignableReverseNetworkLicense(result, parent)
        End If
        Return Nothing
    End Function

    Public Shared Function ReleaseReverseNetwork(ByVal parent As Global.Valvivio.Panel, ByVal row As DataRow, ByVal transaction As DbTransaction) As DataRow
        ' The lookup may fall back to an unassigned row when the panel owns none. If no row is
        ' found at all, Release throws ArgumentNullException.
        If row Is Nothing Then
            row = GetAvailableLicense(parent.ID, LicenseType.ReverseNetworkSingle, transaction)
        End If
        Release(row, transaction)
        Return row
    End Function

    Public Shared Function ReleaseReverseNetwork(ByVal parent As Global.Valvivio.Panel, ByVal transaction As DbTransaction) As AssignableReverseNetworkLicense
        ' Unlike the row overload, finding no row returns Nothing instead of passing Nothing to
        ' Release.
        Dim row As DataRow = GetAvailableLicense(parent.ID, LicenseType.ReverseNetworkSingle, transaction)
        If Not row Is Nothing Then
            Release(row, transaction)
            Return New AssignableReverseNetworkLicense(row, parent)
        End If
        Return Nothing
    End Function


    Public Shared Function ClaimEnterpriseLockoutLicense(ByVal parent As Global.Valvivio.Panel, ByVal row As DataRow, ByVal transaction As DbTransaction) As DataRow
        ' Same flow as the reverse-network claim, using the enterprise type family and messages
        ' from the data-validation resources.
        If row Is Nothing Then
            row = GetAvailableLicense(parent.ID, LicenseType.EnterpriseSingleClient, transaction)
        End If
        If Not row Is Nothing Then
            Claim(row, parent.ID, transaction, GetDataValidationResource("NoAvailableEnterpriseLockoutLicenses"), Environment.MachineName)
        Else
            Throw New NoLicensesAvailableException(GetDataValidationResource("NoAvailableEnterpriseLockoutLicenses"))
        End If
        Return row
    End Function

    Public Shared Function ClaimEnterpriseLockoutLicense(ByVal parent As Global.Valvivio.Panel, ByVal transaction As DbTransaction) As AssignableEnterpriseLicense
        ' Wraps the claimed row as an enterprise license parented to the panel.
        Dim result As DataRow = ClaimEnterpriseLockoutLicense(parent, Nothing, transaction)
        If Not result Is Nothing Then
            Return New AssignableEnterpriseLicense(result, parent)
        End If
        Return Nothing
    End Function
    Public Shared Function ReleaseEnterpriseLockout(ByVal parent As Global.Valvivio.Panel, ByVal row As DataRow, ByVal transaction As DbTransaction) As DataRow
        ' With no row passed, it uses the same lookup as the claim: a row the panel owns, or else
        ' an unassigned one.
        If row Is Nothing Then
            row = GetAvailableLicense(parent.ID, LicenseType.EnterpriseSingleClient, transaction)
        End If
        Release(row, transaction)
        Return row
    End Function

    Public Shared Function ReleaseEnterpriseLockout(ByVal parent As Global.Valvivio.Panel, ByVal transaction As DbTransaction) As AssignableEnterpriseLicense
        ' Returns Nothing when no enterprise row is found, and otherwise releases it and wraps it
        ' for the panel.
        Dim row As DataRow = GetAvailableLicense(parent.ID, LicenseType.EnterpriseSingleClient, transaction)
        If Not row Is Nothing Then
            Release(row, transaction)
            Return New AssignableEnterpriseLicense(row, parent)
        End If
        Return Nothing
    End Function

    Public Shared Function EnterpriseHardwareLicenseIsAvailable() As Boolean
        ' Treats a row as free when DateAssigned is null, the same test used by the unassigned
        ' lookup in GetAvailableLicense. HasRows answers without reading the row.
        If Not DatabaseState.CanConnect Then Return False
        Dim sb As String = "SELECT TOP 1 [AvailableLicenses].* FROM   [AvailableLicenses] " & _
            "Where  [DateAssigned] IS NULL AND (LicenseType = 12 Or LicenseType = 13 Or LicenseType=14)"
        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand(sb, connection, 90)
                Try
                    ' An open failure is logged, marks the database unreachable and reports no
                    ' license available.
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return False
                End Try
                Using reader As DbDataReader = command.ExecuteReader()
                    If reader.HasRows Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Counts every row in the enterprise family whether assigned or not. Subtracting
    ''' NumEnterpriseLockoutLicensesUsed gives the free count, because Claim and Release set and
    ''' clear Owner_ID and DateAssigned together.
    ''' </summary>
    Public Shared Function NumEnterpriseLockoutLicensesTotal() As Integer
        Dim result As Integer = 0
        ' Type codes come from the enum values, so the query follows any renumbering of
        ' LicenseType.
        Dim query As String = "Select Count(*) From [AvailableLicenses] " & _
            String.Format( _
                "Where LicenseType = {0} OR LicenseType = {1} OR LicenseType = {2} ", _
                CInt(LicenseType.EnterpriseSingleClient).ToString, _
                CInt(LicenseType.EnterpriseFivePackClient).ToString, _
                CInt(LicenseType.EnterpriseTenPackClient).ToString
            )
        Using connection As DbConnection = GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                ' An unreachable database yields 0, which callers cannot tell apart from an empty
                ' table.
                Return 0
            End Try
            Using command As DbCommand = GetNewCommand(query, connection, 90)
                Using reader As DbDataReader = command.ExecuteReader
                    If reader.Read Then
                        ' The COUNT value is converted implicitly to Integer, and an empty table
                        ' still returns one row holding 0.
                        result = reader.GetValue(0)
                    End If
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Counts enterprise-family rows that have an owner, which is the used half of the total above.
    ''' </summary>
    Public Shared Function NumEnterpriseLockoutLicensesUsed() As Integer
        Dim result As Integer = 0
        Dim query As String = "Select Count(*) From [AvailableLicenses] " & _
            String.Format( _
                "Where (LicenseType = {0} OR LicenseType = {1} OR LicenseType = {2}) AND NOT(Owner_ID IS null) ", _
                CInt(LicenseType.EnterpriseSingleClient).ToString, _
                CInt(LicenseType.EnterpriseFivePackClient).ToString, _
                CInt(LicenseType.EnterpriseTenPackClient).ToString
            )
        Using connection As DbConnection = GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return 0
            End Try
            Using command As DbCommand = GetNewCommand(query, connection, 90)
                Using reader As DbDataReader = command.ExecuteReader
                    If reader.Read Then
                        result = reader.GetValue(0)
                    End If
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Counts all reverse-network-family rows, assigned or not, for comparison with
    ''' ReverseNetworkLicensesUsed.
    ''' </summary>
    Public Shared Function NumReverseNetworkLicensesTotal() As Integer
        Dim result As Integer = 0
        Dim query As String = "Select Count(*) From [AvailableLicenses] " & _
            String.Format( _
                "Where LicenseType = {0} OR LicenseType = {1} OR LicenseType = {2} ", _
                CInt(LicenseType.ReverseNetworkSingle).ToString, _
                CInt(LicenseType.ReverseNetworkFivePack).ToString, _
                CInt(LicenseType.ReverseNetworkTenPack).ToString
            )
        Using connection As DbConnection = GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return 0
            End Try
            Using command As DbCommand = GetNewCommand(query, connection, 90)
                Using reader As DbDataReader = command.ExecuteReader
                    If reader.Read Then
                        result = reader.GetValue(0)
                    End If
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Counts reverse-network-family rows with a non-null Owner_ID. It returns 0 when the
    ''' connection cannot be opened.
    ''' </summary>
    Public Shared Function ReverseNetworkLicensesUsed() As Integer
        Dim result As Integer = 0
        Dim query As String = "Select Count(*) From [AvailableLicenses] " & _
            String.Format( _
                "Where (LicenseType = {0} OR LicenseType = {1} OR LicenseType = {2}) AND NOT(Owner_ID IS null)", _
                CInt(LicenseType.ReverseNetworkSingle).ToString, _
                CInt(LicenseType.ReverseNetworkFivePack).ToString, _
                CInt(LicenseType.ReverseNetworkTenPack).ToString
            )
        Using connection As DbConnection = GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return 0
            End Try
            Using command As DbCommand = GetNewCommand(query, connection, 90)
                Using reader As DbDataReader = command.ExecuteReader
                    If reader.Read Then
                        result = reader.GetValue(0)
                    End If
                End Using
            End Using
        End Using
        Return result
    End Function


    ''' <summary>
    ''' Uses this machine's name as the workstation to match.
    ''' </summary>
    Private Shared Function GetAvailableLicense(ByVal ownerID As System.Guid, ByVal type As LicenseType, ByVal transaction As DbTransaction) As DataRow
        Return GetAvailableLicense(ownerID, type, transaction, Environment.MachineName)
    End Function

    ''' <summary>
    ''' Runs up to two TOP 1 queries. The first looks for a row already tied to the owner; only if
    ''' it finds none does the second take any row with a null DateAssigned. Returns Nothing when
    ''' the database is marked unreachable, an open fails or both queries are empty.
    ''' </summary>
    Private Shared Function GetAvailableLicense(ByVal ownerID As System.Guid, ByVal type As LicenseType, ByVal transaction As DbTransaction, machineName As String) As DataRow
        Dim result As DataRow = Nothing
        If DatabaseState.CanConnect Then
            'This function gets certain licenses from the available licenses table that have not been assigned to a panel yet.
            'A panel has to be created first in order to have a parent panel ID to assign to the license.
            '
            'It also retrieves Licenses that have been assigned to the parent already regardless of the workstation
            'that may be using it.  This is to allow for envirnments that recycle usernames across workstations
            Dim query As String = "SELECT TOP 1 [AvailableLicenses].* FROM [AvailableLicenses] "
            Dim wherePreAssigned As String = ""
            Dim whereUnassigned As String = ""

            ' Any type outside the three families throws ArgumentException before the database is
            ' touched.
            Select Case type
                Case LicenseType.EnterpriseSingleClient, _
                     LicenseType.EnterpriseFivePackClient, _
                     LicenseType.EnterpriseTenPackClient
                    ' The enterprise and reverse-network families match on Owner_ID alone, so a
                    ' panel finds its own license from any workstation or application.
                    wherePreAssigned = "Where [Owner_ID] = @Owner_ID AND (LicenseType = 12 Or LicenseType = 13 Or LicenseType=14)"
                    whereUnassigned = "Where [DateAssigned] IS NULL AND (LicenseType = 12 Or LicenseType = 13 Or LicenseType=14)"
                Case LicenseType.ReverseNetworkSingle, _
                        LicenseType.ReverseNetworkFivePack, _
                        LicenseType.ReverseNetworkTenPack
                    wherePreAssigned = "Where [Owner_ID] = @Owner_ID AND (LicenseType = 15 Or LicenseType = 16 Or LicenseType=17)"
                    whereUnassigned = "Where [DateAssigned] IS NULL AND (LicenseType = 15 Or LicenseType = 16 Or LicenseType=17)"
                Case LicenseType.Basic, _
                        LicenseType.Enterprise, _
                        LicenseType.AdditionalSingleClient, _
                        LicenseType.AdditionalFivePackClient, _
                        LicenseType.AdditionalTenPackClient
                    ' Basic-family rows match only when owner, software name and workstation all
                    ' equal the current ones. For example, the same owner on a different machine
                    ' falls through to an unassigned row.
                    wherePreAssigned = "Where [Owner_ID] = @Owner_ID AND [SoftwareName] = @SoftwareName AND [Workstation] = @Workstation AND " & _
                    " (LicenseType = 0 Or LicenseType = 1 Or LicenseType = 9 OR LicenseType = 10 OR LicenseType = 11)"
                    whereUnassigned = _
                    "Where [DateAssigned] IS NULL AND " & _
                    "(LicenseType = 0 Or LicenseType = 1 Or LicenseType = 9 OR LicenseType = 10 OR LicenseType = 11)"

                    ' With recycling off, both phases run the same unassigned query, so the second
                    ' phase only repeats an empty search.
                    If Not RecycleLogins Then
                        wherePreAssigned = whereUnassigned
                    End If
                Case Else
                    Throw New ArgumentException("Cannot retrieve licenses for this type", "type")
            End Select
            '
            Dim clonedTable As DataTable = table.Clone
            Dim id As Guid
            ' Without a transaction, each phase opens its own connection and closes it when its
            ' Using block ends.
            If transaction Is Nothing Then
                Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                    'This will get all the row in the available license tables that have been assigned
                    'to the login name or the workstation name
                    Using command As DbCommand = GetNewCommand(String.Format("{0} {1}", query, wherePreAssigned), connection, 90)
                        command.Parameters.Add(CreateParameter("@Owner_ID", DbDataType.UniqueIdentifier, 16, "Owner_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                        command.Parameters.Add(CreateParameter("@WorkStation", DbDataType.NVarChar, 15, "WorkStation", DataRowVersion.Current, False, ParameterDirection.Input))
                        command.Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, ParameterDirection.Input))
                        command.Parameters("@Owner_ID").Value = ownerID
                        command.Parameters("@WorkStation").Value = machineName
                        command.Parameters("@SoftwareName").Value = ApplicationSettings.ApplicationName
                        Using adapter As DbDataAdapter = GetNewDataAdapter()
                            adapter.SelectCommand = command
                            Try
                                connection.Open()
                            Catch ex As Exception
                                LogError(ex.ToString)
                                DatabaseState.CanConnect = False
                                Return Nothing
                            End Try
                            ' TOP 1 means Fill adds at most one row.
                            adapter.Fill(clonedTable)
                        End Using
                    End Using
                End Using
                'This gets all the available rows in the available license tables that have never been assigned
                'to anyone
                If clonedTable.Rows.Count = 0 Then
                    ' The unassigned query has no parameter markers, so this command needs no
                    ' parameters.
                    Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                        Using adapter As DbDataAdapter = GetNewDataAdapter()
                            Using command As DbCommand = GetNewCommand(String.Format("{0} {1}", query, whereUnassigned), connection, 90)
                                adapter.SelectCommand = command
                                Try
                                    connection.Open()
                                Catch ex As Exception
                                    LogError(ex.ToString)
                                    DatabaseState.CanConnect = False
                                    Return Nothing
                                End Try
                                adapter.Fill(clonedTable)
                            End Using
                        End Using
                    End Using
                End If
            Else
                ' With a transaction, the command runs on the transaction's connection, which must
                ' already be open, so the lookup sees uncommitted changes made earlier in that
                ' transaction.
                Dim command As DbCommand = transaction.Connection.CreateCommand
                command.CommandText = String.Format("{0} {1}", query, wherePreAssigned)
                command.Parameters.Add(CreateParameter("@Owner_ID", DbDataType.UniqueIdentifier, 16, "Owner_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters.Add(CreateParameter("@WorkStation", DbDataType.NVarChar, 15, "WorkStation", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters("@Owner_ID").Value = ownerID
                command.Parameters("@WorkStation").Value = machineName
                command.Parameters("@SoftwareName").Value = ApplicationSettings.ApplicationName
                command.Transaction = transaction
                Using adapter As DbDataAdapter = GetNewDataAdapter()
                    adapter.SelectCommand = command
                    adapter.Fill(clonedTable)
                End Using
                If clonedTable.Rows.Count = 0 Then
                    ' The same command is reused with new text. The leftover parameters are not
                    ' referenced by the unassigned query.
                    command.CommandText = String.Format("{0} {1}", query, whereUnassigned)
                    command.Transaction = transaction
                    Using adapter As DbDataAdapter = GetNewDataAdapter()
                        adapter.SelectCommand = command
                        adapter.Fill(clonedTable)
                    End Using
                End If
            End If
            ' Merge matches rows by primary key, so a row already cached takes on the fresh
            ' database values instead of being duplicated. Find then returns the shared table's
            ' row rather than the clone's, which is why the clone can be disposed.
            If clonedTable.Rows.Count > 0 Then
                id = clonedTable.Rows(0)("ID")
                table.Merge(clonedTable)
                result = table.Rows.Find(id)
            End If
            clonedTable.Dispose()
        End If
        Return result
    End Function

    Public Shared Function Claim(ByVal row As DataRow, ByVal parentID As Guid, ByVal transaction As DbTransaction, ByVal licenseExMessage As String, machineName As String) As Boolean
        ' Records the application name from ApplicationSettings as the software name.
        Return Claim(row, parentID, transaction, licenseExMessage, ApplicationSettings.ApplicationName, machineName)
    End Function

    ''' <summary>
    ''' Writes the assignment into the row first and then sends an UPDATE built from those values,
    ''' so the cache and the database carry the same owner, workstation, software and date. The date
    ''' is converted to UTC. The WHERE clause matches on ID alone, so a row already owned is
    ''' overwritten, which is what lets the pre-assigned lookup re-claim a row.
    ''' </summary>
    Public Shared Function Claim(ByVal row As DataRow, ByVal parentID As Guid, ByVal transaction As DbTransaction, ByVal licenseExMessage As String, applicationName As String, machineName As String) As Boolean
        If DatabaseState.CanConnect Then
            ' A Nothing row returns False without touching the database. Any other row needs a
            ' non-Nothing transaction.
            If Not row Is Nothing Then
                row.Item("Owner_ID") = parentID
                row.Item("WorkStation") = machineName
                row.Item("SoftwareName") = applicationName
                row.Item("DateAssigned") = ConvertDateToUTCDate(Now)

                Dim command As DbCommand = transaction.Connection.CreateCommand
                command.CommandText = "UPDATE AvailableLicenses SET " & _
                "   [Owner_ID] = @" & _
                "Owner_ID, " & _
                "[WorkStation] = @WorkStation, " & _
                "[SoftwareName] = @SoftwareName, " & _
                "[DateAssigned] = @DateAssigned " & _
                "WHERE  [ID] = @Original_ID "

                command.Parameters.Add(CreateParameter("@Owner_ID", DbDataType.UniqueIdentifier, 16, "Owner_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters.Add(CreateParameter("@WorkStation", DbDataType.NVarChar, 15, "WorkStation", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters.Add(CreateParameter("@DateAssigned", DbDataType.DateTime, 8, "DateAssigned", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters("@Owner_ID").Value = row.Item("Owner_ID")
                command.Parameters("@WorkStation").Value = row.Item("WorkStation")
                command.Parameters("@SoftwareName").Value = row.Item("SoftwareName")
                command.Parameters("@DateAssigned").Value = row.Item("DateAssigned")
                command.Parameters("@Original_ID").Value = row.Item("ID")

                command.Transaction = transaction
                Try
                    ' Zero affected records means no record with this ID exists. The row's
                    ' assignment is cleared in memory and the thrown exception is caught and
                    ' logged below, so callers only see False.
                    If command.ExecuteNonQuery() = 0 Then
                        row.Item("Owner_ID") = DBNull.Value
                        row.Item("WorkStation") = DBNull.Value
                        row.Item("SoftwareName") = DBNull.Value
                        row.Item("DateAssigned") = DBNull.Value
                        Throw New NoLicensesAvailableException(licenseExMessage)
                    Else
                        Return True
                    End If
                Catch ex As Exception
                    LogError(ex.ToString)
                End Try
            End If
        End If
        Return False
    End Function

    Public Shared Function Release(ByVal row As DataRow, ByVal transaction As DbTransaction) As Boolean
        ' Both arguments are required here. The version without a transaction checks the database
        ' state before checking the row.
        If row Is Nothing Then Throw New ArgumentNullException("row")
        If transaction Is Nothing Then Throw New ArgumentNullException("transaction")
        ' Only the database record is cleared. The in-memory row keeps its assigned values, and
        ' only its ID is read.
        Dim query As String = "UPDATE AvailableLicenses SET " & _
           "   [Owner_ID] = null, " & _
           "[WorkStation] = null, " & _
           "[SoftwareName] = null, " & _
            "[DateAssigned] = null " & _
           "WHERE  [ID] = @Original_ID "
        Using command As DbCommand = GetNewCommand(query, transaction.Connection, 90)
            command.Parameters.Add(CreateParameterWithValue("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", row("ID")))
            command.Transaction = transaction
            Try
                ' Returns False when no record matched the ID or when the command failed. Failures
                ' are logged but do not roll back the transaction; that is left to the caller.
                If command.ExecuteNonQuery() = 0 Then Return False
            Catch ex As Exception
                LogError(ex.ToString)
                Return False
            End Try
        End Using
        Return True
    End Function

    Public Shared Sub ReleaseAll()
        ' Clears the assignment of every record in one statement, with no transaction and no
        ' change to the cached rows.
        If Not DatabaseState.CanConnect Then Return
        Dim query As String = "UPDATE AvailableLicenses SET Owner_ID = NULL, WorkStation = NULL, SoftwareName = NULL, DateAssigned = NULL"
        Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return
            End Try
            Try
                Using command As DbCommand = GetNewCommand(query, connection, 90)
                    ' A failing update is logged only, and the caller is not told whether it
                    ' worked.
                    command.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                LogError(ex.ToString)
            End Try
        End Using
    End Sub

    Public Shared Function Release(ByVal row As DataRow) As Boolean
        ' An unreachable database returns False even for a Nothing row, before the argument check
        ' runs.
        If Not DatabaseState.CanConnect Then Return False
        If row Is Nothing Then Throw New ArgumentNullException("row")
        Using connection As DbConnection = GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return False
            End Try
            ' Commits only when the transactional Release reports success, so a zero-match or
            ' failed update leaves nothing applied.
            Using transaction As DbTransaction = connection.BeginTransaction
                If Release(row, transaction) Then
                    transaction.Commit()
                    Return True
                Else
                    transaction.Rollback()
                    Return False
                End If
            End Using
        End Using
    End Function


    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        ' A Nothing row is ignored.
        If row Is Nothing Then Return
        Common.DeleteRow(row)
    End Sub

    Public Shared Function Create() As DataRow
        ' The new row comes from CreateRow using this table name and starts out detached.
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        If row Is Nothing Then Return
        ' A detached row with no original version is one that was never added, such as a row from
        ' Create. It is added to the table in ds first so that it is in Added state and goes
        ' through the insert procedure. Rows already in the table are saved as they are.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
        Common.Save(row, theAdapter, transaction)
    End Sub
#End Region 'Public Interface


End Class
End Namespace
