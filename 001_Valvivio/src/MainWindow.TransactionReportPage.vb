' Creates the transaction report page on first read and returns that same page on every later
' read.
Partial Public Class MainWindow


#Region "Transaction Log Management Reports"

    Private ReadOnly Property transactionReportPage As TransactionReportPage
        Get
            If _transactionReportPage Is Nothing Then
                _transactionReportPage = New TransactionReportPage
            End If
            Return _transactionReportPage
        End Get
    End Property

#End Region

End Class
