Imports Valvivio.Enums

''' <summary>
''' The shared lists of database maintenance: the agent's scheduled tasks.
''' </summary>
Partial Public Class ApplicationSettings

    Private Shared _scheduledTasks As ScheduledTaskList
    Private Shared ReadOnly _maintenanceLock As New Object

    ''' <summary>
    ''' The scheduled backups and mailed reports the agent runs.
    ''' </summary>
    Public Shared ReadOnly Property ScheduledTasks As ScheduledTaskList
        Get
            SyncLock _maintenanceLock
                If _scheduledTasks Is Nothing Then _scheduledTasks = New ScheduledTaskList
            End SyncLock
            Return _scheduledTasks
        End Get
    End Property

    ''' <summary>
    ''' The one scheduled database backup, or Nothing when there is none.
    ''' </summary>
    Public Shared ReadOnly Property ScheduledDatabaseBackup As ScheduledTask
        Get
            Return ScheduledTasks.FirstOrDefault(Function(t) t.Type = ScheduleType.DatabaseBackup)
        End Get
    End Property

End Class
