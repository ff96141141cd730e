' Creates the gateway information report page on first read of gatewayInformationReportPage and
' reuses it. The field is WithEvents, so Handles clauses can bind to the page's events.
Partial Public Class MainWindow
#Region "Gateway Information Report"
    Private WithEvents _gatewayInformationReportPage As GatewayInformationReportPage
    Private ReadOnly Property gatewayInformationReportPage As GatewayInformationReportPage
        Get
            If _gatewayInformationReportPage Is Nothing Then
                _gatewayInformationReportPage = New GatewayInformationReportPage
            End If
            Return _gatewayInformationReportPage
        End Get
    End Property
#End Region

End Class
