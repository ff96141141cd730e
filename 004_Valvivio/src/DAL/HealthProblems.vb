' Each function counts something for a dashboard by running one SQL scalar query through the
' shared GetNewConnection, OpenConnection and GetNewCommand helpers and reading the first column
' of the first row. Three of the functions limit their counts to sites linked to the caller's
' principal ID and session ID in ValvivioPrincipalWorkingSites. GetPanelConnectionCounts takes no
' parameters and returns 0 when it fails. The others return -1 when the database state says no
' connection can be made, when opening fails, or when no row is read.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    Friend Class HealthProblems

        Public Shared Function GetHealthProblemTransactions(ByVal principal As ValvivioPrincipal) As Integer


            'use returns health problem transaction count
            If DbExtensions.DatabaseState.CanConnect = False Then Return -1 'database connection unavailable
            ' The inner TOP(1000) subquery returns at most 1000 IDs, so the outer Count has a
            ' ceiling of 1000. For example, 2500 matching alarms still give 1000.
            Dim commandString As String = "SELECT Count(ID) FROM (SELECT TOP(1000) ID FROM Alarm WITH (NOLOCK) INNER JOIN ValvivioPrincipalWorkingSites WITH (NOLOCK) ON Alarm.Site_ID = ValvivioPrincipalWorkingSites.Site_ID WHERE [Status] IN ('N', 'H') AND ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) Alarm"

            Using connection As DbConnection = GetNewConnection()
                ' If opening fails, the function returns before any command is built, and the
                ' Using block still disposes the connection.
                If OpenConnection(connection) = False Then Return -1
                Using command As DbCommand = GetNewCommand(commandString, connection, 90)
                    ' Scoping needs both the principal ID and the session ID. Passing Nothing for
                    ' principal throws a NullReferenceException here, before the query runs.
                    command.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, principal.ID))
                    command.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, principal.SessionID))
                    Using reader As DbDataReader = command.ExecuteReader
                        If reader.Read = True Then
                            ' An ungrouped COUNT always produces one row, so a count of zero comes
                            ' back as 0, not as the -1 fallback.
                            Return CInt(reader.GetValue(0))
                        End If
                    End Using
                End Using
            End Using
            ' This line runs only when the reader returns no row.
            Return -1

        End Function

        Public Shared Function GetInactivePanels(ByVal principal As ValvivioPrincipal) As Integer

            'use returns inactive panel count
            If DbExtensions.DatabaseState.CanConnect = False Then Return -1 'database connection unavailable
            ' Because of the inner joins, a panel is counted only if it has a DeviceStatus row and
            ' a working-site row for this principal and session.
            Dim commandString As String = "SELECT Count(ID) FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON Panel.ID = DeviceStatus.Device_ID INNER JOIN ValvivioPrincipalWorkingSites WITH (NOLOCK) ON ValvivioPrincipalWorkingSites.Site_ID = Panel.Site_ID WHERE DeviceStatus.[Status] = 2 AND ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID"

            Using connection As DbConnection = GetNewConnection()
                If OpenConnection(connection) = False Then Return -1
                Using command As DbCommand = GetNewCommand(commandString, connection, 90)
                    command.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, principal.ID))
                    command.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, principal.SessionID))
                    Using reader As DbDataReader = command.ExecuteReader
                        If reader.Read = True Then
                            Return CInt(reader.GetValue(0))
                        End If
                    End Using
                End Using
            End Using
            Return -1

        End Function

        Public Shared Function GetPanelConnectionCounts(ByVal principal As ValvivioPrincipal) As Integer

            'use returns highest number of panels sharing one connection
            If DbExtensions.DatabaseState.CanConnect = False Then Return 0 'database connection unavailable
            ' Panels are grouped by CommsLocation, CommsType, CommsIPAddress and CommsPort.
            ' Sorting the group counts in descending order and taking TOP 1 leaves the largest
            ' group. For example, groups of 3, 5 and 2 give 5.
            Dim commandString As String = "SELECT TOP 1 COUNT(ID) AS Highest FROM Panel WHERE Deleted = 0 AND Type <> 3 GROUP BY CommsLocation, CommsType, CommsIPAddress, CommsPort ORDER BY Count(ID) DESC"

            Using connection As DbConnection = GetNewConnection()
                ' This function returns 0 instead of -1 on failure, so callers cannot tell a
                ' failure from having no panels.
                If OpenConnection(connection) = False Then Return 0
                Using command As DbCommand = GetNewCommand(commandString, connection, 90)

                    Using reader As DbDataReader = command.ExecuteReader
                        ' Since the query is grouped, it returns no rows when no panel matches,
                        ' and the function then falls through to 0.
                        If reader.Read = True Then
                            Return CInt(reader.GetValue(0))
                        End If
                    End Using
                End Using
            End Using
            Return 0

        End Function

        Public Shared Function GetLowBatteryLockCount(ByVal principal As ValvivioPrincipal) As Integer

            'use returns low battery wireless lock count
            If DbExtensions.DatabaseState.CanConnect = False Then Return -1 'database connection unavailable
            ' A lock is counted only if it is not deleted, is wireless, has a BatteryStatus of 2
            ' or more, and has a Gateway_ID. It must also be in a door group whose site belongs to
            ' this principal and session.
            Dim commandString As String = "SELECT COUNT(EPlexDoor.ID) " &
                                        "FROM EPlexDoor WITH(NOLOCK) " &
                                        "INNER JOIN DeviceStatus WITH(NOLOCK) ON DeviceStatus.Device_ID = EPlexDoor.ID " &
                                        "INNER JOIN DoorGroup WITH(NOLOCK) ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " &
                                        "INNER JOIN ValvivioPrincipalWorkingSites WITH(NOLOCK) ON ValvivioPrincipalWorkingSites.Site_ID = DoorGroup.Site_ID " &
                                        "WHERE EPlexDoor.Deleted = 0 And EPlexDoor.IsWireless = 1 And DeviceStatus.BatteryStatus >= 2 And Gateway_ID IS NOT NULL AND ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID"

            Using connection As DbConnection = GetNewConnection()
                If OpenConnection(connection) = False Then Return -1
                Using command As DbCommand = GetNewCommand(commandString, connection, 90)
                    command.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, principal.ID))
                    command.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, principal.SessionID))
                    Using reader As DbDataReader = command.ExecuteReader
                        If reader.Read = True Then
                            ' CInt converts the scalar COUNT value, and the function returns while
                            ' the reader, command and connection are disposed in turn.
                            Return CInt(reader.GetValue(0))
                        End If
                    End Using
                End Using
            End Using
            Return -1

        End Function


    End Class
End Namespace
