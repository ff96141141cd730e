' Creates the transaction response page on first read and reuses it afterwards. The field is
' WithEvents, so Handles clauses can bind to the page's events.
Partial Public Class MainWindow
#Region "Show Transaction Response Report"

    Private WithEvents _transactionResponsePage As TransactionResponsePage
    Private ReadOnly Property transactionResponsePage As TransactionResponsePage
        Get
            If _transactionResponsePage Is Nothing Then
                _transactionResponsePage = New TransactionResponsePage
            End If
            Return _transactionResponsePage
        End Get
    End Property
#End Region

End Class
