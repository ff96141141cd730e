' Creates the cumulative hours report on first read and returns that cached instance afterwards.
' Its WithEvents field lets Handles clauses bind to the report's events.
Partial Public Class MainWindow

#Region "cumulativeHours Reports"
    Private WithEvents _cumulativeHoursReport As CumulativeHoursReport
    Private ReadOnly Property cumulativeHoursReport() As CumulativeHoursReport
        Get
            If _cumulativeHoursReport Is Nothing Then
                _cumulativeHoursReport = New CumulativeHoursReport
            End If
            Return _cumulativeHoursReport
        End Get
    End Property
#End Region


End Class
