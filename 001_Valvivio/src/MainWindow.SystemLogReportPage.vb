' Creates the system log report page on first read and reuses it afterwards. Its WithEvents field
' lets Handles clauses bind to the page's events.
Partial Class MainWindow

#Region "Show System Log Report"

    Private WithEvents _systemLogReportPage As SystemLogReportPage
    Private ReadOnly Property systemLogReportPage As SystemLogReportPage
        Get
            If _systemLogReportPage Is Nothing Then
                _systemLogReportPage = New SystemLogReportPage
            End If
            Return _systemLogReportPage
        End Get
    End Property
#End Region

End Class
