Imports Valvivio.Enums

''' <summary>
''' The shared lists and settings of maintenance and administration: the agent's scheduled tasks,
''' the Active Directory agent's settings and the custom logo.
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

    Private Shared _adAgentSettings As ADAgent

    ''' <summary>
    ''' The settings of the Active Directory agent, read once.
    ''' </summary>
    Public Shared ReadOnly Property ADAgentSettings As ADAgent
        Get
            SyncLock _maintenanceLock
                If _adAgentSettings Is Nothing Then _adAgentSettings = DAL.ADAgent.GetADAgent()
            End SyncLock
            Return _adAgentSettings
        End Get
    End Property

    ''' <summary>
    ''' Raised after the custom logo was changed.
    ''' </summary>
    Public Shared Event CustomLogoModified()

    ''' <summary>
    ''' The image bytes of the installation's custom logo, or Nothing when there is none. Read
    ''' from the database on each access; setting it stores it and raises CustomLogoModified.
    ''' </summary>
    Public Shared Property AuroraCustomLogo As Byte()
        Get
            Dim settingsRow As DataRow = DAL.Settings.GetSettings()
            If settingsRow Is Nothing OrElse Not settingsRow.Table.Columns.Contains("CustomLogo") OrElse IsDBNull(settingsRow("CustomLogo")) Then Return Nothing
            Return CType(settingsRow("CustomLogo"), Byte())
        End Get
        Set(ByVal value As Byte())
            DAL.CustomLogo.Save(value)
            RaiseEvent CustomLogoModified()
        End Set
    End Property

End Class
