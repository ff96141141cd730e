Imports Valvivio

<Collection("Database")>
Public Class MaintenanceTests

    <Fact>
    Public Sub ReindexingTheDatabaseIsLogged()
        Dim principal As ValvivioPrincipal = TestData.SignIn(Enums.UserType.User)
        Dim maintenance As New DatabaseMaintenance

        maintenance.Reindex()

        ' Reindex must log exactly one Reindexed transaction; filtering on this principal's ID
        ' keeps entries logged under other principals out of the count.
        Assert.Equal(1, CInt(TestData.Execute("SELECT COUNT(*) FROM SystemTransaction WHERE Type = @Type AND ValvivioPrincipal_ID = @Principal",
                                              "@Type", CInt(Enums.SystemTransactionType.Reindexed), "@Principal", principal.ID)))
    End Sub

End Class
