' Lazily creates the group status report page and the group access report. Each is built on first
' read and the same instance is returned afterwards.
Partial Public Class MainWindow


#Region "Group Access Management Reports"
    Private ReadOnly Property groupStatusReportPage As GroupStatusReportPage
        Get
            If _groupStatusReportPage Is Nothing Then
                _groupStatusReportPage = New GroupStatusReportPage
            End If
            Return _groupStatusReportPage
        End Get
    End Property
#End Region
#Region "Group Access Management Reports"
    ''' <summary>
    ''' Built independently of groupStatusReportPage. Reading one property never creates the other.
    ''' </summary>
    Private ReadOnly Property groupAccessReport As GroupAccessReport
        Get
            If _groupAccessReport Is Nothing Then
                _groupAccessReport = New GroupAccessReport
            End If
            Return _groupAccessReport
        End Get
    End Property
#End Region

End Class
