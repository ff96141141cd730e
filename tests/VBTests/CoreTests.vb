Imports System.Security.Principal
Imports System.Threading
Imports Valvivio

<Collection("Database")>
Public Class CoreTests

    ''' <summary>
    ''' Builds a PersonType over a one-row DataTable that lives only in memory and has the four
    ''' columns it reads, so these tests need no database. Passing DBNull.Value as the name leaves
    ''' the required Name empty.
    ''' </summary>
    Private Shared Function NewPersonType(ByVal name As Object) As PersonType
        Dim table As New DataTable("PersonType")
        table.Columns.Add("ID", GetType(Guid))
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("IsVisitor", GetType(Boolean))
        table.Columns.Add("EPlexPersonType", GetType(Integer))
        Dim row As DataRow = table.Rows.Add(Guid.NewGuid, name, False, 0)
        ' AcceptChanges makes these values the row's original ones. Later edits and RejectChanges
        ' are then measured against "Staff", not against a row still in the Added state.
        row.AcceptChanges()
        Return New PersonType(row)
    End Function

    <Fact>
    Public Sub PropertyHistoryKeepsTheLoadedValueAndRejectChangesRestoresIt()
        Dim type As PersonType = NewPersonType("Staff")

        ' Two edits in a row let the test check what the history keeps between the loaded value
        ' and the latest one.
        type.Name = "Supervisor"
        type.Name = "Guard"

        Assert.True(type.WasModified)
        ' The history holds one entry, from the loaded "Staff" to the last value "Guard"; the
        ' middle value "Supervisor" does not appear.
        Assert.Equal("Name: Staff -> Guard", type._propertyHistory.ToString)
        ' RejectChanges must restore the loaded value and also clear both the modified flag and
        ' the history, as the three asserts below check.
        type.RejectChanges()
        Assert.Equal("Staff", type.Name)
        Assert.False(type.WasModified)
        Assert.Empty(type._propertyHistory)
    End Sub

    <Fact>
    Public Sub ValidateNamesTheMissingRequiredProperty()
        Dim type As PersonType = NewPersonType(DBNull.Value)
        Dim errors As New List(Of ValvivioValidationError)

        ' Validate returns False and adds exactly one error to the list it is given, and that
        ' error names the Name property.
        Assert.False(type.Validate(errors))
        Dim nameError As ValvivioValidationError = Assert.Single(errors)
        Assert.Contains("Name", nameError.PropertyNames)
        Assert.False(String.IsNullOrEmpty(nameError.ErrorMessage))
    End Sub

    <Fact>
    Public Sub AFailedConnectionMarksTheDatabaseUnreachableOnce()
        ' The real connection string is kept so the Finally block can put it back for the other
        ' tests in the shared "Database" collection.
        Dim connectionString As String = ApplicationSettings.ConnectionString
        Dim states As New List(Of DAL.DatabaseStateChangedEventArgs.DatabaseState)
        ' Records every state the event reports, so the test can count how many times it was
        ' raised.
        Dim handler As DAL.DatabaseStateChangedEventHandler = Sub(sender, e) states.Add(e.CurrentState)
        ' Starting from reachable makes the first failure a change of state, which is what raises
        ' the event.
        DAL.DatabaseState.CanConnect = True
        AddHandler DAL.DatabaseState.DatabaseStateChanged, handler
        Try
            ' Port 1 on loopback, a one-second timeout and pooling off make each open fail
            ' quickly. With pooling off, no pooled connection can be reused.
            ApplicationSettings.ConnectionString = "Data Source=127.0.0.1,1;Initial Catalog=Valvivio;User ID=sa;Password=x;Connect Timeout=1;Pooling=false"

            ' The first failed open returns False and switches the shared flag to unreachable.
            Assert.False(DAL.Common.OpenConnection(DAL.Common.GetNewConnectionNoSQLServerCheck()))
            Assert.False(DAL.DatabaseState.CanConnect)
            ' A second failure while already unreachable must not raise the event again, so
            ' Assert.Single below sees only the one ConnectionFailed.
            Assert.False(DAL.Common.OpenConnection(DAL.Common.GetNewConnectionNoSQLServerCheck()))

            Assert.Equal(DAL.DatabaseStateChangedEventArgs.DatabaseState.ConnectionFailed, Assert.Single(states))
        Finally
            ' Handler, connection string and flag are all static state, so each is restored even
            ' when an assert fails.
            RemoveHandler DAL.DatabaseState.DatabaseStateChanged, handler
            ApplicationSettings.ConnectionString = connectionString
            DAL.DatabaseState.CanConnect = True
        End Try
    End Sub

    <Fact>
    Public Sub LoginChecksThePasswordAndCountsAFailedAttempt()
        TestData.AddTrialSeat()
        Dim userName As String = TestData.SeedUser(Enums.UserType.User, "Secret#1")

        ' A wrong password gives back a principal whose identity is a ValvivioInvalidIdentity that
        ' is not authenticated, rather than throwing.
        Dim wrong As IPrincipal = ValvivioPrincipal.Login(userName, "Secret#2")
        Assert.IsType(Of ValvivioInvalidIdentity)(wrong.Identity)
        Assert.False(wrong.Identity.IsAuthenticated)
        ' The failed attempt is written to FailedLoginAttempts, and its count is 1 after this
        ' first failure.
        Assert.Equal(1, CInt(TestData.Execute("SELECT NumberOfAttempts FROM FailedLoginAttempts WHERE UserName = @Name", "@Name", userName)))

        ' One failed attempt does not block a later login with the right password.
        Dim right As IPrincipal = ValvivioPrincipal.Login(userName, "Secret#1")
        Assert.IsType(Of ValvivioPrincipal)(right)
        Assert.True(right.Identity.IsAuthenticated)
        Assert.Equal(userName, right.Identity.Name)
    End Sub

    <Fact>
    Public Sub AUserMadeAsTheUserPageMakesHimSignsInWithHisPassword()
        Dim master As ValvivioPrincipal = TestData.SignIn(Enums.UserType.Master, "Add-Users")
        TestData.AddTrialSeat()
        ' Eight hex characters from a new GUID keep the user name unique in the database that the
        ' whole collection shares.
        Dim userName As String = "uma" & Guid.NewGuid.ToString("N").Substring(0, 8)

        ' As UserSearch's Add and UserPage's boxes and Save do.
        Dim user As ValvivioPrincipal = master.Principals.Create()
        user.GivenName = "Uma"
        user.Identity_Name = userName
        ' The password is given to CreateIdentity and also set on the identity it returns, the way
        ' the user page does both.
        user.CreateIdentity("Secret#1").Password = "Secret#1"
        user.Save()

        ' The password given on the page is temporary: the first login asks for a new one.
        Dim first As ValvivioPrincipal = Assert.IsType(Of ValvivioPrincipal)(ValvivioPrincipal.Login(userName, "Secret#1"))
        ' A password set when the user was made counts as temporary, so the first login reports
        ' PasswordChangeRequired.
        Assert.True(first.PasswordChangeRequired)
        ' The new user is made the thread's principal before the change, as it would be after a
        ' real sign-in.
        Thread.CurrentPrincipal = first
        Assert.True(ValvivioPrincipal.ChangeLoggedInUserPassword(userName, "Secret#1", "Secret#2"))
        ' After the change, the same principal object stays authenticated and keeps its name.
        Assert.True(first.Identity.IsAuthenticated)
        Assert.Equal(userName, first.Identity_Name)
        ' A fresh login with the new password must now succeed.
        Assert.True(ValvivioPrincipal.Login(userName, "Secret#2").Identity.IsAuthenticated)
    End Sub

    <Fact>
    Public Sub AnExistingUserWhosePasswordTheUserPageChangesSignsInWithIt()
        Dim master As ValvivioPrincipal = TestData.SignIn(Enums.UserType.Master, "Edit-Users")
        TestData.AddTrialSeat()
        Dim userName As String = TestData.SeedUser(Enums.UserType.User, "Secret#1")

        ' As UserPage does for a user chosen from the list: its change-forgotten-password box and Save.
        Dim user As ValvivioPrincipal = master.Principals.First(Function(p) p.Identity_Name = userName)
        ' Reloads the chosen user before editing, as the page does when a user is picked from the
        ' list.
        user.Refresh(False)
        ' If the identity is not a ValvivioIdentity, no password is set and the login below fails
        ' the test.
        Dim ident As ValvivioIdentity = TryCast(user.Identity, ValvivioIdentity)
        If ident IsNot Nothing Then ident.Password = "Secret#3"
        user.Save()

        Dim signedIn As ValvivioPrincipal = Assert.IsType(Of ValvivioPrincipal)(ValvivioPrincipal.Login(userName, "Secret#3"))
        ' A password changed for an existing user is also temporary: the next login requires a
        ' change.
        Assert.True(signedIn.PasswordChangeRequired)
    End Sub

    <Fact>
    Public Sub AUserMadeWithOnlyCreateIdentitySignsInWithItsPassword()
        Dim master As ValvivioPrincipal = TestData.SignIn(Enums.UserType.Master, "Add-Users")
        TestData.AddTrialSeat()
        Dim userName As String = "ida" & Guid.NewGuid.ToString("N").Substring(0, 8)

        Dim user As ValvivioPrincipal = master.Principals.Create()
        user.GivenName = "Ida"
        user.Identity_Name = userName
        ' Only CreateIdentity is called here, and no Password setter, yet the login below must
        ' still succeed.
        user.CreateIdentity("Secret#1")
        user.Save()

        Assert.IsType(Of ValvivioPrincipal)(ValvivioPrincipal.Login(userName, "Secret#1"))
    End Sub

    <Fact>
    Public Sub AnIdentityReadBeforeItsUserWasDeactivatedNoLongerSignsIn()
        Dim userName As String = TestData.SeedUser(Enums.UserType.User, "Secret#1")
        ' While the user is active, the login returns an identity.
        Assert.NotNull(ValvivioIdentity.Login(userName, "Secret#1"))

        ' The user is deactivated straight in the database, outside the object layer, so anything
        ' read by the first login is now out of date.
        TestData.Execute("UPDATE ValvivioPrincipal SET IsActive = 0 WHERE Identity_Name = @Name", "@Name", userName)

        ' The second login must see the inactive flag and return Nothing, rather than reuse the
        ' identity read before.
        Assert.Null(ValvivioIdentity.Login(userName, "Secret#1"))
    End Sub

    <Fact>
    Public Sub ARoleRemovedButNotSavedLeavesOtherUsersRolesReadable()
        Dim master As ValvivioPrincipal = TestData.SignIn(Enums.UserType.Master, "Edit-Users")
        ' Both users get the same role, so removing it from one could leak into how the other's
        ' roles are read.
        Dim first As String = TestData.SeedUser(Enums.UserType.User, "Secret#1", "Add-Visits")
        Dim second As String = TestData.SeedUser(Enums.UserType.User, "Secret#1", "Add-Visits")
        Dim editing As ValvivioPrincipal = master.Principals.First(Function(p) p.Identity_Name = first)

        ' The removal is only pending; nothing is saved.
        editing.RemoveRole("Add-Visits")
        Try
            ' The other user's role check must still find the role while the first user's removal
            ' is unsaved.
            Assert.True(master.Principals.First(Function(p) p.Identity_Name = second).HasRole("Add-Visits"))
        Finally
            ' Rejecting in Finally keeps the principal list that the tests share free of the
            ' pending removal.
            editing.RejectChanges()
        End Try
    End Sub

    <Fact>
    Public Sub SavingAUserWithoutNamesGivesTheValidationError()
        Dim master As ValvivioPrincipal = TestData.SignIn(Enums.UserType.Master, "Add-Users")
        Dim user As ValvivioPrincipal = master.Principals.Create()

        ' Saving a new user with no names throws ValvivioValidationException, and one of its
        ' errors names GivenName.
        Dim thrown As ValvivioValidationException = Assert.Throws(Of ValvivioValidationException)(Sub() user.Save())
        Assert.Contains(thrown.InvalidPropertyErrors, Function(e) e.PropertyNames.Contains("GivenName"))
    End Sub

    <Fact>
    Public Sub ADeletedSiteLeavesTheSiteLists()
        Dim principal As ValvivioPrincipal = TestData.SignIn(Enums.UserType.User, "Master")
        ' A second site is seeded first, so the user still has a site after the deletion.
        TestData.SeedSite(principal)
        Dim site As Site = TestData.SeedSite(principal)
        Dim siteID As Guid = site.ID

        ' Delete returns True; the row stays in the table with Deleted set, as the next assert
        ' reads.
        Assert.True(principal.EnrolledSites.Delete(site))

        Assert.True(CBool(TestData.Execute("SELECT Deleted FROM Site WHERE ID = @ID", "@ID", siteID)))
        ' Both checks compare by reference: the same Site instance must be gone from the user's
        ' list and from the ApplicationSettings.Sites list.
        Assert.DoesNotContain(principal.EnrolledSites, Function(s) s Is site)
        Assert.DoesNotContain(ApplicationSettings.Sites, Function(s) s Is site)
    End Sub

    ''' <summary>
    ''' Changes rejected on a site leave its next save without anti-passback resets for its panels.
    ''' </summary>
    <Fact>
    Public Sub ASiteSavedAfterRejectedChangesQueuesNoAntiPassbackReset()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-SiteInformation"))
        ' The seeded door's Parent is its panel, whose ID is used to count the ServerPackage rows
        ' queued for it.
        Dim panelID As Guid = HardwareTests.SeedDoor(site).Parent.ID
        site.Description = "Rejected"
        ' The rejected edit comes before the saved one, so the save below runs on a site that has
        ' already had changes rejected.
        site.RejectChanges()

        site.Description = "Saved"
        site.Save()

        ' No ServerPackage row may exist for the panel after the save.
        Assert.Equal(0, CInt(TestData.Execute("SELECT COUNT(*) FROM ServerPackage WHERE Panel_ID = @ID", "@ID", panelID)))
    End Sub

    ''' <summary>
    ''' Taking away the only working site swaps the user to the other enrolled sites.
    ''' </summary>
    <Fact>
    Public Sub RemovingTheOnlyWorkingSiteSwapsToTheOtherEnrolledSites()
        Dim principal As ValvivioPrincipal = TestData.SignIn(Enums.UserType.User)
        Dim other As Site = TestData.SeedSite(principal)
        Dim site As Site = TestData.SeedSite(principal)
        ' Reset narrows the working sites to just this one, although the user is enrolled in both.
        principal.Sites.Reset(New List(Of Site) From {site})

        ' Removing the only working site still reports success.
        Assert.True(principal.Sites.Remove(site))

        ' The working sites become exactly the other enrolled site, the same instance that was
        ' seeded.
        Assert.Same(other, Assert.Single(principal.Sites))
    End Sub

    <Fact>
    Public Sub RestoringTheBackupBringsBackARowDeletedSinceThen()
        Dim holidayID As Guid = Guid.NewGuid
        ' The holiday row is written before the backup, so the backup contains it.
        TestData.Execute("INSERT INTO Holiday (ID, Name, Deleted) VALUES (@ID, N'Backed up', 0)", "@ID", holidayID)
        Dim maintenance As New DatabaseMaintenance
        ' Both values start as Nothing; Backup fills them in, and the test combines them into the
        ' backup file path.
        Dim folder As String = Nothing, fileName As String = Nothing

        maintenance.Backup(folder, fileName, False)
        ' The row is deleted outright after the backup, so only a restore can bring it back.
        TestData.Execute("DELETE FROM Holiday WHERE ID = @ID", "@ID", holidayID)

        Dim backupFile As String = IO.Path.Combine(folder, fileName)
        Assert.True(IO.File.Exists(backupFile))
        Assert.True(maintenance.Restore(backupFile))
        ' After Restore returns True, exactly one row with that ID exists again.
        Assert.Equal(1, CInt(TestData.Execute("SELECT COUNT(*) FROM Holiday WHERE ID = @ID", "@ID", holidayID)))
    End Sub

    <Fact>
    Public Sub ASiteAddedToAUserStaysThroughARefreshThatKeepsChanges()
        Dim master As ValvivioPrincipal = TestData.SignIn(Enums.UserType.Master, "Edit-Users")
        Dim site As Site = TestData.SeedSite(master)
        Dim userName As String = TestData.SeedUser(Enums.UserType.User, "Secret#1")
        Dim user As ValvivioPrincipal = master.Principals.First(Function(p) p.Identity_Name = userName)

        ' The added site is not saved; Refresh(True) must keep that unsaved addition, by the same
        ' instance.
        user.EnrolledSites.Add(site)
        user.EnrolledSites.Refresh(True)

        Assert.Contains(user.EnrolledSites, Function(s) s Is site)
    End Sub

    <Fact>
    Public Sub SavingEmptyPreferencesClearsALoadedRow()
        Dim principalID As Guid = Guid.NewGuid
        ' A three-byte layout gives the row a non-null value to clear.
        TestData.Execute("INSERT INTO ValvivioPrincipalPreferences (ValvivioPrincipal_ID, StatusLayoutXML) VALUES (@ID, @Layout)", "@ID", principalID, "@Layout", New Byte() {1, 2, 3})
        ' GetPreferences loads the row into the data layer's cache; that is the row passed to
        ' SaveEmptyPreferences.
        Dim row As DataRow = DAL.ValvivioPrincipalPreferences.GetPreferences(principalID)

        Using connection As Common.DbConnection = DAL.Common.GetNewConnection()
            connection.Open()
            Using transaction As Common.DbTransaction = connection.BeginTransaction()
                ' The empty save runs in the test's own transaction and is committed before the
                ' checks.
                DAL.ValvivioPrincipalPreferences.SaveEmptyPreferences(row, transaction)
                transaction.Commit()
            End Using
        End Using

        Assert.True(IsDBNull(TestData.Execute("SELECT StatusLayoutXML FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ID", "@ID", principalID)))
        ' Both the stored column and the cached row must end up as DBNull.
        Assert.True(IsDBNull(row("StatusLayoutXML")))
    End Sub

    <Fact>
    Public Sub ThePreferencesAdapterDeletesADeletedRow()
        Dim principalID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO ValvivioPrincipalPreferences (ValvivioPrincipal_ID) VALUES (@ID)", "@ID", principalID)
        Dim row As DataRow = DAL.ValvivioPrincipalPreferences.GetPreferences(principalID)
        ' The private static field theAdapter is read by reflection, so renaming or moving that
        ' field breaks this test.
        Dim adapter As Common.DbDataAdapter = DirectCast(GetType(DAL.ValvivioPrincipalPreferences).GetField("theAdapter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Common.DbDataAdapter)
        ' Delete only marks the row. Save then sends the delete through the adapter inside the
        ' transaction, and AcceptChanges runs once the commit is done.
        DAL.ValvivioPrincipalPreferences.Delete(row)

        Using connection As Common.DbConnection = DAL.Common.GetNewConnection()
            connection.Open()
            Using transaction As Common.DbTransaction = connection.BeginTransaction()
                DAL.Common.Save(row, adapter, transaction)
                transaction.Commit()
            End Using
        End Using
        DAL.Common.AcceptChanges(row)

        ' No row for the principal remains in the table.
        Assert.Equal(0, CInt(TestData.Execute("SELECT COUNT(*) FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ID", "@ID", principalID)))
    End Sub

    <Fact>
    Public Sub AFailedPreferencesReadGivesNoNewRow()
        Dim principalID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO ValvivioPrincipalPreferences (ValvivioPrincipal_ID) VALUES (@ID)", "@ID", principalID)
        ' The same reflected adapter's select command is pointed at a table that does not exist,
        ' so the read throws inside GetPreferences.
        Dim command As Common.DbCommand = DirectCast(GetType(DAL.ValvivioPrincipalPreferences).GetField("theAdapter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Common.DbDataAdapter).SelectCommand
        Dim text As String = command.CommandText
        command.CommandText = "SELECT * FROM MissingTable WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID"
        Try
            ' A failed read returns Nothing rather than a newly made row.
            Assert.Null(DAL.ValvivioPrincipalPreferences.GetPreferences(principalID))
        Finally
            ' The adapter is shared and static, so its command text is restored even if the assert
            ' fails.
            command.CommandText = text
        End Try
    End Sub

    ''' <summary>
    ''' Threads reading the same new users' preferences at once, while the database is marked
    ''' unreachable, get one cached row per user.
    ''' </summary>
    <Fact>
    Public Sub PreferencesReadByThreadsAtOnceGiveOneRowPerUser()
        ' Five hundred new IDs, none of which has a row in the database.
        Dim ids As Guid() = Enumerable.Range(0, 500).Select(Function(i) Guid.NewGuid).ToArray()
        ' The table's schema is read while the database is reachable.
        DAL.ValvivioPrincipalPreferences.GetPreferences(Guid.NewGuid)
        ' With the flag set to unreachable, the reads below are answered from the shared DataSet
        ' rather than the database.
        DAL.DatabaseState.CanConnect = False
        Try
            ' Four parallel loops each read all 500 IDs, so every ID is requested by up to four
            ' threads racing one another.
            Parallel.For(0, 4, Sub(thread)
                                   For Each id As Guid In ids
                                       DAL.ValvivioPrincipalPreferences.GetPreferences(id)
                                   Next
                               End Sub)
        Finally
            ' Restored in Finally, since every test in the collection reads this flag.
            DAL.DatabaseState.CanConnect = True
        End Try

        ' Filters the cached table by each ID as text; a duplicate row made by the race would make
        ' Assert.Single fail.
        Assert.All(ids, Sub(id) Assert.Single(DAL.Common.ds.Tables("ValvivioPrincipalPreferences").Select(String.Format("ValvivioPrincipal_ID = '{0}'", id))))
    End Sub

    <Fact>
    Public Sub AcceptingTheChangesOfAnEventSettingRemovesItsDeletedMapActions()
        Dim settingsID As Guid = Guid.NewGuid, mapActionID As Guid = Guid.NewGuid
        Dim row As DataRow = DAL.JoinTransactionSettingsMapActions.Create(settingsID, mapActionID)
        DAL.JoinTransactionSettingsMapActions.Add(row)
        ' Accepting after Add makes the row unchanged, so the Delete below marks it as deleted
        ' instead of dropping a row that was only added.
        DAL.JoinTransactionSettingsMapActions.AcceptChanges(row)

        DAL.JoinTransactionSettingsMapActions.Delete(row)
        ' Changes are accepted by setting ID rather than by row, and that must remove the deleted
        ' join row, so Find returns Nothing.
        DAL.JoinTransactionSettingsMapActions.AcceptChanges(settingsID)

        Assert.Null(DAL.JoinTransactionSettingsMapActions.Find(settingsID, mapActionID))
    End Sub

    <Fact>
    Public Sub NoPeopleHaveNoCredentials()
        ' An empty list of people gives an empty result rather than Nothing.
        Assert.Empty(DAL.JoinPersonCredentials.GetPeopleCredentials(New List(Of Guid)))
    End Sub

    <Fact>
    Public Sub NoConfiguredADAgentGivesNothing()
        ' When no AD agent is configured, GetADAgent returns Nothing.
        Assert.Null(DAL.ADAgent.GetADAgent())
    End Sub

End Class
