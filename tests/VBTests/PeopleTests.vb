Imports Valvivio

''' <summary>
''' Runs in the Database collection with the other classes, since these tests change shared tables
''' and ApplicationSettings.
''' </summary>
<Collection("Database")>
Public Class PeopleTests

    <Fact>
    Public Sub CardNumbersArePaddedToTheirFormat()
        ' Valvivio numbers pad the facility part to three digits and the number to five, so 12 and
        ' 345 give .012-00345.
        Assert.Equal(".012-00345", Credential.ConstructCardNumber(Enums.CredentialType.Valvivio, "12", "345"))
        ' H10304 takes both parts as one dash-separated string, padded to five and six digits, so
        ' 7-1234 gives .00007-001234.
        Assert.Equal(".00007-001234", Credential.ConstructCardNumber(Enums.CredentialType.H10304, Nothing, "7-1234"))
        ' A dash-separated number given for a Valvivio card raises ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() Credential.ConstructCardNumber(Enums.CredentialType.Valvivio, "12", "7-345"))
    End Sub

    <Fact>
    Public Sub SavingAVisitWhileTheDatabaseCannotBeOpenedThrowsThenAndAfter()
        Dim principal As ValvivioPrincipal = TestData.SignIn(Enums.UserType.User, "Edit-Visits")
        Dim visit As New Visit()
        ' Checking the role here loads the roles while the database can still be reached, before
        ' the connection string is broken.
        Assert.True(principal.IsInRole("Edit-Visits"))   ' roles load from the database on first use
        ' The working connection string is kept so that Finally can put it back.
        Dim connectionString As String = ApplicationSettings.ConnectionString
        Try
            ' Points at port 1 on the local machine with a one-second timeout and pooling off, so
            ' each attempt to open fails quickly and no pooled connection is reused.
            ApplicationSettings.ConnectionString = "Data Source=127.0.0.1,1;Initial Catalog=Valvivio;User ID=sa;Password=x;Connect Timeout=1;Pooling=false"

            ' Both saves must throw ValvivioDatabaseConnectionLostException, the first at the
            ' failed open and the second after that failure.
            Assert.Throws(Of ValvivioDatabaseConnectionLostException)(Sub() visit.Save(principal))
            Assert.Throws(Of ValvivioDatabaseConnectionLostException)(Sub() visit.Save(principal))
        Finally
            ApplicationSettings.ConnectionString = connectionString
            ' CanConnect is set back to True along with the connection string, so the tests that
            ' follow are not treated as disconnected.
            DAL.DatabaseState.CanConnect = True
        End Try
    End Sub

    <Fact>
    Public Sub CorporateNumbersWithoutBatchTakeTheCorporateID()
        ' The corporate ID is set in the table and ApplicationSettings refreshed, so the card
        ' number code sees it.
        TestData.Execute("UPDATE ApplicationSettings SET CorporateID = N'ABC'")
        ApplicationSettings.Refresh()
        Try
            ' With no batch given, the corporate ID ABC fills the first part, padded to four for
            ' Corporate1000 and to six for Corporate100048, and 345 is padded to seven.
            Assert.Equal(".0ABC-0000345", Credential.ConstructCardNumber(Enums.CredentialType.Corporate1000, Nothing, "345"))
            Assert.Equal(".000ABC-0000345", Credential.ConstructCardNumber(Enums.CredentialType.Corporate100048, Nothing, "345"))
        Finally
            ' Finally clears the corporate ID and refreshes again, so later tests see none.
            TestData.Execute("UPDATE ApplicationSettings SET CorporateID = NULL")
            ApplicationSettings.Refresh()
        End Try
    End Sub

    <Fact>
    Public Sub AnOEMNumberReadBackFromItsHexKeepsItsStoredForm()
        For Each type As Enums.CredentialType In {Enums.CredentialType.OEM20Bit, Enums.CredentialType.OEM24Bit}
            ' Builds the stored form for facility 12 and number 345.
            Dim number As String = Credential.ConstructCardNumber(type, "12", "345")
            ' Converting the number to raw hex and back must give the same formatted string for
            ' both OEM types.
            Assert.Equal(number, Credential.RawHexToFormattedCredential(Credential.FormatCredentialToRawHex(number, type), type))
        Next
    End Sub

    <Fact>
    Public Sub AWrongLengthCardNumberIsRejected()
        TestData.SignIn(Enums.UserType.User, "View-Credentials")
        Dim number As String = Nothing, hex As String = Nothing

        ' The valid pair gives no errors and returns the formatted number through the ByRef
        ' argument.
        Assert.Empty(Credential.ValidateCardNumber(Enums.CredentialType.Valvivio, "12", "345", number, hex))
        Assert.Equal(".012-00345", number)
        ' A six-digit number does not fit the five-digit Valvivio number part, so errors come
        ' back.
        Assert.NotEmpty(Credential.ValidateCardNumber(Enums.CredentialType.Valvivio, "12", "123456", number, hex))
    End Sub

    <Fact>
    Public Sub ANewPINIsInRangeAndNotTaken()
        TestData.SignIn(Enums.UserType.User)
        ' Every value from 1 to 65000 is taken.
        Dim taken As New List(Of Integer)(Enumerable.Range(1, 65000))

        Dim pin As Integer = Credential.ConstructPIN(taken)

        ' The new PIN must fall in the free range above 65000 and be no higher than 65535.
        Assert.InRange(pin, 65001, 65535)
        ' ConstructPIN appends the PIN it returns to the list it was given.
        Assert.Equal(pin, taken.Last)
    End Sub

    <Fact>
    Public Sub APersonWithoutSurnameIsNotSaved()
        Dim principal As ValvivioPrincipal = TestData.SignIn(Enums.UserType.User, "Add-People", "Edit-People")
        ' A new person from the principal's list, with a given name but no surname.
        Dim person As Person = principal.People.Create
        person.GivenName = "Ann"

        Dim refused As ValvivioValidationException = Assert.Throws(Of ValvivioValidationException)(Sub() person.Save())
        ' The validation errors must name the Surname property.
        Assert.Contains(refused.InvalidPropertyErrors, Function(e) e.PropertyNames.Contains("Surname"))
    End Sub

    <Fact>
    Public Sub APersonCreatedInactiveIsNotActive()
        TestData.SignIn(Enums.UserType.User, "Add-People", "Edit-People")

        ' Built through the full constructor with both flags False, the person's IsActive must
        ' read False.
        Dim person As New Person("Ann", "Inactive", ApplicationSettings.PersonTypes(0), False, False, Nothing, Nothing, Nothing, Nothing)

        Assert.False(person.IsActive)
    End Sub

    <Fact>
    Public Sub SettingTheDefaultPhotoWithoutEditPeopleIsRefusedByThePermissionCheck()
        TestData.SignIn(Enums.UserType.User, "View-People")
        Dim personID As Guid = Guid.NewGuid
        ' The person row is inserted directly, with only its names.
        TestData.Execute("INSERT INTO Person (ID, GivenName, Surname) VALUES (@ID, N'Ann', N'Photo')", "@ID", personID)
        Dim person As New Person(personID)

        ' Signed in with View-People only, setting DefaultPhoto must be refused with a
        ' DataAnnotations ValidationException.
        Assert.Throws(Of ComponentModel.DataAnnotations.ValidationException)(Sub() person.DefaultPhoto = Nothing)
    End Sub

    <Fact>
    Public Sub ImportWritesPeopleAndTheirCredentials()
        Dim principal As ValvivioPrincipal = TestData.SignIn(Enums.UserType.Master)
        Dim site As Site = TestData.SeedSite(principal)
        Dim sites As New List(Of Site) From {site}
        ' An imported person for the seeded site, with one Valvivio credential added below.
        Dim imported As New ImportPerson("Ann", "Import", False, ApplicationSettings.PersonTypes(0), sites)
        Dim credential As New ImportCredential(imported, Enums.CredentialType.Valvivio, ".012-00345", "0C0159", 4321, "Front", True, sites, False)
        ' The credential's site groups entry for the site has an empty group list.
        credential.CredentialSiteGroups.Add(New ImportCredentialSiteGroups(site, credential, New List(Of Group)))
        imported.Credentials.Add(credential)

        ' ImportPeople.Save must return True for this batch.
        Assert.True(ImportPeople.Save(New List(Of ImportPerson) From {imported}, sites))

        ' Both the person's surname and the credential's number must be found in the database
        ' under the IDs the import objects carry.
        Assert.Equal("Import", TestData.Execute("SELECT Surname FROM Person WHERE ID = @ID", "@ID", imported.ID))
        Assert.Equal(".012-00345", TestData.Execute("SELECT Number FROM Credential WHERE ID = @ID", "@ID", credential.ID))
    End Sub

    <Fact>
    Public Sub AnOptionalFieldAssignedToASiteIsSavedWithTheSite()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-SiteInformation", "Edit-OptionalFields"))
        Dim fieldID As Guid = Guid.NewGuid
        ' A non-global string field; eight hex digits of its ID keep the name unique across tests.
        TestData.Execute("INSERT INTO OptionalField (ID, Name, Type, IsGlobal, SecurityLevel) VALUES (@ID, @Name, N'String', 0, 0)", "@ID", fieldID, "@Name", "Field " & fieldID.ToString("N").Substring(0, 8))
        ' Refreshes the cached site field list so the new field can be found in it.
        ApplicationSettings.SiteOptionalFields.Refresh()

        site.OptionalFields.Add(ApplicationSettings.SiteOptionalFields.Single(Function(f) f.ID = fieldID))
        site.Save()

        Assert.Equal(1, CInt(TestData.Execute("SELECT COUNT(*) FROM SiteOptionalFields WHERE Site_ID = @Site AND OptionalField_ID = @Field", "@Site", site.ID, "@Field", fieldID)))
        ' After the save, the site's field list no longer reports any changes.
        Assert.False(site.OptionalFields.WasModified)
    End Sub

    <Fact>
    Public Sub ABulkUpdateOfASiteFieldKeepsThePersonsValueAtAnotherSite()
        Dim principal As ValvivioPrincipal = TestData.SignIn(Enums.UserType.User, "Edit-OptionalFieldValues")
        Dim site As Site = TestData.SeedSite(principal), otherSite As Site = TestData.SeedSite(principal)
        Dim personID As Guid = Guid.NewGuid, fieldID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO Person (ID, GivenName, Surname) VALUES (@ID, N'Ann', N'Bulk')", "@ID", personID)
        TestData.Execute("INSERT INTO OptionalField (ID, Name, Type, IsGlobal, SecurityLevel) VALUES (@ID, @Name, N'String', 0, 0)", "@ID", fieldID, "@Name", "Field " & fieldID.ToString("N").Substring(0, 8))
        ' The person has the value Old for the field at the other site only.
        TestData.Execute("INSERT INTO PersonOptionalFields (ID, Person_ID, OptionalField_ID, Site_ID, Value) VALUES (NEWID(), @Person, @Field, @Site, N'Old')", "@Person", personID, "@Field", fieldID, "@Site", otherSite.ID)
        ' The bulk update sets the field to New for this one person at the first site only.
        Dim settings As New OptionalFieldsBulkUpdateSettings(New List(Of Guid) From {personID}, Nothing, New List(Of OptionalFieldsUpdateSettings) From {New OptionalFieldsUpdateSettings(site, fieldID, "New", False)})

        Assert.True(PersonOptionalFieldList.BulkUpdate(settings))

        Dim valueAt As Func(Of Site, Object) = Function(s) TestData.Execute("SELECT Value FROM PersonOptionalFields WHERE Person_ID = @Person AND OptionalField_ID = @Field AND Site_ID = @Site", "@Person", personID, "@Field", fieldID, "@Site", s.ID)
        ' The value at the other site must stay Old while the first site gets New.
        Assert.Equal("Old", valueAt(otherSite))
        Assert.Equal("New", valueAt(site))
    End Sub

    <Fact>
    Public Sub ASavedCardTemplateIsWrittenAndReloaded()
        TestData.SignIn(Enums.UserType.User, "Add-CardTemplates", "Edit-CardTemplates")
        Dim template As New CardTemplate()
        ' A unique name for the new template.
        template.Name = "Badge " & Guid.NewGuid.ToString("N").Substring(0, 8)

        template.Save()
        ' After the save, the global list reloads and the template refreshes without keeping
        ' changes.
        ApplicationSettings.GlobalCardTemplates.Refresh(True)
        template.Refresh(False)

        Assert.Equal(template.Name, TestData.Execute("SELECT Name FROM Template WHERE ID = @ID", "@ID", template.ID))
        ' The reloaded global list must contain the saved template.
        Assert.Contains(template, ApplicationSettings.GlobalCardTemplates)
    End Sub

    <Fact>
    Public Sub AnOptionalFieldAssignedToASiteStaysThroughARefreshThatKeepsChanges()
        Dim site As Site = TestData.SeedSite(TestData.SignIn(Enums.UserType.User, "Edit-SiteInformation", "Edit-OptionalFields"))
        Dim fieldID As Guid = Guid.NewGuid
        TestData.Execute("INSERT INTO OptionalField (ID, Name, Type, IsGlobal, SecurityLevel) VALUES (@ID, @Name, N'String', 0, 0)", "@ID", fieldID, "@Name", "Field " & fieldID.ToString("N").Substring(0, 8))
        ApplicationSettings.SiteOptionalFields.Refresh()
        site.OptionalFields.Add(ApplicationSettings.SiteOptionalFields.Single(Function(f) f.ID = fieldID))

        ' Refresh(True) keeps the pending addition, so the save that follows still writes it.
        site.OptionalFields.Refresh(True)
        site.Save()

        ' Exactly one link row must exist after the save.
        Assert.Equal(1, CInt(TestData.Execute("SELECT COUNT(*) FROM SiteOptionalFields WHERE Site_ID = @Site AND OptionalField_ID = @Field", "@Site", site.ID, "@Field", fieldID)))
    End Sub

    <Fact>
    Public Sub ADisposedOptionalFieldNoLongerTakesOverItsRemovedRow()
        TestData.SignIn(Enums.UserType.User)
        Dim fieldID As Guid = Guid.NewGuid
        ' A global string field, so it is read through DAL.CommonOptionalField.
        TestData.Execute("INSERT INTO OptionalField (ID, Name, Type, IsGlobal, SecurityLevel) VALUES (@ID, @Name, N'String', 1, 0)", "@ID", fieldID, "@Name", "Field " & fieldID.ToString("N").Substring(0, 8))
        DAL.CommonOptionalField.Populate()
        Dim field As New OptionalField(DAL.CommonOptionalField.Find(fieldID))
        ' Keeps the field's row from before it is disposed.
        Dim row As Data.DataRow = field._row
        field.Dispose()

        ' The field's row is deleted from the database.
        TestData.Execute("DELETE FROM OptionalField WHERE ID = @ID", "@ID", fieldID)
        ' Repopulates, naming the field's ID among the removed ones.
        DAL.CommonOptionalField.Populate(True, New List(Of Guid) From {fieldID})

        ' The disposed field must still hold the same row object, so it did not take up the
        ' change.
        Assert.Same(row, field._row)
    End Sub

    <Fact>
    Public Sub ACardTemplateDeletedButNotYetSavedIsLeftOutOfANewList()
        TestData.SignIn(Enums.UserType.User, "Add-CardTemplates", "Edit-CardTemplates", "Delete-CardTemplates")
        ' A newer template is saved after it, so a reload does not bring the deleted one back.
        Dim templates As CardTemplate() = {New CardTemplate(), New CardTemplate()}
        ' Both templates are saved, the second after the first.
        For Each item As CardTemplate In templates
            item.Name = "Badge " & Guid.NewGuid.ToString("N").Substring(0, 8)
            item.Save()
        Next
        Dim template As CardTemplate = templates(0)

        ' Delete on the global list returns True; the deletion is not saved.
        Assert.True(ApplicationSettings.GlobalCardTemplates.Delete(template))
        Try
            ' A list built fresh must leave the deleted template out.
            Assert.DoesNotContain(template, New CardTemplateList())
        Finally
            ' Finally undoes the pending deletion.
            template.RejectChanges()
        End Try
    End Sub

End Class
