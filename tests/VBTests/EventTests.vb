Imports Valvivio

<Collection("Database")>
Public Class EventTests

    <Fact>
    Public Sub AnEmailActionNeedsARecipient()
        ' The action is built with no parent setting, so its validation is checked on its own.
        Dim action As New EmailAction(CType(Nothing, TransactionSettings))
        Dim errors As New List(Of ValvivioValidationError)

        Assert.False(action.Validate(errors))
        ' The single error carries the ProvideEmailTo message from the resources.
        Assert.Equal(Utils.GetDataValidationResource("ProvideEmailTo"), Assert.Single(errors).ErrorMessage)

        ' With any address set, validation passes.
        action.Email = "guard@example.com"
        errors.Clear()
        Assert.True(action.Validate(errors))
    End Sub

    <Fact>
    Public Sub AnEscalationNeedsOutputsOrAnEmail()
        ' A new escalation has neither outputs nor an email, so validation must report
        ' ProvideAuxiliaryOutputsOrEmail.
        Dim escalation As New Escalation(CType(Nothing, TransactionSettings))
        Dim errors As New List(Of ValvivioValidationError)

        Assert.False(escalation.Validate(errors))
        Assert.Contains(Utils.GetDataValidationResource("ProvideAuxiliaryOutputsOrEmail"), errors.Select(Function(e) e.ErrorMessage))
    End Sub

    <Fact>
    Public Sub TwoViewFiltersOfASettingMayNotShareAPriority()
        Dim settings As New TransactionSettings(DAL.TransactionSettings.Create, CType(Nothing, Site))
        Dim priority As New Priority(DAL.Priority.Create(Guid.NewGuid), Nothing)
        ' Both filters come from the same setting's ViewFilters, which validation compares against
        ' each other.
        Dim first As ViewFilter = settings.ViewFilters.Create
        Dim second As ViewFilter = settings.ViewFilters.Create
        ' The same Priority instance is given to both filters.
        first.Priority = priority
        second.Priority = priority
        Dim errors As New List(Of ValvivioValidationError)

        ' The second filter, the one that collides, fails with ViewFilterForThisPriorityExists.
        Assert.False(second.Validate(errors))
        Assert.Contains(Utils.GetDataValidationResource("ViewFilterForThisPriorityExists"), errors.Select(Function(e) e.ErrorMessage))
    End Sub

    <Fact>
    Public Sub AnOutputTakenOffOneEscalationLeavesAnotherEscalationsOutputsLoading()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        Dim outputID As Guid = Guid.NewGuid, settingsID As Guid = Guid.NewGuid
        ' The output row sits on the panel of a newly seeded door, so it belongs to the same site.
        TestData.Execute("INSERT INTO AuxiliaryOutput (ID, Panel_ID, Number, Name, Deleted) VALUES (@ID, @Panel, 1, N'Siren', 0)", "@ID", outputID, "@Panel", HardwareTests.SeedDoor(site).Parent.ID)
        TestData.Execute("INSERT INTO TransactionSettings (ID, Site_ID, Name, Active) VALUES (@ID, @Site, N'Alarms', 1)", "@ID", settingsID, "@Site", site.ID)
        ' Two escalations on one setting are each linked to the same output through
        ' EscalationOutputs.
        For Each escalationID As Guid In {Guid.NewGuid, Guid.NewGuid}
            TestData.Execute("INSERT INTO Escalation (ID, AuxiliaryOutputTime) VALUES (@ID, 5)", "@ID", escalationID)
            TestData.Execute("INSERT INTO TransactionSettingsEscalations (TransactionSettings_ID, Escalation_ID) VALUES (@Settings, @ID)", "@Settings", settingsID, "@ID", escalationID)
            TestData.Execute("INSERT INTO EscalationOutputs (Escalation_ID, AuxiliaryOutput_ID) VALUES (@ID, @Output)", "@ID", escalationID, "@Output", outputID)
        Next
        ' Single requires that the site has exactly the one setting inserted above.
        Dim escalations As Escalation() = site.TransactionSettings.Single.Escalations.ToArray

        ' The output is taken off the first escalation's list only, and nothing is saved.
        escalations(0).AuxiliaryOutputs.Remove(escalations(0).AuxiliaryOutputs.Single)

        ' The second escalation's list must still load the shared output.
        Assert.Equal(outputID, Assert.Single(escalations(1).AuxiliaryOutputs).ID)
    End Sub

    <Fact>
    Public Sub AReadersBatteryEventsGoByTheirOwnCodes()
        ' Reader and keypad battery events use the same numeric codes as the matching transaction
        ' types.
        Assert.Equal(CInt(Enums.TransactionType.BatteryLowCritical), CInt(Enums.ReaderAndKeypadTransactions.BatteryLowCritical))
        Assert.Equal(CInt(Enums.TransactionType.BatteryOK), CInt(Enums.ReaderAndKeypadTransactions.BatteryOK))
    End Sub

    <Fact>
    Public Sub CancellingANewPriorityDropsIt()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        Dim priority As Priority = site.Priorities.Create()

        ' The new priority was never saved, so rejecting the collection's changes must drop it.
        site.Priorities.RejectChanges()

        Assert.DoesNotContain(site.Priorities, Function(p) p Is priority)
    End Sub

    <Fact>
    Public Sub AnAlarmWatchIsSaved()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-AlarmWatch"))
        ' The alarm watch row is inserted directly, with Delay 0, and site.AlarmWatch reads it.
        TestData.Execute("INSERT INTO AlarmWatch (Site_ID, Delay, Direction, ActiveOnly, NotUsedReader, IncludeReportSettings) VALUES (@Site, 0, 0, 1, 0, 0)", "@Site", site.ID)
        Dim watch As AlarmWatch = site.AlarmWatch

        watch.Delay = 5
        watch.Save()

        ' The saved Delay read back from the table must be 5.
        Assert.Equal(5, TestData.Execute("SELECT Delay FROM AlarmWatch WHERE Site_ID = @Site", "@Site", site.ID))
    End Sub

    ''' <summary>
    ''' A rejected email address leaves no change behind: saving then writes no audit record.
    ''' </summary>
    <Fact>
    Public Sub ARejectedAlarmWatchEmailWritesNoAuditRecord()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-AlarmWatch"))
        TestData.Execute("INSERT INTO AlarmWatch (Site_ID, Delay, Direction, ActiveOnly, NotUsedReader, IncludeReportSettings) VALUES (@Site, 0, 0, 1, 0, 0)", "@Site", site.ID)
        Dim watch As AlarmWatch = site.AlarmWatch

        ' An invalid address makes the setter throw, and it must leave no pending change behind.
        Assert.Throws(Of ComponentModel.DataAnnotations.ValidationException)(Sub() watch.Email = "not an address")
        watch.Save()

        ' Because no change is pending, the save writes no SystemTransaction row for the site.
        Assert.Equal(0, CInt(TestData.Execute("SELECT COUNT(*) FROM SystemTransaction WHERE Site_ID = @Site", "@Site", site.ID)))
    End Sub

    <Fact>
    Public Sub AStoredAlarmWatchDelayOutOfItsRangeIsReported()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-AlarmWatch"))
        ' The stored Delay of 20 lies outside the range the object accepts.
        TestData.Execute("INSERT INTO AlarmWatch (Site_ID, Delay, Direction, ActiveOnly, NotUsedReader, IncludeReportSettings) VALUES (@Site, 20, 0, 1, 0, 0)", "@Site", site.ID)

        ' Reading the Delay error gives the SelectValidDelay message followed by
        ' Environment.NewLine.
        Assert.Equal(Valvivio.My.Resources.DataValidation.SelectValidDelay & Environment.NewLine, site.AlarmWatch.Item("Delay"))
    End Sub

    <Fact>
    Public Sub ASettingIsSavedWithItsDoorAndFreesItWhenDeleted()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-EventSettings"))
        Dim door As Door = HardwareTests.SeedDoor(site)
        Dim settings As TransactionSettings = site.TransactionSettings.Create()
        settings.Name = "Front door"
        ' Pairs the door with the AccessDenied event on the new setting.
        settings.DeviceTransactions.Create(door, Enums.DoorTransactions.AccessDenied)

        settings.Save()
        ' Refresh reloads the setting, so the assert below checks what was saved.
        settings.Refresh()

        Assert.Equal(door.ID, Assert.Single(settings.DeviceTransactions).Device.ID)
        settings.Delete()
        ' After Delete, the check returns Guid.Empty, meaning the pair belongs to no setting,
        ' which frees the door and event.
        Assert.Equal(Guid.Empty, DAL.DeviceTransaction.CheckIfDeviceTransactionExists(door, Enums.DoorTransactions.AccessDenied))
    End Sub

    <Fact>
    Public Sub AnEventTakenOffASettingAndPutBackByCancellingStaysAssigned()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-EventSettings"))
        Dim door As Door = HardwareTests.SeedDoor(site)
        Dim settings As TransactionSettings = site.TransactionSettings.Create()
        settings.Name = "Front door"
        Dim pair As DeviceTransaction = settings.DeviceTransactions.Create(door, Enums.DoorTransactions.AccessDenied)
        settings.Save()

        settings.DeviceTransactions.Remove(pair)
        ' Rejecting the pair's change undoes its removal; nothing was saved in between.
        pair.RejectChanges()

        ' The check returns the ID of the setting that still owns the door and event pair.
        Assert.Equal(settings.ID, DAL.DeviceTransaction.CheckIfDeviceTransactionExists(door, Enums.DoorTransactions.AccessDenied))
    End Sub

    <Fact>
    Public Sub AnEscalationSavedWithItsSettingSetsItsOutputOnceTheAlarmIsLeftOpenLongEnough()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-EventSettings"))
        Dim door As Door = HardwareTests.SeedDoor(site)
        ' Output number 3 is placed on the door's panel and then loaded through door.Parent.
        TestData.Execute("INSERT INTO AuxiliaryOutput (ID, Panel_ID, Number, Name, Deleted) VALUES (@ID, @Panel, 3, N'Siren', 0)", "@ID", Guid.NewGuid, "@Panel", door.Parent.ID)
        Dim output As AuxiliaryOutput = door.Parent.AuxiliaryOutputs.Single
        Dim settings As TransactionSettings = site.TransactionSettings.Create()
        settings.Name = "Front door"
        settings.Active = True
        settings.DeviceTransactions.Create(door, Enums.DoorTransactions.AccessDenied)
        Dim escalation As Escalation = settings.Escalations.Create()
        ' The alarm below is dated six minutes back in UTC, past the AuxiliaryOutputTime of 5 set
        ' here.
        escalation.AuxiliaryOutputTime = 5
        escalation.AuxiliaryOutputs.Add(output)
        settings.Save()
        TestData.Execute("INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, DateTime, Status, DeviceType, AccessType_ID) VALUES (@ID, @Site, @Panel, @Type, @Time, N'N', @Device, @Door)",
                         "@ID", Guid.NewGuid, "@Site", site.ID, "@Panel", door.Parent.ID, "@Type", CInt(Enums.DoorTransactions.AccessDenied), "@Time", Date.UtcNow.AddMinutes(-6), "@Device", CInt(Enums.DeviceType.Door), "@Door", door.ID)

        ' Runs one escalation pass over the open alarms.
        DAL.Agent.HasNewEscalations()

        ' Exactly one ServerPackage is queued for the output with RequestedAction 7.
        Assert.Equal(1, CInt(TestData.Execute("SELECT COUNT(*) FROM ServerPackage WHERE AccessType_ID = @ID AND RequestedAction = 7", "@ID", output.ID)))
        ' The escalation's status row records a date for the output's last send.
        Assert.IsType(Of Date)(TestData.Execute("SELECT AuxiliaryOutputLastSend FROM EscalationStatus WHERE Escalation_ID = @ID", "@ID", escalation.ID))
    End Sub

    ''' <summary>
    ''' The door's escalating setting is for held-open doors; a denial alarm on it, whose own
    ''' setting has no escalation, sets no output.
    ''' </summary>
    <Fact>
    Public Sub AnAlarmOfAnotherTypeThanTheEscalatingSettingsSetsNoOutput()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-EventSettings"))
        Dim door As Door = HardwareTests.SeedDoor(site)
        TestData.Execute("INSERT INTO AuxiliaryOutput (ID, Panel_ID, Number, Name, Deleted) VALUES (@ID, @Panel, 3, N'Siren', 0)", "@ID", Guid.NewGuid, "@Panel", door.Parent.ID)
        Dim output As AuxiliaryOutput = door.Parent.AuxiliaryOutputs.Single
        ' Two settings on the same door: DoorHeldOpen gets an escalation with the output, and
        ' AccessDenied gets none.
        For Each type In {Enums.DoorTransactions.DoorHeldOpen, Enums.DoorTransactions.AccessDenied}
            Dim settings As TransactionSettings = site.TransactionSettings.Create()
            settings.Name = type.ToString
            settings.Active = True
            settings.DeviceTransactions.Create(door, type)
            If type = Enums.DoorTransactions.DoorHeldOpen Then
                Dim escalation As Escalation = settings.Escalations.Create()
                escalation.AuxiliaryOutputTime = 5
                escalation.AuxiliaryOutputs.Add(output)
            End If
            settings.Save()
        Next
        ' The alarm is of type AccessDenied, the type whose setting has no escalation.
        TestData.Execute("INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, DateTime, Status, DeviceType, AccessType_ID) VALUES (@ID, @Site, @Panel, @Type, @Time, N'N', @Device, @Door)",
                         "@ID", Guid.NewGuid, "@Site", site.ID, "@Panel", door.Parent.ID, "@Type", CInt(Enums.DoorTransactions.AccessDenied), "@Time", Date.UtcNow.AddMinutes(-6), "@Device", CInt(Enums.DeviceType.Door), "@Door", door.ID)

        DAL.Agent.HasNewEscalations()

        ' No ServerPackage of any action may exist for the output.
        Assert.Equal(0, CInt(TestData.Execute("SELECT COUNT(*) FROM ServerPackage WHERE AccessType_ID = @ID", "@ID", output.ID)))
    End Sub

End Class
