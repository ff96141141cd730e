Imports Valvivio.Enums
Imports System.Data.Common

Namespace DAL
''' <summary>
''' The rest of the agent's data layer: which scheduled tasks are due.
''' </summary>
Partial Friend Class Agent

    ''' <summary>
    ''' Fills tasks with the scheduled tasks due now: those set for today's weekday whose time of
    ''' day has come and that have not run since. runTime is this minute, local time, which
    ''' RunScheduledTasks records as their last run. False when nothing is due or the database
    ''' cannot be reached.
    ''' </summary>
    Public Shared Function HasScheduledTasks(ByRef tasks As List(Of RunTask), ByRef runTime As DateTime) As Boolean

        ''first check if db is there...
        If Not DatabaseState.CanConnect Then Return False

        Dim current As DateTime = Now
        runTime = New DateTime(current.Year, current.Month, current.Day, current.Hour, current.Minute, 0)
        If tasks Is Nothing Then tasks = New List(Of RunTask)

        Dim query As String = "SELECT ScheduledTask.*, ScheduledTaskLastRun.LastRun, " &
                              "CASE WHEN ScheduledTaskLastRun.ScheduledTask_ID IS NULL THEN 0 ELSE 1 END AS HasLastRun " &
                              "FROM ScheduledTask " &
                              "LEFT JOIN ScheduledTaskLastRun ON ScheduledTaskLastRun.ScheduledTask_ID = ScheduledTask.ID"

        Dim table As New DataTable
        Using connection As DbConnection = GetNewConnection()
            If Not OpenConnection(connection) Then Return False
            Using adapter As DbDataAdapter = GetNewDataAdapter(query, connection, 90)
                adapter.Fill(table)
            End Using
        End Using

        For Each r As DataRow In table.Rows
            Dim runDays As Integer = If(IsDBNull(r("RunDays")), 0, CInt(r("RunDays")))
            If (runDays And (1 << CInt(runTime.DayOfWeek))) = 0 Then Continue For

            ' For example, a task at 02:00 is due from 02:00 on, once a day: a last run at or after
            ' today's 02:00 means it has run.
            Dim dueAt As DateTime = runTime.Date.AddMinutes(If(IsDBNull(r("RunTime")), 0, CInt(r("RunTime"))))
            If runTime < dueAt Then Continue For
            If Not IsDBNull(r("LastRun")) AndAlso CDate(r("LastRun")) >= dueAt Then Continue For

            tasks.Add(New RunTask(CType(r("ID"), Guid),
                                  CType(r("Type"), ScheduleType),
                                  If(IsDBNull(r("TransactionReport_ID")), Guid.Empty, CType(r("TransactionReport_ID"), Guid)),
                                  If(IsDBNull(r("Email")), Nothing, CStr(r("Email"))),
                                  If(IsDBNull(r("Name")), String.Empty, CStr(r("Name"))),
                                  CInt(r("HasLastRun")) = 1,
                                  Not IsDBNull(r("CompressDatabase")) AndAlso CBool(r("CompressDatabase")),
                                  If(IsDBNull(r("DeleteDays")), 0, CInt(r("DeleteDays"))),
                                  If(IsDBNull(r("PurgeEventsDays")), DateRange.Disabled, CType(r("PurgeEventsDays"), DateRange)),
                                  If(IsDBNull(r("PurgeLogsDays")), DateRange.Disabled, CType(r("PurgeLogsDays"), DateRange)),
                                  If(IsDBNull(r("PurgeVisitsDays")), DateRange.Disabled, CType(r("PurgeVisitsDays"), DateRange)),
                                  If(IsDBNull(r("ReportFormat")), ReportFormat.pdf, CType(r("ReportFormat"), ReportFormat))))
        Next

        Return tasks.Count > 0

    End Function

End Class
End Namespace
