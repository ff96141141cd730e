Imports Valvivio

''' <summary>
''' Shares the xUnit Database collection with the other test classes, so xUnit runs none of them in
''' parallel; they all write to one database and use the shared ApplicationSettings.
''' </summary>
<Collection("Database")>
Public Class HardwareTests

    ''' <summary>
    ''' Seeds a serial CA4000 ACU of the site with its door number 2, and returns the door as the
    ''' site's panel list loads it.
    ''' </summary>
    Friend Shared Function SeedDoor(ByVal site As Site) As Door
        ' The same ID keys the Panel row and the ACU row inserted after it.
        Dim panelID As Guid = Guid.NewGuid
        ' Panel number 1 on comms port 1 with serial BAA0001; SeedICU uses number 2 and port 2, so
        ' an ACU and an ICU seeded at one site share neither.
        TestData.Execute("INSERT INTO Panel (ID, Site_ID, Type, Name, Number, Password, OldPassword, SerialNumber, CommsType, CommsBaudRate, CommsPort, ReaderJumpers, IOCBComms, CardCountdown, LockdownLED, ReaderLED, ExtendedEntryRelay, CardLockoutSkip, SupervisionMode, ExtendedMemory, Deleted) " &
                         "VALUES (@ID, @Site, @Type, N'ACU', 1, N'VALVIVIO', N'VALVIVIO', N'BAA0001', @Serial, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0)",
                         "@ID", panelID, "@Site", site.ID, "@Type", CInt(Enums.PanelType.CA4000), "@Serial", CInt(Enums.PanelCommunicationType.Serial))
        TestData.Execute("INSERT INTO ACU (Panel_ID) VALUES (@ID)", "@ID", panelID)
        ' The door is number 2, not 1; the time zone package test indexes the package by
        ' door.Number and relies on this value.
        TestData.Execute("INSERT INTO Door (ID, Panel_ID, Number, Name, Deleted) VALUES (@ID, @Panel, 2, N'Front', 0)", "@ID", Guid.NewGuid, "@Panel", panelID)
        ' Single throws unless the site has exactly one ACU with exactly one door, so SeedDoor can
        ' run only once per site; callers get the Door as the site loads it, not the inserted row.
        Return site.Panels.OfType(Of ACU).Single.Doors.Single
    End Function

    ''' <summary>
    ''' Seeds reader number 1 of the door's ACU, assigned to the door, with Present3 settings not used
    ''' and the access level of a new group of the site in No Access, and returns the reader as the
    ''' ACU loads it.
    ''' </summary>
    Private Shared Function SeedReader(ByVal door As Door) As Reader
        ' The cast assumes the ACU's parent is a Site, as it is for panels made by SeedDoor; any
        ' other parent throws InvalidCastException.
        Dim acu As ACU = door.Parent
        Dim site As Site = DirectCast(acu.Parent, Site)
        Dim readerID As Guid = Guid.NewGuid
        Dim present3ID As Guid = Guid.NewGuid
        Dim groupID As Guid = Guid.NewGuid
        ' The Present3 row goes in before the reader, which points at it through Present3_ID.
        TestData.Execute("INSERT INTO Present3 (ID, Mode) VALUES (@ID, 0)", "@ID", present3ID)
        TestData.Execute("INSERT INTO Reader (ID, Panel_ID, Number, Name, Direction, Present3_ID, Deleted) VALUES (@ID, @Panel, 1, N'Entry', 0, @Present3, 0)",
                         "@ID", readerID, "@Panel", acu.ID, "@Present3", present3ID)
        ' Links the reader to the door; the Reader row alone only places it on the panel.
        TestData.Execute("INSERT INTO DoorReaders (Door_ID, Reader_ID) VALUES (@Door, @Reader)", "@Door", door.ID, "@Reader", readerID)
        ' Group is bracketed because it is a reserved word in SQL Server.
        TestData.Execute("INSERT INTO [Group] (ID, Number, Name, Deleted) VALUES (@ID, 1, N'Staff', 0)", "@ID", groupID)
        TestData.Execute("INSERT INTO SiteGroups (Site_ID, Group_ID) VALUES (@Site, @ID)", "@Site", site.ID, "@ID", groupID)
        ' One access level for the new group on this reader, starting on TimeZone.NotApplicable;
        ' the access level tests change or remove it and then look for this reader's row.
        TestData.Execute("INSERT INTO DoorGroupAccessLevel (Site_ID, Group_ID, Reader_ID, TimeZone_ID) VALUES (@Site, @Group, @Reader, @TimeZone)",
                         "@Site", site.ID, "@Group", groupID, "@Reader", readerID, "@TimeZone", TimeZone.NotApplicable.ID)
        ' Single holds because this is the only reader seeded on the ACU; a second SeedReader call
        ' for the same door would make it throw.
        Return acu.Readers.Single
    End Function

    ''' <summary>
    ''' Seeds an ICU of the site with one intrusion user, its installer (code 1234).
    ''' </summary>
    Private Shared Sub SeedICU(ByVal site As Site)
        Dim icuID As Guid = Guid.NewGuid
        ' The same panel columns as SeedDoor, but of the DSCPC1864 type, number 2 on port 2 and
        ' with an empty serial number.
        TestData.Execute("INSERT INTO Panel (ID, Site_ID, Type, Name, Number, Password, OldPassword, SerialNumber, CommsType, CommsBaudRate, CommsPort, ReaderJumpers, IOCBComms, CardCountdown, LockdownLED, ReaderLED, ExtendedEntryRelay, CardLockoutSkip, SupervisionMode, ExtendedMemory, Deleted) " &
                         "VALUES (@ID, @Site, @Type, N'ICU', 2, N'VALVIVIO', N'VALVIVIO', N'', @Serial, 0, 2, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0)",
                         "@ID", icuID, "@Site", site.ID, "@Type", CInt(Enums.PanelType.DSCPC1864), "@Serial", CInt(Enums.PanelCommunicationType.Serial))
        ' The one intrusion user is number 1 with PIN 1234 and IsActive 0; the clock sync and
        ' arming tests expect this 1234 back as MemoryAmount.
        TestData.Execute("INSERT INTO IntrusionUser (ID, Panel_ID, Name, Number, PIN, IsActive, Deleted) VALUES (@ID, @Panel, N'Installer', 1, 1234, 0, 0)", "@ID", Guid.NewGuid, "@Panel", icuID)
    End Sub

    ''' <summary>
    ''' Seeds a communication server and returns it as the program lists it.
    ''' </summary>
    Private Shared Function SeedCommunicationServer() As CommunicationServer
        Dim serverID As Guid = Guid.NewGuid
        ' The first eight hex digits of the new ID make the name differ from the names of servers
        ' made by other tests or runs.
        TestData.Execute("INSERT INTO CommunicationServers (ID, Name) VALUES (@ID, @Name)", "@ID", serverID, "@Name", "Comms " & serverID.ToString("N").Substring(0, 8))
        ' The cached server list is refreshed so the row just inserted can be found in it.
        ApplicationSettings.CommunicationServers.Refresh()
        Return ApplicationSettings.CommunicationServers.Single(Function(s) s.ID = serverID)
    End Function

    <Fact>
    Public Sub TheServerListRefreshesWhileAServerIsDeletedButNotSaved()
        TestData.SignIn(Enums.UserType.User)
        Dim server As CommunicationServer = SeedCommunicationServer()
        ' Delete only marks the server deleted in memory; nothing is saved, and that pending state
        ' is what the refresh must cope with.
        server.Delete()

        Try
            ' The refresh runs while the deletion is pending; an exception from it still reaches
            ' the test once the Finally block has run.
            ApplicationSettings.CommunicationServers.Refresh()
        Finally
            ' RejectChanges in Finally undoes the pending delete whether or not the refresh
            ' throws, so later tests never see the server marked deleted.
            server.RejectChanges()
        End Try
        ' Once the deletion is rejected, the server must be back in the refreshed list, so the
        ' refresh kept it rather than dropping it.
        Assert.Contains(server, ApplicationSettings.CommunicationServers)
    End Sub

    <Fact>
    Public Sub DoorCommandsQueueTheirPackageAtTheDoorsMemoryLocation()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanDisarm", "CanTimed"))
        Dim door As Door = SeedDoor(site)

        door.Unlock()
        ' 300 splits as 1×256 + 44, low byte first, which gives the two-character package asserted
        ' for one of the rows below.
        door.TimedUnlock(300)

        Dim packages As New DataTable
        ' The query picks up every package queued for this door, keyed by its ID in AccessType_ID.
        Using adapter As New SqlClient.SqlDataAdapter("SELECT MemoryLocation, RequestedAction, Package FROM ServerPackage WHERE AccessType_ID = @ID ORDER BY MemoryLocation", ApplicationSettings.ConnectionString)
            adapter.SelectCommand.Parameters.AddWithValue("@ID", door.ID)
            adapter.Fill(packages)
        End Using
        ' Two packages are expected, one per command; 1778 sorting before 770 is the order of the
        ' two values compared as text.
        Assert.Equal({"1778", "770"}, packages.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MemoryLocation"))).ToArray)
        ' Row 0, at 1778, must carry 44 then 1, the timed unlock's 300 as traced above.
        Assert.Equal(ChrW(44) & ChrW(1), packages.Rows(0)("Package"))
        Assert.Equal(CStr(ChrW(129)), packages.Rows(1)("Package"))
        ' Both packages must ask for RequestedAction 1.
        Assert.All(packages.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(1, r("RequestedAction")))
    End Sub

    <Fact>
    Public Sub TogglingAnArmedIOCBInputSendsItTheToggledCode()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanDisarm"))
        ' Only the ACU is needed here; the seeded door plays no further part.
        Dim acu As ACU = SeedDoor(site).Parent
        Dim inputID As Guid = Guid.NewGuid
        ' IOCB number 1 on the ACU, typed as an input.
        TestData.Execute("INSERT INTO IOCB (ID, Panel_ID, Number, Name, Timer, Type, Deleted) VALUES (@ID, @Panel, 1, N'Input', 0, @Type, 0)", "@ID", inputID, "@Panel", acu.ID, "@Type", CInt(Enums.IOCBType.Input))
        ' The DeviceStatus row makes the input load as manually armed, the state the toggle starts
        ' from.
        TestData.Execute("INSERT INTO DeviceStatus (Device_ID, ArmedStatus, ArmedStatusReason) VALUES (@ID, @Status, @Reason)", "@ID", inputID, "@Status", CInt(Enums.ArmedStatus.Armed), "@Reason", CInt(Enums.ArmedStatusReason.Manual))

        ' Single holds since only one IOCB input was seeded.
        acu.IOCBInputs.Single.Toggle()

        ' Reads back the one package queued for the input, keyed by its ID in AccessType_ID.
        Dim package As String = CStr(TestData.Execute("SELECT Package FROM ServerPackage WHERE AccessType_ID = @ID", "@ID", inputID))
        ' &H40 Or &H20 is &H60, that is 96; only the first character of the package is checked.
        Assert.Equal(ChrW(&H40 Or &H20), package(0))   ' the toggled code's low bits, then its lock state
    End Sub

    <Fact>
    Public Sub SavingAnACUQueuesItsPasswordPackageButSavingAnICUQueuesNone()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        SeedICU(site)
        SeedDoor(site)
        ' Both panels are read back from the site after seeding, so the saves below run on loaded
        ' objects.
        Dim acu As ACU = site.Panels.OfType(Of ACU).Single
        Dim icu As ICU = site.Panels.OfType(Of ICU).Single
        Dim server As CommunicationServer = SeedCommunicationServer()
        For Each panel As Panel In {acu, icu}
            ' Without a status row a panel reads as Disabled, and a disabled panel queues nothing.
            TestData.Execute("INSERT INTO DeviceStatus (Device_ID, Status) VALUES (@ID, @Status)", "@ID", panel.ID, "@Status", CInt(Enums.PanelStatus.Active))
            ' Both panels get the same server and new password, so the two saves differ only by
            ' panel type.
            panel.Communication.CommsLocation = server
            panel.Password = "SECRET"
        Next
        icu.Users.Single.Description = "Edited"   ' the clock sync of a saved ICU takes the code of a user not yet sent

        ' Each panel is saved on its own, the ACU first and then the ICU.
        acu.Save()
        icu.Save()

        Const passwordPackage As String = "SELECT Package FROM ServerPackage WHERE Panel_ID = @ID AND MemoryLocation = N'1288'"
        ' The ACU's row at 1288 holds the new password, a carriage return and a character 3; for
        ' the ICU the query finds no row, so Execute yields Nothing.
        Assert.Equal("SECRET" & vbCr & ChrW(3), TestData.Execute(passwordPackage, "@ID", acu.ID))
        Assert.Null(TestData.Execute(passwordPackage, "@ID", icu.ID))
    End Sub

    <Fact>
    Public Sub SavingAnICUWhoseUsersWereAllSentQueuesItsClockSync()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        SeedICU(site)
        Dim icu As ICU = site.Panels.OfType(Of ICU).Single
        icu.Communication.CommsLocation = SeedCommunicationServer()
        ' The rename gives the ICU a change to save while its one user stays unedited, so all its
        ' users count as sent.
        icu.Name = "Office"

        icu.Save()

        ' RequestedAction 209 picks the clock sync row; its MemoryAmount must still be the
        ' installer's PIN 1234 with no user pending.
        Assert.Equal(1234, CInt(TestData.Execute("SELECT MemoryAmount FROM ServerPackage WHERE Panel_ID = @ID AND RequestedAction = 209", "@ID", icu.ID)))
    End Sub

    <Fact>
    Public Sub APartitionIsArmedWhileEveryUserOfItsPanelIsEdited()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanArm"))
        SeedICU(site)
        Dim icu As ICU = site.Panels.OfType(Of ICU).Single
        ' One partition, number 1, on the ICU, so the Single call below finds it.
        TestData.Execute("INSERT INTO IntrusionPartition (ID, Panel_ID, Number, Name, Deleted) VALUES (@ID, @Panel, 1, N'Ground', 0)", "@ID", Guid.NewGuid, "@Panel", icu.ID)
        ' Editing the only user leaves every user of the panel edited, the state the arm must
        ' handle.
        icu.Users.Single.Description = "Edited"

        icu.Partitions.Single.Arm()

        ' RequestedAction 200 picks the arm package, whose MemoryAmount must be the installer's
        ' PIN 1234.
        Assert.Equal(1234, CInt(TestData.Execute("SELECT MemoryAmount FROM ServerPackage WHERE Panel_ID = @ID AND RequestedAction = 200", "@ID", icu.ID)))
    End Sub

    ''' <summary>
    ''' A zone removed from one intrusion panel and not yet saved does not keep another panel's zones
    ''' from loading.
    ''' </summary>
    <Fact>
    Public Sub AZoneRemovedFromOneICULeavesTheZonesOfAnotherListable()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        SeedICU(site)
        ' Two ICUs at one site; SeedICU gives both the number 2, so the panels differ only by ID.
        SeedICU(site)
        Dim icus As List(Of ICU) = site.Panels.OfType(Of ICU).ToList
        For Each icu As ICU In icus
            ' Each ICU gets one zone, number 1, named Hall.
            TestData.Execute("INSERT INTO IntrusionZone (ID, Panel_ID, Number, Name, Deleted) VALUES (@ID, @Panel, 1, N'Hall', 0)", "@ID", Guid.NewGuid, "@Panel", icu.ID)
        Next

        ' The removal is held in memory only; nothing is saved.
        icus(0).Zones.Remove(icus(0).Zones.Single)

        ' With the first ICU's removal pending, loading the second ICU's zones must still give its
        ' one Hall zone.
        Assert.Equal("Hall", icus(1).Zones.Single.Name)
        ' Rolls the removal back so the first ICU's zone is no longer pending deletion.
        icus(0).Zones.RejectChanges()
    End Sub

    <Fact>
    Public Sub AnIORuleWithoutInputAndOutputFailsValidation()
        ' A fresh row from DAL.IORule.Create with Nothing as the second argument leaves the input,
        ' the output panel and the output all unset.
        Dim rule As New IORule(DAL.IORule.Create, Nothing)
        Dim errors As New List(Of ValvivioValidationError)

        ' Validate returns False and adds its errors to the list passed in.
        Assert.False(rule.Validate(errors))
        Dim messages As List(Of String) = errors.Select(Function(e) e.ErrorMessage).ToList
        ' Messages are compared with the resource text itself, so the test follows any change to
        ' the wording.
        Assert.Contains(Utils.GetDataValidationResource("RequiredIORuleInput"), messages)
        Assert.Contains(Utils.GetDataValidationResource("RequiredIORuleOutputPanel"), messages)
        Assert.Contains(Utils.GetDataValidationResource("RequiredIORuleOutput"), messages)
    End Sub

    <Fact>
    Public Sub SavingTheDevicesOfSeveralACUsReportsTheErrorsOfAnEarlierOne()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        ' Two new CA4000 ACUs on the site; the first is left without a serial number,
        ' communication type or server.
        Dim withoutSerial As New ACU(site, Enums.PanelType.CA4000)
        Dim complete As New ACU(site, Enums.PanelType.CA4000)
        site.Panels.Add(withoutSerial)
        site.Panels.Add(complete)
        complete.SerialNumber = "BAA0004"
        complete.Communication.Type = Enums.PanelCommunicationType.Serial
        complete.Communication.CommsLocation = SeedCommunicationServer()

        ' Passing the incomplete ACU first checks that its errors surface as a
        ' ValvivioValidationException even though a complete ACU follows it.
        Assert.Throws(Of ValvivioValidationException)(Sub() ACU.SaveACUDevices({withoutSerial, complete}))
    End Sub

    <Fact>
    Public Sub ANewVideoDeviceIsSaved()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        Dim device As New VideoDevice(site, Enums.VideoDeviceManufacturerEnum.Exacq)
        site.VideoDevices.Add(device)
        ' The host is the one setting the test gives the device; the last video test shows that
        ' the save fails without it.
        device.Host = "192.0.2.10"

        device.Save()

        ' The join needs both the undeleted VideoDevice row and its SiteVideoDevices link to this
        ' site, so a count of 1 proves that both were written.
        Assert.Equal(1, CInt(TestData.Execute("SELECT COUNT(*) FROM VideoDevice JOIN SiteVideoDevices ON VideoDevice_ID = ID WHERE ID = @ID AND Site_ID = @Site AND Deleted = 0", "@ID", device.ID, "@Site", site.ID)))
    End Sub

    <Fact>
    Public Sub ACamerasLocationIsSavedWithItsDevice()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        Dim device As New VideoDevice(site, Enums.VideoDeviceManufacturerEnum.Exacq)
        site.VideoDevices.Add(device)
        device.Host = "192.0.2.10"
        ' A new device already has cameras; First throws if it has none.
        Dim camera As Camera = device.Cameras.First
        camera.Location = "Lobby"

        ' Only the device is saved; the camera's location must be written as part of that save.
        device.Save()

        Assert.Equal("Lobby", TestData.Execute("SELECT Location FROM Camera WHERE ID = @ID", "@ID", camera.ID))
    End Sub

    <Fact>
    Public Sub ACameraEditedAfterANewVideoDevicesFirstSaveMarksTheDeviceModified()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        Dim device As New VideoDevice(site, Enums.VideoDeviceManufacturerEnum.Exacq)
        site.VideoDevices.Add(device)
        device.Host = "192.0.2.10"
        ' The new device's first save comes before the edit, so the camera change is the only one
        ' pending.
        device.Save()

        device.Cameras.First.Location = "Lobby"

        ' After that first save, the camera edit must show on the device through WasModified.
        Assert.True(device.WasModified)
    End Sub

    <Fact>
    Public Sub SavingAVideoDeviceWithoutItsHostGivesTheValidationError()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        Dim device As New VideoDevice(site, Enums.VideoDeviceManufacturerEnum.Exacq)
        ' No host is set, so validation must stop the save.
        site.VideoDevices.Add(device)

        Assert.Throws(Of ValvivioValidationException)(Sub() device.Save())
    End Sub

    <Fact>
    Public Sub ABankDeletedButNotSavedLeavesAnotherSitesBanksLoading()
        Dim principal As ValvivioPrincipal = TestData.SignIn(Enums.UserType.User)
        Dim first As Site = TestData.SeedSite(principal)
        Dim second As Site = TestData.SeedSite(principal)
        ' One bank, Lifts, at the first site only.
        TestData.Execute("INSERT INTO Bank (ID, Site_ID, Name, Deleted) VALUES (@ID, @Site, N'Lifts', 0)", "@ID", Guid.NewGuid, "@Site", first.ID)
        Dim bank As Bank = first.Banks.Single
        ' Delete(False) leaves the deletion pending in memory.
        bank.Delete(False)

        Try
            ' Enumerating the second site's banks loads them while the first site's deletion is
            ' pending; that site has no banks, so the list must be empty.
            Assert.Empty(second.Banks)
        Finally
            ' Finally undoes the pending deletion so it does not carry into other tests.
            bank.RejectChanges()
        End Try
    End Sub

    <Fact>
    Public Sub ADoorAccessLevelIsSaved()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-GroupAccessLevels"))
        ' SeedReader creates the site's only door access level, on the seeded reader.
        Dim reader As Reader = SeedReader(SeedDoor(site))
        Dim level As DoorGroupAccessLevel = site.DoorGroupAccessLevels.Single

        ' Moves the level from NotApplicable, as seeded, to AllDay.
        level.TimeZone = TimeZone.AllDay
        ' The site saves its group access levels as a whole.
        site.SaveGroupAccessLevels()

        ' The reader's row must now hold the AllDay time zone's ID.
        Assert.Equal(TimeZone.AllDay.ID, TestData.Execute("SELECT TimeZone_ID FROM DoorGroupAccessLevel WHERE Reader_ID = @Reader", "@Reader", reader.ID))
    End Sub

    <Fact>
    Public Sub ADoorAccessLevelRemovedAfterATimeZoneEditIsDeletedOnSave()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-GroupAccessLevels"))
        Dim reader As Reader = SeedReader(SeedDoor(site))
        Dim level As DoorGroupAccessLevel = site.DoorGroupAccessLevels.Single

        level.TimeZone = TimeZone.AllDay
        ' The level is removed after its time zone edit, so at save time it is both modified and
        ' removed.
        site.DoorGroupAccessLevels.Remove(level)
        site.SaveGroupAccessLevels()

        ' The save must delete the row; an update of the edited time zone would leave one row.
        Assert.Equal(0, CInt(TestData.Execute("SELECT COUNT(*) FROM DoorGroupAccessLevel WHERE Reader_ID = @Reader", "@Reader", reader.ID)))
    End Sub

    <Fact>
    Public Sub APresent3EditIsSavedWithItsACU()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        Dim reader As Reader = SeedReader(SeedDoor(site))
        ' The reader's parent is the ACU that SeedDoor created.
        Dim acu As ACU = DirectCast(reader.Parent, ACU)

        reader.Present3.Mode = Enums.Present3Mode.DoorToggle
        ' WasModified is checked before the ACU's own fields change, so only the Present3 edit can
        ' have set it.
        Assert.True(acu.WasModified)
        acu.SerialNumber = "BAA0003"
        acu.Communication.CommsLocation = SeedCommunicationServer()
        ' Saving the ACU must also write the reader's Present3 row.
        acu.Save()

        Assert.Equal(CInt(Enums.Present3Mode.DoorToggle), TestData.Execute("SELECT Mode FROM Present3 WHERE ID = @ID", "@ID", reader.Present3.ID))
    End Sub

    <Fact>
    Public Sub ANewACUIsUploaded()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Master"))
        Dim acu As New ACU(site, Enums.PanelType.CA4000)
        site.Panels.Add(acu)
        acu.SerialNumber = "BAA0002"
        acu.Communication.Type = Enums.PanelCommunicationType.Serial
        acu.Communication.CommsLocation = SeedCommunicationServer()
        ' The ACU is saved before the upload, so the upload works on a stored panel.
        acu.Save()

        ' A hardware settings upload of the new panel.
        acu.PanelUpload(Enums.UploadType.HardwareSettingsUpload)

        ' Exactly one Upload transaction item must name the ACU's ID.
        Assert.Equal(1, CInt(TestData.Execute("SELECT COUNT(*) FROM SystemTransaction t JOIN SystemTransactionItems i ON i.SystemTransaction_ID = t.ID WHERE i.ObjectID = @ID AND t.Type = @Type",
                                              "@ID", acu.ID, "@Type", CInt(Enums.SystemTransactionType.Upload))))
    End Sub

    <Fact>
    Public Sub TheDeviceImageScreensFindARowForEachDeviceTypeAndStatus()
        ' The fourteen device types, in the order the default image list must give them.
        Dim types As Enums.DeviceType() = {Enums.DeviceType.Door, Enums.DeviceType.Reader, Enums.DeviceType.AuxiliaryOutput, Enums.DeviceType.Input, Enums.DeviceType.IOCBInput,
                                           Enums.DeviceType.IOCBOutput, Enums.DeviceType.Floor, Enums.DeviceType.IntrusionPartition, Enums.DeviceType.IntrusionZone,
                                           Enums.DeviceType.Camera, Enums.DeviceType.Panel, Enums.DeviceType.IntrusionArea, Enums.DeviceType.EPlexDoor, Enums.DeviceType.Gateway}

        ' The arrays are compared by position, so both the set of types and their order must
        ' match.
        Assert.Equal(types, ApplicationSettings.DefaultDeviceImages.Select(Function(i) i.Type).ToArray)
        ' Looking up each DeviceStatusImages value must return the entry of that same status.
        For Each status As Enums.DeviceStatusImages In [Enum].GetValues(GetType(Enums.DeviceStatusImages))
            Assert.Equal(status, ApplicationSettings.DeviceStatusImages(status).Status)
        Next
        ' The status image list holds exactly 23 entries.
        Assert.Equal(23, ApplicationSettings.DeviceStatusImages.Count)
    End Sub

    <Fact>
    Public Sub ADoorOnTheSitesSecondTimeZoneGetsThatZonesNumberInItsPackage()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        Dim door As Door = SeedDoor(site)
        ' Two schedule time zones, numbered 1 and 2 at the site.
        For number As Integer = 1 To 2
            Dim zoneID As Guid = Guid.NewGuid
            TestData.Execute("INSERT INTO TimeZone (ID, Name, Type, Deleted) VALUES (@ID, @Name, @Type, 0)", "@ID", zoneID, "@Name", "Zone " & number, "@Type", CInt(Enums.ScheduleTypes.ValvivioSchedule))
            TestData.Execute("INSERT INTO SiteTimeZones (Site_ID, TimeZone_ID, TimeZoneNumber) VALUES (@Site, @ID, @Number)", "@Site", site.ID, "@ID", zoneID, "@Number", number)
        Next
        ' The door takes the site's zone number 2.
        door.AssignedTimeZone = site.TimeZones.Single(Function(t) t.Number = 2).TimeZone

        ' The package row is built for the door's ACU and not saved; only its Package column is
        ' read.
        Dim package As String = CStr(DirectCast(Comms.CreateAssignTZToDoorsPackageRow(door.Parent), DataRow)("Package"))

        ' The door is number 2, so index 2 is checked: index 0 is the shunt byte and index 1
        ' belongs to door 1, and index 2 must hold zone number 2.
        Assert.Equal(ChrW(2), package(door.Number))   ' after the shunt byte, one byte per door
    End Sub

    <Fact>
    Public Sub ADoorRevertsToItsScheduleWhileItsPanelHoldsTheStatusOfAScheduleTheSiteNoLongerHas()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanRevertToSchedule"))
        Dim door As Door = SeedDoor(site)
        ' Two schedules: one the site keeps as its zone number 1, and one the site never gets.
        Dim assignedID As Guid = Guid.NewGuid, goneID As Guid = Guid.NewGuid
        For Each zoneID As Guid In {assignedID, goneID}
            TestData.Execute("INSERT INTO TimeZone (ID, Name, Type, Deleted) VALUES (@ID, N'Zone', @Type, 0)", "@ID", zoneID, "@Type", CInt(Enums.ScheduleTypes.ValvivioSchedule))
        Next
        ' Only the assigned zone joins the site.
        TestData.Execute("INSERT INTO SiteTimeZones (Site_ID, TimeZone_ID, TimeZoneNumber) VALUES (@Site, @ID, 1)", "@Site", site.ID, "@ID", assignedID)
        ' The panel holds status 1 for the zone the site does not have, so that status matches
        ' none of the site's zones.
        TestData.Execute("INSERT INTO TimeZoneStatus (TimeZone_ID, Panel_ID, Status) VALUES (@ID, @Panel, 1)", "@ID", goneID, "@Panel", door.Parent.ID)
        door.AssignedTimeZone = site.TimeZones.Single(Function(t) t.TimeZone.ID = assignedID).TimeZone

        door.RevertToTimeZoneAssigned()   ' the assigned schedule has no status, so nothing is sent

        ' No package may be queued for the door.
        Assert.Null(TestData.Execute("SELECT Package FROM ServerPackage WHERE AccessType_ID = @ID", "@ID", door.ID))
    End Sub

    <Fact>
    Public Sub ADoorGroupRefreshedWithItsChangesKeepsATimeZoneTakenOffIt()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-Doors"))
        Dim doorGroupID As Guid = Guid.NewGuid
        ' The door group has number 0 and one schedule, AllDay.
        TestData.Execute("INSERT INTO DoorGroup (ID, Site_ID, Number, Name, Deleted) VALUES (@ID, @Site, 0, N'Wing', 0)", "@ID", doorGroupID, "@Site", site.ID)
        TestData.Execute("INSERT INTO DoorGroupSchedules (DoorGroup_ID, TimeZone_ID) VALUES (@Group, @TimeZone)", "@Group", doorGroupID, "@TimeZone", TimeZone.AllDay.ID)
        Dim doorGroup As DoorGroup = site.DoorGroups.Single(Function(g) g.ID = doorGroupID)
        Dim schedule As DoorGroupSchedule = doorGroup.Schedules.Single

        ' The removal is pending only.
        doorGroup.Schedules.Remove(schedule)
        ' Refresh(True) reloads the group while keeping its pending changes.
        doorGroup.Refresh(True)

        ' The removed schedule must stay out of the list, and its row must stay Deleted, so the
        ' removal is still pending after the refresh.
        Assert.Empty(doorGroup.Schedules)
        Assert.Equal(DataRowState.Deleted, schedule._row.RowState)
    End Sub

    <Fact>
    Public Sub ATimeZoneTakenOffOneDoorGroupLeavesAnotherDoorGroupsSchedulesLoading()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-Doors"))
        ' Two door groups, each with the same AllDay schedule.
        Dim doorGroupIDs As Guid() = {Guid.NewGuid, Guid.NewGuid}
        For Each doorGroupID As Guid In doorGroupIDs
            TestData.Execute("INSERT INTO DoorGroup (ID, Site_ID, Number, Name, Deleted) VALUES (@ID, @Site, 0, N'Wing', 0)", "@ID", doorGroupID, "@Site", site.ID)
            TestData.Execute("INSERT INTO DoorGroupSchedules (DoorGroup_ID, TimeZone_ID) VALUES (@Group, @TimeZone)", "@Group", doorGroupID, "@TimeZone", TimeZone.AllDay.ID)
        Next
        Dim first As DoorGroup = site.DoorGroups.Single(Function(g) g.ID = doorGroupIDs(0))

        ' The first group's schedule is removed and not saved.
        first.Schedules.Remove(first.Schedules.Single)

        ' The second group must still load its own single schedule.
        Assert.Single(site.DoorGroups.Single(Function(g) g.ID = doorGroupIDs(1)).Schedules)
    End Sub

    <Fact>
    Public Sub ARenamedDoorGroupIsAuditedInItsSite()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-Doors"))
        Dim doorGroupID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO DoorGroup (ID, Site_ID, Number, Name, Deleted) VALUES (@ID, @Site, 0, N'Wing', 0)", "@ID", doorGroupID, "@Site", site.ID)
        Dim doorGroup As DoorGroup = site.DoorGroups.Single(Function(g) g.ID = doorGroupID)

        doorGroup.Name = "East Wing"
        doorGroup.Save()

        ' The audit transaction recorded for the door group must carry the ID of the group's site.
        Assert.Equal(site.ID, TestData.Execute("SELECT t.Site_ID FROM SystemTransaction t JOIN SystemTransactionItems i ON i.SystemTransaction_ID = t.ID WHERE i.ObjectID = @ID", "@ID", doorGroupID))
    End Sub

    <Fact>
    Public Sub AReaderTakenOffOneSitesAlarmWatchLeavesAnotherSitesAlarmWatchLoading()
        Dim principal As ValvivioPrincipal = TestData.SignIn(Enums.UserType.User)
        Dim sites As Site() = {TestData.SeedSite(principal), TestData.SeedSite(principal)}
        Dim readers As New List(Of Reader)
        For Each site As Site In sites
            ' Each site gets its own door and reader.
            readers.Add(SeedReader(SeedDoor(site)))
            ' One alarm watch per site, listing that site's reader.
            TestData.Execute("INSERT INTO AlarmWatch (Site_ID) VALUES (@Site)", "@Site", site.ID)
            TestData.Execute("INSERT INTO AlarmWatchReaders (Site_ID, Reader_ID) VALUES (@Site, @Reader)", "@Site", site.ID, "@Reader", readers.Last.ID)
        Next

        ' Only the first site's watch loses its reader, and only in memory.
        sites(0).AlarmWatch.Readers.Remove(readers(0))

        ' The second site's watch must list just its own reader.
        Assert.Equal({readers(1).ID}, sites(1).AlarmWatch.Readers.Select(Function(r) r.ID).ToArray)
    End Sub

    ''' <summary>
    ''' The partition and area panes offer a site's intrusion panels only: they cast the panel to an ICU.
    ''' </summary>
    <Fact>
    Public Sub ThePartitionAndAreaPanesOfferOnlyTheSitesIntrusionPanels()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        ' An ICU inserted directly, with no intrusion user.
        TestData.Execute("INSERT INTO Panel (ID, Site_ID, Type, Name, Number, Password, OldPassword, SerialNumber, CommsType, CommsBaudRate, CommsPort, ReaderJumpers, IOCBComms, CardCountdown, LockdownLED, ReaderLED, ExtendedEntryRelay, CardLockoutSkip, SupervisionMode, ExtendedMemory, Deleted) " &
                         "VALUES (@ID, @Site, @Type, N'ICU', 2, N'VALVIVIO', N'VALVIVIO', N'', @Serial, 0, 2, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0)",
                         "@ID", Guid.NewGuid, "@Site", site.ID, "@Type", CInt(Enums.PanelType.DSCPC1864), "@Serial", CInt(Enums.PanelCommunicationType.Serial))
        ' SeedDoor adds an ACU, the panel the panes must leave out.
        SeedDoor(site)

        ' Built without the StatusViewModel constructor, whose site pick names a view model that needs WPF.
        Dim partitions As PartitionStatusViewModel = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(PartitionStatusViewModel)), PartitionStatusViewModel)
        Dim areas As AreaStatusViewModel = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(AreaStatusViewModel)), AreaStatusViewModel)
        partitions.SelectedSite = site
        areas.SelectedSite = site

        ' Each pane must list just the ICU, by the name given in the insert.
        Assert.Equal({"ICU"}, partitions.Panels.Select(Function(p) p.Name).ToArray)
        Assert.Equal({"ICU"}, areas.Panels.Select(Function(p) p.Name).ToArray)
    End Sub

    <Fact>
    Public Sub ALoadedPanelWithoutAGeographicZoneTakesOne()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        SeedICU(site)   ' with no RegionalTimeZone
        Dim icu As ICU = site.Panels.OfType(Of ICU).Single

        ' Setting the zone must take effect on a panel that was loaded without one.
        icu.RegionalTimeZone = TimeZoneInfo.Utc

        Assert.Equal(TimeZoneInfo.Utc.Id, icu.RegionalTimeZone.Id)
    End Sub

    <Fact>
    Public Sub ANewDMPXR550GetsItsZonesAndAreas()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))

        ' The constructor alone fills the zones and areas for this panel type; nothing is saved.
        Dim icu As New ICU(site, Enums.PanelType.DMPXR550)

        ' A DMPXR550 gets 64 zones and 32 areas.
        Assert.Equal(64, icu.Zones.Count)
        Assert.Equal(32, icu.Areas.Count)
    End Sub

    <Fact>
    Public Sub AReaderEditOnANewECUMarksItModifiedOnceItsChangesAreAccepted()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        TestData.Execute("INSERT INTO Bank (ID, Site_ID, Name, Deleted) VALUES (@ID, @Site, N'Lifts', 0)", "@ID", Guid.NewGuid, "@Site", site.ID)
        ' The new ECU is built for the site's one bank but is not added to it.
        Dim ecu As New ECU(site, site.Banks.Single, Enums.PanelType.EC2000)
        ecu.AcceptChanges()   ' as a save does after its commit

        ' Readers come with the new ECU; First takes one of them.
        ecu.Readers.First.AntiPassback = True

        ' With the construction changes accepted, only the reader edit can mark the ECU modified.
        Assert.True(ecu.WasModified)
    End Sub

    ''' <summary>
    ''' A new ECU added to a bank is stored when the bank is saved.
    ''' </summary>
    <Fact>
    Public Sub ANewECUIsStoredWhenItsBankIsSaved()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User))
        TestData.Execute("INSERT INTO Bank (ID, Site_ID, Name, Deleted) VALUES (@ID, @Site, N'Lifts', 0)", "@ID", Guid.NewGuid, "@Site", site.ID)
        Dim bank As Bank = site.Banks.Single
        Dim ecu As New ECU(site, bank, Enums.PanelType.EC2000)
        ' The ECU joins the bank's ECU list, which is how the bank's save reaches it.
        bank.ECUs.Add(ecu)
        ' Serial number, communication type and server are set as in the ACU tests whose saves
        ' succeed.
        ecu.SerialNumber = "FAA0001"
        ecu.Communication.Type = Enums.PanelCommunicationType.Serial
        ecu.Communication.CommsLocation = SeedCommunicationServer()

        bank.Save()

        ' One undeleted ECU row must reference the bank.
        Assert.Equal(1, CInt(TestData.Execute("SELECT COUNT(*) FROM ECU WHERE Bank_ID = @Bank AND Deleted = 0", "@Bank", bank.ID)))
    End Sub

    <Fact>
    Public Sub SettingAGatewayChannelThatIsOnLeavesItOn()
        TestData.SignIn(Enums.UserType.User)
        Dim row As DataRow = DAL.Gateway.Create()
        ' 1 << 11 is 2048, bit 11 of Channels, so channel 11 starts on.
        row("Channels") = 1 << 11
        Dim gateway As New Gateway(row)

        ' Setting it to True again must keep bit 11 set rather than flip it off.
        gateway.Channel11 = True

        Assert.True(gateway.Channel11)
    End Sub

    <Fact>
    Public Sub UpdatingTheFirmwareOfAGatewayWithAnOlderDottedVersionGivesTheValidationError()
        TestData.SignIn(Enums.UserType.Administrator)
        Dim row As DataRow = DAL.Gateway.Create()
        ' A four-part dotted controller version.
        row("ControllerVersion") = "2.0.7.5"
        Dim gateway As New Gateway(row)

        ' UpdateFirmware must throw the DataAnnotations ValidationException for this version.
        Assert.Throws(Of ComponentModel.DataAnnotations.ValidationException)(Sub() gateway.UpdateFirmware())
    End Sub

End Class
