Imports Valvivio.DAL

''' <summary>
''' The Database collection keeps these tests from running alongside other classes in it, which
''' share one database.
''' </summary>
<Collection("Database")>
Public Class RowVersionTests

    <Fact>
    Public Sub RowVersionsCompareAsBigEndianNumbers()
        ' Read big-endian, older is 0x00FF = 255 and newer is 0x0100 = 256, so older must compare
        ' lower even though its last byte is larger.
        Dim older As Byte() = {0, 0, 0, 0, 0, 0, 0, &HFF}
        Dim newer As Byte() = {0, 0, 0, 0, 0, 0, 1, 0}

        Assert.True(TimestampOperators.Compare(older, newer) < 0)
        ' Against a Long, newer's value 256 equals 256L, giving 0.
        Assert.Equal(0, TimestampOperators.Compare(newer, 256L))
        ' The caller's arrays keep their byte order.
        Assert.Equal(CByte(1), newer(6))
    End Sub

    <Fact>
    Public Sub TheMaxRowVersionOfAPanelsBoardsOfOneTypeLeavesTheOtherTypeOut()
        Dim panelID As Guid = Guid.NewGuid
        For Each type As Valvivio.Enums.IOCBType In {Valvivio.Enums.IOCBType.Input, Valvivio.Enums.IOCBType.Output}
            ' Input is inserted first, so the Output row gets the higher row version.
            TestData.Execute("INSERT INTO IOCB (ID, Panel_ID, Number, Name, Type, Deleted) VALUES (@ID, @Panel, 1, N'Board', @Type, 0)", "@ID", Guid.NewGuid, "@Panel", panelID, "@Type", CInt(type))
            IOCB.Populate(panelID, type)
        Next

        ' If the Input maximum counted the Output board, both maxima would be equal and this
        ' strict comparison would fail.
        Assert.True(IOCB.GetMaxRowVersion(panelID, Valvivio.Enums.IOCBType.Input) < IOCB.GetMaxRowVersion(panelID, Valvivio.Enums.IOCBType.Output))
    End Sub

    ''' <summary>
    ''' A new optional field value whose insert fails because its ID is stored already is saved by
    ''' the update that follows, for a site value and for a common one.
    ''' </summary>
    <Fact>
    Public Sub ANewOptionalFieldValueAlreadyStoredIsSavedAsAnUpdate()
        ' The key is the Site_ID to store: a GUID for a site value and DBNull for a common one,
        ' each paired with the Save to exercise.
        Dim saves As New Dictionary(Of Object, Action(Of DataRow, Data.Common.DbTransaction)) From {
            {Guid.NewGuid, AddressOf PersonOptionalFieldsSite.Save}, {DBNull.Value, AddressOf PersonOptionalFields.Save}}
        For Each pair In saves
            Dim row As DataRow = PersonOptionalFieldsSite.GetTableCopy().NewRow()
            row("ID") = Guid.NewGuid : row("Person_ID") = Guid.NewGuid : row("OptionalField_ID") = Guid.NewGuid : row("Site_ID") = pair.Key : row("Value") = "New"
            ' The same ID is already stored with value Old, so the Save's insert collides and the
            ' update after it must write New.
            TestData.Execute("INSERT INTO PersonOptionalFields (ID, Person_ID, OptionalField_ID, Site_ID, Value) VALUES (@ID, @Person, @Field, @Site, N'Old')",
                             "@ID", row("ID"), "@Person", row("Person_ID"), "@Field", row("OptionalField_ID"), "@Site", pair.Key)

            Using connection As Data.Common.DbConnection = Common.GetNewConnection()
                connection.Open()
                Using transaction As Data.Common.DbTransaction = connection.BeginTransaction()
                    pair.Value.Invoke(row, transaction)
                    transaction.Commit()
                End Using
            End Using

            Assert.Equal("New", CStr(TestData.Execute("SELECT Value FROM PersonOptionalFields WHERE ID = @ID", "@ID", row("ID"))))
        Next
    End Sub

End Class
