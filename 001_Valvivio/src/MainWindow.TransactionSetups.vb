' Lazily creates the transaction setup page and the custom transaction name page. Only the
' transaction setup page has its events wired to the window's control toggles.
Partial Public Class MainWindow

#Region "Transactions"
    Private ReadOnly Property transactionSetup As TransactionSetup
        Get
            If _transactionSetup Is Nothing Then
                _transactionSetup = New TransactionSetup
                ' Subscribed once at creation. A search view shows only refresh, and a details
                ' view shows the update controls.
                AddHandler _transactionSetup.SearchDisplayed, AddressOf ShowRefreshControlOnly
                AddHandler _transactionSetup.DetailsDisplayed, AddressOf ShowUpdateControls
            End If
            Return _transactionSetup
        End Get
    End Property

    ''' <summary>
    ''' WithEvents backing field for the custom name page. No handlers are added in its getter.
    ''' </summary>
    Private WithEvents _customTransactionNameSetup As CustomTransactionNameSetup
    Private ReadOnly Property customTransactionNameSetup As CustomTransactionNameSetup
        Get
            If _customTransactionNameSetup Is Nothing Then
                _customTransactionNameSetup = New CustomTransactionNameSetup
            End If
            Return _customTransactionNameSetup
        End Get
    End Property

#End Region

End Class
