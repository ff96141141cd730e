Imports Valvivio

<Collection("Database")>
Public Class HardwareTests

    ''' <summary>
    ''' Seeds a serial CA4000 ACU of the site with its door number 2, and returns the door as the
    ''' site's panel list loads it.
    ''' </summary>
    Private Shared Function SeedDoor(ByVal site As Site) As Door
        Dim panelID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO Panel (ID, Site_ID, Type, Name, Number, Password, OldPassword, SerialNumber, CommsType, CommsBaudRate, CommsPort, ReaderJumpers, IOCBComms, CardCountdown, LockdownLED, ReaderLED, ExtendedEntryRelay, CardLockoutSkip, SupervisionMode, ExtendedMemory, Deleted) " &
                         "VALUES (@ID, @Site, @Type, N'ACU', 1, N'VALVIVIO', N'VALVIVIO', N'BAA0001', @Serial, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0)",
                         "@ID", panelID, "@Site", site.ID, "@Type", CInt(Enums.PanelType.CA4000), "@Serial", CInt(Enums.PanelCommunicationType.Serial))
        TestData.Execute("INSERT INTO ACU (Panel_ID) VALUES (@ID)", "@ID", panelID)
        TestData.Execute("INSERT INTO Door (ID, Panel_ID, Number, Name, Deleted) VALUES (@ID, @Panel, 2, N'Front', 0)", "@ID", Guid.NewGuid, "@Panel", panelID)
        Return site.Panels.OfType(Of ACU).Single.Doors.Single
    End Function

    <Fact>
    Public Sub DoorCommandsQueueTheirPackageAtTheDoorsMemoryLocation()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "CanDisarm", "CanTimed"))
        Dim door As Door = SeedDoor(site)

        door.Unlock()
        door.TimedUnlock(300)

        Dim packages As New DataTable
        Using adapter As New SqlClient.SqlDataAdapter("SELECT MemoryLocation, RequestedAction, Package FROM ServerPackage WHERE AccessType_ID = @ID ORDER BY MemoryLocation", ApplicationSettings.ConnectionString)
            adapter.SelectCommand.Parameters.AddWithValue("@ID", door.ID)
            adapter.Fill(packages)
        End Using
        Assert.Equal({"1778", "770"}, packages.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MemoryLocation"))).ToArray)
        Assert.Equal(ChrW(44) & ChrW(1), packages.Rows(0)("Package"))
        Assert.Equal(CStr(ChrW(129)), packages.Rows(1)("Package"))
        Assert.All(packages.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(1, r("RequestedAction")))
    End Sub

    <Fact>
    Public Sub AnIORuleWithoutInputAndOutputFailsValidation()
        Dim rule As New IORule(DAL.IORule.Create, Nothing)
        Dim errors As New List(Of ValvivioValidationError)

        Assert.False(rule.Validate(errors))
        Dim messages As List(Of String) = errors.Select(Function(e) e.ErrorMessage).ToList
        Assert.Contains(Utils.GetDataValidationResource("RequiredIORuleInput"), messages)
        Assert.Contains(Utils.GetDataValidationResource("RequiredIORuleOutputPanel"), messages)
        Assert.Contains(Utils.GetDataValidationResource("RequiredIORuleOutput"), messages)
    End Sub

End Class
