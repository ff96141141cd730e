Imports System.Data.Common

Namespace DAL
    ''' <summary>
    ''' Reads the installation-wide settings: the single row of the ApplicationSettings table. The
    ''' class is not named after the table, because inside this namespace that name would hide the
    ''' ApplicationSettings class the DAL code reads.
    ''' </summary>
    Friend Class Settings

        Private Const tableName As String = "ApplicationSettings"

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
