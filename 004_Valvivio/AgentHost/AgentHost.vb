Imports System.Threading
Imports Valvivio
Imports Valvivio.Enums

''' <summary>
''' Runs the agent's background jobs: it logs the agent in (one agent per installation) and then,
''' until Ctrl+C, runs each job on the interval its code implies. Every tick is 5 seconds.
''' </summary>
Module AgentHost

    Private ReadOnly Stopping As New ManualResetEvent(False)

    ''' <summary>
    ''' Returns 1 when an agent is already running on another machine, 2 when the database server
    ''' needs a licence that is not registered, 0 after Ctrl+C.
    ''' </summary>
    Function Main() As Integer
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               Stopping.Set()
                                           End Sub

        Dim loggedIn As Boolean = False
        Dim maxTransactionNumber As Long
        Dim tick As Long = 0
        Dim lastDay As Date = Date.MinValue

        Do
            ' A failed connection stops every job until this is set again; they retry each minute.
            If tick Mod 12 = 0 Then DAL.DbExtensions.DatabaseState.CanConnect = True

            If Not loggedIn Then
                If tick Mod 12 = 0 Then
                    Select Case Run(Function() Agent.UpdateConnectionStatus(True, True))
                        Case ReturnStatus.Yes
                            Console.Error.WriteLine("An agent is already running on another machine.")
                            Return 1
                        Case ReturnStatus.No
                            Try
                                maxTransactionNumber = Agent.MaxTransactionNumber()
                            Catch ex As NoLicensesAvailableException
                                ' A full SQL Server without its licence: the agent may not run.
                                Console.Error.WriteLine(ex.Message)
                                Run(Function() Agent.UpdateConnectionStatus(False, True))
                                Return 2
                            End Try
                            loggedIn = True
                            Console.WriteLine("Agent started; Ctrl+C stops it.")
                        Case Else
                            Console.Error.WriteLine("Waiting for the database.")
                    End Select
                End If
            Else
                ' The client asks for a manual backup and polls its status every 10 seconds, and a
                ' poll that finds the request still pending clears it, so the agent looks twice as
                ' often. New transactions drive command and e-mail actions as they come.
                Run(AddressOf Agent.HasManualBackup)
                Run(Sub() RunCommands(Agent.HasNewTransactions(maxTransactionNumber)))

                ' Connection rows older than 20 minutes are purged; the client beats every 30 s.
                If tick Mod 6 = 0 Then
                    Run(AddressOf Agent.Heartbeat)
                    Run(AddressOf Agent.WatchDog)
                End If

                ' Task times, escalation intervals and alarm watch steps are counted in minutes.
                If tick Mod 12 = 0 Then
                    Run(AddressOf Agent.HasScheduledTasks)
                    Run(AddressOf Agent.HasNewEscalations)
                    Run(AddressOf Agent.HasAlarmWatchReportToRun)
                End If

                ' Alarm clearing counts days; expiry, holiday roll-over and the people-by-hour
                ' report go by date: once at start and on each new day.
                If Today <> lastDay Then
                    lastDay = Today
                    Run(AddressOf Agent.ClearAlarms)
                    Run(AddressOf Agent.UpdateHolidays)
                    Run(AddressOf Agent.DeleteExpiredCredentials)
                    Run(AddressOf Agent.CheckTotalPeopleByHourReport)
                    Run(AddressOf Agent.PurgeEPlexOperations)
                End If
            End If

            tick += 1
        Loop Until Stopping.WaitOne(TimeSpan.FromSeconds(5))

        If loggedIn Then Run(Function() Agent.UpdateConnectionStatus(False, True))
        Return 0
    End Function

    ''' <summary>
    ''' Starts the commands of the command actions of new transactions.
    ''' </summary>
    Private Sub RunCommands(ByVal commands As List(Of String))
        If commands Is Nothing Then Exit Sub
        For Each command As String In commands
            Run(Sub() Shell(command, AppWinStyle.Hide))
        Next
    End Sub

    ''' <summary>
    ''' One job; an error is logged and the others go on.
    ''' </summary>
    Private Sub Run(ByVal job As Action)
        Try
            job()
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            Console.Error.WriteLine(ex.Message)
        End Try
    End Sub

    Private Function Run(ByVal job As Func(Of ReturnStatus)) As ReturnStatus
        Try
            Return job()
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            Console.Error.WriteLine(ex.Message)
            Return ReturnStatus.NoDatabaseConnection
        End Try
    End Function

End Module
