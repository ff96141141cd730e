''' <summary>
''' An action that shows the video of the event to the operator when the event comes in within its
''' time zone.
''' </summary>
Public Class VideoAction
    Inherits EventAction

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.VideoAction.Create(), parentTransactionSettings)
    End Sub

    Protected Overrides Function FindLinkRow(ByVal transactionSettingsID As Guid) As DataRow
        Return DAL.JoinTransactionSettingsVideoActions.Find(transactionSettingsID, ID)
    End Function

    Protected Overrides Function CreateLinkRow(ByVal transactionSettingsID As Guid) As DataRow
        Return DAL.JoinTransactionSettingsVideoActions.Create(transactionSettingsID, ID)
    End Function

    Protected Overrides Sub SaveLinkRow(ByVal transaction As Common.DbTransaction)
        DAL.JoinTransactionSettingsVideoActions.Save(LinkRow, transaction)
    End Sub

    Friend Overrides Sub Save(ByVal transaction As Common.DbTransaction)
        DAL.VideoAction.Save(_row, transaction)
    End Sub

End Class
