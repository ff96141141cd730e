''' <summary>
''' The settings of the event jobs every part of the program shares.
''' </summary>
Partial Public Class ApplicationSettings

    Private Shared _smtp As SMTP
    Private Shared _transactionReports As TransactionReportList
    Private Shared _customTransactionNames As CustomTransactionNameList
    Private Shared ReadOnly _eventsLock As New Object

    ''' <summary>
    ''' The mail server settings, read on first use. Before any are stored, a new set (port 25,
    ''' anonymous) is given, which Save stores.
    ''' </summary>
    Public Shared ReadOnly Property SMTP As SMTP
        Get
            SyncLock _eventsLock
                If _smtp Is Nothing Then
                    DAL.SMTP.Populate()
                    Dim table As DataTable = DAL.Common.ds.Tables("SMTP")
                    If table IsNot Nothing AndAlso table.Columns.Count > 0 Then
                        If table.Rows.Count > 0 Then
                            _smtp = New SMTP(table.Rows(0))
                        Else
                            _smtp = New SMTP(DAL.SMTP.Create()) With {.Port = 25, .AuthenticationType = Enums.SMTPAuthenticationType.Anonymous}
                        End If
                    End If
                End If
            End SyncLock
            Return _smtp
        End Get
    End Property

    ''' <summary>
    ''' The stored transaction reports, read on first use.
    ''' </summary>
    Public Shared ReadOnly Property TransactionReports As TransactionReportList
        Get
            SyncLock _eventsLock
                If _transactionReports Is Nothing Then _transactionReports = New TransactionReportList
            End SyncLock
            Return _transactionReports
        End Get
    End Property

    ''' <summary>
    ''' The names the installation gives to event types, read on first use.
    ''' </summary>
    Public Shared ReadOnly Property CustomTransactionNames As CustomTransactionNameList
        Get
            SyncLock _eventsLock
                If _customTransactionNames Is Nothing Then _customTransactionNames = New CustomTransactionNameList
            End SyncLock
            Return _customTransactionNames
        End Get
    End Property

End Class
