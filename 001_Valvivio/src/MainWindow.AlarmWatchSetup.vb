' Creates the alarm watch setup page on first read and reuses it afterwards. The field is
' WithEvents, so Handles clauses can bind to its events.
Partial Public Class MainWindow
    Private WithEvents _alarmWatchSetup As AlarmWatchSetup

    Private ReadOnly Property alarmWatchSetup As AlarmWatchSetup
        Get
            If _alarmWatchSetup Is Nothing Then
                _alarmWatchSetup = New AlarmWatchSetup
            End If
            Return _alarmWatchSetup
        End Get
    End Property
End Class
