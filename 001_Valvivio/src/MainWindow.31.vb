Partial Public Class MainWindow
    ''' <summary>
    ''' WithEvents, so Handles-clause handlers attach when the getter assigns this field.
    ''' </summary>
    Private WithEvents _alarmWatchSetup As AlarmWatchSetupReport

    Private ReadOnly Property alarmWatchSetup As AlarmWatchSetupReport
        Get
            If _alarmWatchSetup Is Nothing Then
                _alarmWatchSetup = New AlarmWatchSetupReport
            End If
            Return _alarmWatchSetup
        End Get
    End Property
End Class
