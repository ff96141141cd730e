' Creates the deleted people report page the first time deletedPeopleReportPage is read, then
' reuses that page on every later read.
Partial Class MainWindow

#Region "Show Deleted People Report"
    Private ReadOnly Property deletedPeopleReportPage As DeletedPeopleReportPage
        Get
            If _deletedPeopleReportPage Is Nothing Then
                _deletedPeopleReportPage = New DeletedPeopleReportPage
            End If
            Return _deletedPeopleReportPage
        End Get
    End Property
#End Region
End Class
