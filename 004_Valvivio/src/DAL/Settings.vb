Imports System.Data.Common

Namespace DAL
    ''' <summary>
    ''' Reads and writes the installation-wide settings: the single row of the ApplicationSettings
    ''' table. The class is not named after the table, because inside this namespace that name would
    ''' hide the ApplicationSettings class the DAL code reads.
    ''' </summary>
    Friend Class Settings

        Private Const tableName As String = "ApplicationSettings"

        ''' <summary>
        ''' The options the Application Utilities page edits, written by UpdateApplicationSettings.
        ''' </summary>
        Private Shared ReadOnly flagColumns As String() = {"ForcedWorkingSites", "SiteNotesEnabled", "MiddleNameEnabled", "EnforcePeopleSiteEnrollment", "DuplicatePINSEnabled", "AutoGeneratePIN"}
        Private Shared ReadOnly numberColumns As String() = {"PasswordExpiration", "AllowedLoginAttempts", "ReducePhotosOverSize", "ReducePhotosToSize"}
        Private Shared ReadOnly theAdapter As DbDataAdapter = CreateSettingsDataAdapter()

        Private Shared Function CreateSettingsDataAdapter() As DbDataAdapter
            Dim newAdapter As DbDataAdapter = GetNewDataAdapter()
            Dim updateCommand As DbCommand = GetNewCommand(90)

            updateCommand.CommandText = "UpdateApplicationSettings"
            updateCommand.CommandType = CommandType.StoredProcedure
            For Each column As String In flagColumns
                updateCommand.Parameters.Add(CreateParameter("@" & column, Enums.DbDataType.Bit, 1, column, DataRowVersion.Current, True))
            Next
            For Each column As String In numberColumns
                updateCommand.Parameters.Add(CreateParameter("@" & column, Enums.DbDataType.Int, 4, column, DataRowVersion.Current, True))
            Next
            updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, True))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, True))
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original))
            newAdapter.UpdateCommand = updateCommand

            Return newAdapter
        End Function

        ''' <summary>
        ''' Returns the settings row, or Nothing while the database cannot be reached or holds no
        ''' settings. Each call reads the row again.
        ''' </summary>
        Public Shared Function GetSettings() As DataRow
            If Not DatabaseState.CanConnect Then Return Nothing

            Dim table As New DataTable(tableName)
            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                Using command As DbCommand = GetNewCommand("SELECT TOP 1 * FROM ApplicationSettings", connection, 90)
                    Using adapter As DbDataAdapter = GetNewDataAdapter(command, 90)
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            Return Nothing
                        End Try
                        adapter.Fill(table)
                    End Using
                End Using
            End Using

            If table.Rows.Count = 0 Then Return Nothing
            Return table.Rows(0)
        End Function

        ''' <summary>
        ''' Writes the settings row in the transaction; the row read before holds the RowVersion
        ''' the database must still have, or DBConcurrencyException is raised.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Counts the rows a COUNT query returns; 0 when the database cannot be reached.
        ''' </summary>
        Private Shared Function Count(ByVal sql As String, ByVal ParamArray parameters As DbParameter()) As Integer
            If Not DatabaseState.CanConnect Then Return 0

            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                Using command As DbCommand = GetNewCommand(sql, connection, 90)
                    command.Parameters.AddRange(parameters)
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return 0
                    End Try
                    Return CInt(command.ExecuteScalar())
                End Using
            End Using
        End Function

        ''' <summary>
        ''' E-Plex features are shown once the installation has an E-Plex door group.
        ''' </summary>
        Public Shared Function EPlexDoorGroupsExist() As Boolean
            Return Count("SELECT COUNT(*) FROM DoorGroup") > 0
        End Function

        ''' <summary>
        ''' KONE features are shown once a KONE controller (a CA150EVKX panel) is in use.
        ''' </summary>
        Public Shared Function KONEControllersExist() As Boolean
            Return Count("SELECT COUNT(*) FROM Panel WHERE Type = @Type AND Deleted = 0",
                         CreateParameterWithValue("@Type", Enums.DbDataType.Int, 4, CInt(Enums.PanelType.CA150EVKX))) > 0
        End Function

    End Class
End Namespace
