Imports System.Data.SqlClient
Imports Valvivio.Enums
Imports Valvivio.ApplicationSettings

'---------------------------------------------------------------------------
'   a g e n t
'-
Public Class Agent
  '---------------------------------------------------------------------------
  '   s t a t u s
  '-
  Public Shared Function UpdateConnectionStatus(loggingIn As Boolean, Optional addSystemTransaction As Boolean = False) As ReturnStatus
    Return DAL.Agent.UpdateConnectionStatus(loggingIn, addSystemTransaction)

  End Function

  Public Shared Function IsAgentRunning() As ReturnStatus
    Return DAL.Agent.IsAgentRunning()
  End Function

  '---------------------------------------------------------------------------
  '   m a n u a l   b a c k u p
  '-
  Public Shared Sub HasManualBackup()
    ' Only a status of exactly 1 starts the backup. Any other value returns without running it, so
    ' this method also runs the backup, not just checks for one.
    If ManualBackupStatus() = 1 Then
      DAL.Agent.RunManualBackup()
    End If
  End Sub

  Public Shared Function ManualBackupStatus() As Integer
    Return DAL.Agent.ManualBackupStatus()
  End Function

  Public Shared Sub SetManualBackupToRun()
    DAL.Agent.SetManualBackupToRun()
  End Sub

  '---------------------------------------------------------------------------
  '   s c h e d u l e d   t a s k s
  '-
  Public Shared Sub HasScheduledTasks()
    Dim tasks As New List(Of RunTask)
    Dim result As Boolean = False
    Dim runTime As New DateTime

    ' The same list and run time given to HasScheduledTasks go on to RunScheduledTasks. Nothing
    ' runs when it returns False.
    result = DAL.Agent.HasScheduledTasks(tasks, runTime)
    If result Then
      DAL.Agent.RunScheduledTasks(tasks, runTime)
    End If
  End Sub

  '---------------------------------------------------------------------------
  '   e s c a l a t i o n s
  '-

  Public Shared Sub HasNewEscalations()

    DAL.Agent.HasNewEscalations()

  End Sub

  Public Shared Function MaxTransactionNumber() As Long
    Return DAL.Agent.GetMaxTransactionNumber()
  End Function

  ''' <summary>
  ''' The caller's variable is passed by reference straight through to ProcessNewTransactions. This
  ''' call processes transactions rather than only checking for them.
  ''' </summary>
  Public Shared Function HasNewTransactions(ByRef maxTransactionNumber As Long) As List(Of String)
    Return DAL.Agent.ProcessNewTransactions(maxTransactionNumber)
  End Function

  Public Shared Sub HasAlarmWatchReportToRun()
    DAL.Agent.CheckAlarmWatchNextReportRun()
  End Sub

  Public Shared Sub RemoveAllPendingAlarmWatch()
    DAL.Agent.RemoveAllAlarmWatchRun()
  End Sub


  '---------------------------------------------------------------------------
  '   w a t c h d o g
  '-
  Public Shared Sub WatchDog()
    DAL.Agent.WatchDog()
  End Sub

  Public Shared Sub Heartbeat()
    DAL.Agent.Heartbeat()
  End Sub

  Public Shared Sub ClearAlarms()
    DAL.Agent.ClearAlarms()
  End Sub

  Public Shared Sub UpdateHolidays()
    ' Both holiday updates run on every call, in this order.
    DAL.Agent.UpdateHolidays()
    DAL.Agent.UpdatePastAnnualHolidays()
  End Sub


  '---------------------------------------------------------------------------
  '   a u t o   d e l e t e   o n   e x p i r y
  '-
  Public Shared Sub DeleteExpiredCredentials()
    ' Expired credentials are deleted on any setting except NotUsed.
    If ApplicationSettings.AppSettings.AutoDeleteOnExpiry <> AutoDeleteOnExpiryType.NotUsed Then
      DAL.Agent.DeleteExpiredCredentials()
    End If
  End Sub

  '---------------------------------------------------------------------------
  '   c h e c k   t o t a l   p e o p l e   b y   h o u r   r e p o r t
  '-
  Public Shared Sub CheckTotalPeopleByHourReport()
    DAL.Agent.CheckTotalPeopleByHourReport()
  End Sub

  '--[PurgeEPlexOperations]-------------------------------------------------------------------------
  '
  Public Shared Sub PurgeEPlexOperations()
    ' This purge goes through DatabaseMaintenance rather than the agent data layer.
    DAL.DatabaseMaintenance.PurgeEPlexOperations()
  End Sub

End Class

'---------------------------------------------------------------------------
'   R u n   T a s k
'-
Public Class RunTask
  Public ID As Guid
  Public Type As ScheduleType
  Public TransactionReportID As Guid
  Public Email As String
  Public Name As String
  Public HasLastRun As Boolean
  Public DeleteDays As Integer
  Public PurgeEventsDays As DateRange
  Public PurgeLogsDays As DateRange
  Public PurgeVisitsDays As DateRange
  Public CompressDatabase As Boolean
  Public ReportFormat As Enums.ReportFormat

  ''' <summary>
  ''' Optional arguments default to no backup days, all three purge ranges Disabled, and pdf output.
  ''' </summary>
  Public Sub New(
      taskID As Guid,
      taskType As ScheduleType,
      reportID As Guid,
      taskEmail As String,
      taskName As String,
      hasRun As Boolean,
      compressDb As Boolean,
      Optional backupDays As Integer = 0,
      Optional eventDays As DateRange = DateRange.Disabled,
      Optional logDays As DateRange = DateRange.Disabled,
      Optional visitDays As DateRange = DateRange.Disabled,
      Optional fileFormat As Enums.ReportFormat = Enums.ReportFormat.pdf)
    MyBase.New()

    Me.ID = taskID
    Me.Type = taskType
    Me.TransactionReportID = reportID
    Me.Email = taskEmail
    Me.Name = taskName
    Me.HasLastRun = hasRun
    Me.CompressDatabase = compressDb

    ' The backupDays argument is stored in DeleteDays.
    Me.DeleteDays = backupDays
    Me.PurgeEventsDays = eventDays
    Me.PurgeLogsDays = logDays
    Me.PurgeVisitsDays = visitDays
    Me.ReportFormat = fileFormat
  End Sub
End Class
