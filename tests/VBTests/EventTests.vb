Imports Valvivio

<Collection("Database")>
Public Class EventTests

    <Fact>
    Public Sub AnEmailActionNeedsARecipient()
        Dim action As New EmailAction(CType(Nothing, TransactionSettings))
        Dim errors As New List(Of ValvivioValidationError)

        Assert.False(action.Validate(errors))
        Assert.Equal(Utils.GetDataValidationResource("ProvideEmailTo"), Assert.Single(errors).ErrorMessage)

        action.Email = "guard@example.com"
        errors.Clear()
        Assert.True(action.Validate(errors))
    End Sub

    <Fact>
    Public Sub AnEscalationNeedsOutputsOrAnEmail()
        Dim escalation As New Escalation(CType(Nothing, TransactionSettings))
        Dim errors As New List(Of ValvivioValidationError)

        Assert.False(escalation.Validate(errors))
        Assert.Contains(Utils.GetDataValidationResource("ProvideAuxiliaryOutputsOrEmail"), errors.Select(Function(e) e.ErrorMessage))
    End Sub

    <Fact>
    Public Sub TwoViewFiltersOfASettingMayNotShareAPriority()
        Dim settings As New TransactionSettings(DAL.TransactionSettings.Create, CType(Nothing, Site))
        Dim priority As New Priority(DAL.Priority.Create(Guid.NewGuid), Nothing)
        Dim first As ViewFilter = settings.ViewFilters.Create
        Dim second As ViewFilter = settings.ViewFilters.Create
        first.Priority = priority
        second.Priority = priority
        Dim errors As New List(Of ValvivioValidationError)

        Assert.False(second.Validate(errors))
        Assert.Contains(Utils.GetDataValidationResource("ViewFilterForThisPriorityExists"), errors.Select(Function(e) e.ErrorMessage))
    End Sub

    <Fact>
    Public Sub CancellingANewPriorityDropsIt()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        Dim priority As Priority = site.Priorities.Create()

        site.Priorities.RejectChanges()

        Assert.DoesNotContain(site.Priorities, Function(p) p Is priority)
    End Sub

    <Fact>
    Public Sub AnAlarmWatchIsSaved()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-AlarmWatch"))
        TestData.Execute("INSERT INTO AlarmWatch (Site_ID, Delay, Direction, ActiveOnly, NotUsedReader, IncludeReportSettings) VALUES (@Site, 0, 0, 1, 0, 0)", "@Site", site.ID)
        Dim watch As AlarmWatch = site.AlarmWatch

        watch.Delay = 5
        watch.Save()

        Assert.Equal(5, TestData.Execute("SELECT Delay FROM AlarmWatch WHERE Site_ID = @Site", "@Site", site.ID))
    End Sub

End Class
