''' <summary>
''' An action that shows the map of the event to the operator when the event comes in within its
''' time zone.
''' </summary>
Public Class MapAction
    Inherits EventAction

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)
    End Sub

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.MapAction.Create(), parentTransactionSettings)
    End Sub

    Protected Overrides Function FindLinkRow(ByVal transactionSettingsID As Guid) As DataRow
        Return DAL.JoinTransactionSettingsMapActions.Find(transactionSettingsID, ID)
    End Function

    Protected Overrides Function CreateLinkRow(ByVal transactionSettingsID As Guid) As DataRow
        Return DAL.JoinTransactionSettingsMapActions.Create(transactionSettingsID, ID)
    End Function

    Protected Overrides Sub SaveLinkRow(ByVal transaction As Common.DbTransaction)
        DAL.JoinTransactionSettingsMapActions.Save(LinkRow, transaction)
    End Sub

    Friend Overrides Sub Save(ByVal transaction As Common.DbTransaction)
        DAL.MapAction.Save(_row, transaction)
    End Sub

End Class
