' Writes one imported person, with photo, site settings, optional fields and credentials, into the
' database inside the caller's DbTransaction, and records audit entries (system transactions and
' their items) for each step. Single records such as the person, credential, image and assignment
' go straight to stored procedures. Per-site rows, optional fields, group links and every audit
' row are first gathered in in-memory DataTables made by the Create functions and filled by the
' Insert...RowToDataTable helpers. Save then sends each table in one call as a table-valued
' parameter. SavePerson flushes its own audit tables before it calls SaveCredential for each
' credential, and each credential keeps separate tables. ImportUpload separately queues one row
' per site for InsertImportServerPackage.
Imports Valvivio.Enums
Imports System.Data.Common
Imports System.Text

Namespace DAL
''' <summary>
''' All members are Shared and no fields exist, so every table and description lives only for the
''' call that creates it and nothing carries over between imports.
''' </summary>
Friend Class ImportPeople
    Public Shared Sub SavePerson(ByVal importPerson As ImportPerson, ByVal principalID As Guid, ByVal workStation As String, ByVal loggingType As LoggingLevel, ByVal transaction As DbTransaction)
        ' Each audit entry gets its own GUID, and the item rows queued with it reuse that GUID to
        ' link back to it; the variable is reassigned before every later entry.
        Dim transactionID As Guid = Guid.NewGuid 'get the guid that will be used for the system transaction ID column
        ' Used only by the optional-field block to hold the text of the single "updated" audit
        ' entry.
        Dim descriptionFormat As New StringBuilder
        Dim sysTransItemUpdateHistoryDescription As New StringBuilder
        Dim logDescription As New StringBuilder

        Dim SystemTransaction_ImportTable As DataTable = CreateSystemTransactionDataTable()
        Dim SystemTransactionItems_ImportTable As DataTable = CreateSystemTransactionItemsDataTable()
        Dim PersonSettingsBySiteImportTable As DataTable = CreatePersonSettingsBySiteDataTable()

        ' Basic logging records only this flag. An active person therefore starts with an empty
        ' description, and in Enhanced mode the first appended line begins with a newline, e.g.
        ' "\r\nGiven Name: Ann\r\nSurname: Lee".
        If importPerson.IsActive = False Then
            logDescription.Append("Is Active: False")
        End If

        'If the logging type is enhanced the description will include the basic information
        If loggingType = LoggingLevel.Enhanced Then
            logDescription.Append(String.Format("{0}Given Name: {1}", Environment.NewLine, importPerson.GivenName))
            ' The middle name is logged only when the application setting enables middle names and
            ' the value is not empty; the parameter below is sent regardless of the setting.
            If Valvivio.ApplicationSettings.AppSettings.MiddleNameEnabled Then
                If String.IsNullOrEmpty(importPerson.MiddleName) = False Then
                    logDescription.Append(String.Format("{0}Middle Name: {1}", Environment.NewLine, importPerson.MiddleName))
                End If
            End If
            logDescription.Append(String.Format("{0}Surname: {1}", Environment.NewLine, importPerson.Surname))
            If String.IsNullOrEmpty(importPerson.Email) = False Then
                logDescription.Append(String.Format("{0}Email: {1}", Environment.NewLine, importPerson.Email))
            End If

            ' Only a True ExtendedEntry is logged; False adds nothing. The same value is sent
            ' below as @Accessibility.
            If importPerson.ExtendedEntry = True Then
                logDescription.Append(String.Format("{0}Extended Entry: True", Environment.NewLine))
            End If
        End If

        ' Creation entry: Nothing as the site becomes DBNull in the helper, and the person is the
        ' only item, at list position 0.
        InsertSystemTransactionRowToDataTable(transactionID, Nothing, DateTime.UtcNow, DirectCast(SystemTransactionType.created, Integer), principalID, workStation, logDescription.ToString, ObjectType.Person.ToString, importPerson.FullName, SystemTransaction_ImportTable)
        InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Person.ToString, importPerson.ID, 0, SystemTransactionItems_ImportTable)

        ' For each site the person gets one settings row plus a separate "modified" audit entry
        ' carrying that site's ID. Its items list the person at position 0 and the site at
        ' position 1, and it reuses the same log text as the creation entry.
        For Each site In importPerson.Sites
            InsertPersonSettingsBySiteRowToDataTable(importPerson.ID, site.ID, PersonSettingsBySiteImportTable)

            transactionID = Guid.NewGuid 'obtain another ID for the system transaction
            InsertSystemTransactionRowToDataTable(transactionID, site.ID, DateTime.UtcNow, DirectCast(SystemTransactionType.modified, Integer), principalID, workStation, logDescription.ToString, ObjectType.Person.ToString, importPerson.FullName, SystemTransaction_ImportTable)
            InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Person.ToString, importPerson.ID, 0, SystemTransactionItems_ImportTable)
            InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Site.ToString, site.ID, 1, SystemTransactionItems_ImportTable)
        Next

        ' The person row is inserted immediately, not batched, so it exists in the transaction
        ' before any of the table saves below run.
        Using cmd As DbCommand = GetNewCommand("InsertPerson", transaction.Connection, 90)

            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, importPerson.ID))
            cmd.Parameters.Add(CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 50, importPerson.GivenName))
            ' MiddleName, Email and a missing Comment go through CreateParameterCheckValue; the
            ' other values use CreateParameterWithValue.
            cmd.Parameters.Add(CreateParameterCheckValue("@MiddleName", DbDataType.NVarChar, 50, importPerson.MiddleName))
            cmd.Parameters.Add(CreateParameterWithValue("@Surname", DbDataType.NVarChar, 50, importPerson.Surname))

            Dim personTypeID As Guid? = Nothing
            ' importPerson.PersonType must be set, because its ID is read with no Nothing check.
            personTypeID = CType(importPerson.PersonType.ID, Guid?)
            cmd.Parameters.Add(CreateParameterWithValue("@PersonType_ID", DbDataType.UniqueIdentifier, 16, personTypeID))

            cmd.Parameters.Add(CreateParameterWithValue("@Accessibility", DbDataType.Bit, 1, importPerson.ExtendedEntry))
            cmd.Parameters.Add(CreateParameterWithValue("@IsActive", DbDataType.Bit, 1, importPerson.IsActive))

            ' A present comment is stored as UTF-8 bytes in an Image-typed parameter. A Nothing
            ' comment is handed to the check-value helper with size 0, since there are no bytes to
            ' encode.
            If importPerson.Comment Is Nothing = True Then
                cmd.Parameters.Add(CreateParameterCheckValue("@Comment", DbDataType.Image, 0, importPerson.Comment))
            Else
                cmd.Parameters.Add(CreateParameterWithValue("@Comment", DbDataType.Image, 0, System.Text.Encoding.UTF8.GetBytes(importPerson.Comment)))
            End If

            cmd.Parameters.Add(CreateParameterCheckValue("@Email", DbDataType.NVarChar, 255, importPerson.Email))

            'The following values are not implemented for this class
            'SID NVARCHAR <- afaik only WCA
            'ADLinked BIT <- default to 0
            'CustomID NVARCHAR <- similar, allow for database import and an API for external systems
            'SecurityLevel INT
            cmd.Parameters.Add(CreateParameterWithValue("@SID", DbDataType.NVarChar, 50, DBNull.Value))
            ' These four parameters always receive the same fixed values (DBNull, 0, DBNull, 0),
            ' whatever the imported data holds.
            cmd.Parameters.Add(CreateParameterWithValue("@ADLinked", DbDataType.Bit, 1, 0))
            cmd.Parameters.Add(CreateParameterWithValue("@CustomID", DbDataType.NVarChar, 255, DBNull.Value))
            cmd.Parameters.Add(CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
            ' Each DateTime.UtcNow call is evaluated separately, so this timestamp and those on
            ' the queued audit rows can differ by a few milliseconds.
            cmd.Parameters.Add(CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, DateTime.UtcNow))
            cmd.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, principalID))
            cmd.Transaction = transaction
            cmd.ExecuteNonQuery()

        End Using

        'add the default image if one has been set
        If importPerson.Photo Is Nothing = False Then
            ' This one GUID ties together the image row, the lookup row that attaches it to the
            ' person, and the image's audit item.
            Dim ValvivioImageID As Guid = Guid.NewGuid 'get the guid that will be used for the Valvivio image

            Using cmd As DbCommand = GetNewCommand("InsertValvivioImage", transaction.Connection, 90)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ValvivioImageID))
                ' The photo bytes are passed as given with size -1; @Type is always 0, while
                ' @Extension comes from PhotoExtension.
                cmd.Parameters.Add(CreateParameterWithValue("@Contents", DbDataType.Image, -1, importPerson.Photo))
                cmd.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, 0))
                cmd.Parameters.Add(CreateParameterWithValue("@Extension", DbDataType.Int, 4, importPerson.PhotoExtension))
                cmd.Transaction = transaction
                cmd.ExecuteNonQuery()
            End Using

            ' Links the new image to the person's ID; @Default is always 1 for an imported photo.
            Using cmd As DbCommand = GetNewCommand("InsertImageLookup", transaction.Connection, 90)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(CreateParameterWithValue("@ObjectID", DbDataType.UniqueIdentifier, 16, importPerson.ID))
                cmd.Parameters.Add(CreateParameterWithValue("@ValvivioImage_ID", DbDataType.UniqueIdentifier, 16, ValvivioImageID))
                cmd.Parameters.Add(CreateParameterWithValue("@Default", DbDataType.Bit, 1, 1))
                cmd.Transaction = transaction
                cmd.ExecuteNonQuery()
            End Using

            ' The image audit entry has an empty description at every logging level. Its object
            ' type is ValvivioImage, but its object string is the person's full name.
            transactionID = Guid.NewGuid()
            InsertSystemTransactionRowToDataTable(transactionID, Nothing, DateTime.UtcNow, DirectCast(SystemTransactionType.created, Integer), principalID, workStation, String.Empty, ObjectType.ValvivioImage.ToString, importPerson.FullName, SystemTransaction_ImportTable)
            InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.ValvivioImage.ToString, ValvivioImageID, 0, SystemTransactionItems_ImportTable)

        End If

        'If we imported any importPerson settings bys site add those records
        If importPerson.Sites.Count > 0 Then
            ' The table already holds one row per site from the loop above; the call is skipped
            ' when there are no sites.
            Save("InsertImportPersonSettingsBySite", transaction, "@PersonSettingsBySiteImportTable", PersonSettingsBySiteImportTable)
        End If

        'If there are optional fields, also add person optional field rows and a system transaction
        If importPerson.OptionalFields.Count > 0 Then
            ' The table is created only when there are fields to store, so nothing is allocated or
            ' sent for a person without optional fields.
            Dim PersonOptionalFieldsImportTable As DataTable = CreatePersonOptionalFieldDataTable()

            'kick off with optional field updates
            descriptionFormat.Clear()
            ' In Basic mode the description is this header alone. Enhanced mode adds one indented
            ' line per field, e.g. "Optional field values updated:\r\n    Dept: Sales".
            descriptionFormat.Append("Optional field values updated:")

            ' Every field row gets a fresh GUID as its ID. The helper cuts the stored value to 100
            ' characters, but the Enhanced log line below uses the full value.
            For Each optionalField In importPerson.OptionalFields
                'Add person optional fields table object
                InsertPersonOptionalFieldsRowToDataTable(Guid.NewGuid, importPerson.ID, optionalField.ID, optionalField.Value, PersonOptionalFieldsImportTable)

                If loggingType = LoggingLevel.Enhanced Then
                    descriptionFormat.Append(String.Format("{0}    {1}: {2}", Environment.NewLine, optionalField.Name, optionalField.Value))
                End If
            Next

            ' All optional fields share one "updated" audit entry rather than one entry per field,
            ' and its only item is the person.
            transactionID = Guid.NewGuid 'create another transaction for the updates
            InsertSystemTransactionRowToDataTable(transactionID, Nothing, DateTime.UtcNow, DirectCast(SystemTransactionType.updated, Integer), principalID, workStation, descriptionFormat.ToString, ObjectType.Person.ToString, importPerson.FullName, SystemTransaction_ImportTable)
            InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Person.ToString, importPerson.ID, 0, SystemTransactionItems_ImportTable)

            ' Field values are sent before the audit flush below, within the same transaction.
            Save("InsertImportPersonOptionalFields", transaction, "@PersonOptionalFieldsImportTable", PersonOptionalFieldsImportTable)
        End If

        'since we are bulkinserting records into the db here, we will trigger everything at the end of the person add process
        Save("InsertImportSystemTransaction", transaction, "@SystemTransactionImportTable", SystemTransaction_ImportTable)
        ' Item rows are sent after the parent transaction rows they reference. Both tables hold
        ' every entry queued above: creation, per-site, image and optional fields.
        Save("InsertImportSystemTransactionItems", transaction, "@SystemTransactionItemsImportTable", SystemTransactionItems_ImportTable)

        'Adding credentials
        If importPerson.Credentials Is Nothing = False Then
            ' Credentials may be Nothing and are then skipped. Each credential is saved with its
            ' own set of tables and its own audit flush, after the person's audit rows are already
            ' sent.
            For Each createdCredential In importPerson.Credentials
                SaveCredential(createdCredential, principalID, workStation, loggingType, transaction)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Inserts the credential, logs its creation, assigns it to importCredential.Parent, then
    ''' builds per-site settings and site-group links, and finally flushes its own audit tables.
    ''' Parent must be set, because its ID and FullName are read directly, and Sites and
    ''' CredentialSiteGroups must be non-null.
    ''' </summary>
    Private Shared Sub SaveCredential(ByVal importCredential As ImportCredential, ByVal principalID As Guid, ByVal workStation As String, ByVal loggingType As LoggingLevel, ByVal transaction As DbTransaction)
        Dim transactionID As Guid = Guid.NewGuid 'get the guid that will be used for the system transaction ID column

        Dim description As New StringBuilder
        Dim SystemTransaction_ImportTable As DataTable = CreateSystemTransactionDataTable()
        Dim SystemTransactionItems_ImportTable As DataTable = CreateSystemTransactionItemsDataTable()
        Dim CredentialSettingsBySiteImportTable As DataTable = CreateCredentialSettingsBySiteDataTable()
        Dim CredentialSiteGroupsImportTable As DataTable = CreateCredentialSiteGroupsDataTable()

#Region "Save the Credential into the Database"
        Using cmd As DbCommand = GetNewCommand("InsertCredential", transaction.Connection, 90)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, importCredential.ID))
            cmd.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.NVarChar, 50, importCredential.Number))
            cmd.Parameters.Add(CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, importCredential.HexNumber))
            ' The EPlex hex form is derived from Number and Type by
            ' Valvivio.Credential.FormatCredentialToEplexHex. A blank or whitespace result is sent
            ' as DBNull; otherwise the call is repeated and its result sent.
            cmd.Parameters.Add(CreateParameterWithValue("@EPlexHexNumber", DbDataType.NVarChar, 16, If(String.IsNullOrWhiteSpace(Valvivio.Credential.FormatCredentialToEplexHex(importCredential.Number, importCredential.Type)), DBNull.Value, Valvivio.Credential.FormatCredentialToEplexHex(importCredential.Number, importCredential.Type))))
            ' The real PIN is stored here, but the audit text below only ever says "Undisclosed".
            cmd.Parameters.Add(CreateParameterWithValue("@PIN", DbDataType.Int, 4, importCredential.PIN))
            cmd.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, CInt(importCredential.Type)))
            ' A whitespace-only name is stored as DBNull instead of an empty string.
            cmd.Parameters.Add(CreateParameterCheckValue("@Name", DbDataType.NVarChar, 16, If(String.IsNullOrWhiteSpace(importCredential.Name), DBNull.Value, importCredential.Name)))
            ' Imported credentials never carry a registration key, and their security level is
            ' fixed at 0.
            cmd.Parameters.Add(CreateParameterWithValue("@RegistrationKey", DbDataType.NVarChar, 50, DBNull.Value))
            cmd.Parameters.Add(CreateParameterWithValue("@IsActive", DbDataType.Bit, 1, importCredential.IsActive))
            cmd.Parameters.Add(CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
            cmd.Parameters.Add(CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, DateTime.UtcNow))
            cmd.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, principalID))
            cmd.Transaction = transaction
            cmd.ExecuteNonQuery()
        End Using
#End Region

#Region "Populate system transactions and system transaction items"
        'Add Credential specific SystemTransaction and SystemTransactionItems related to creating the Credential in the system
        'Add the first record adding the Credential to the system


        description.Append(String.Format("Card Number: {0}", importCredential.Number))
        ' Every description starts with "Card Number: n". The inactive flag is added at any
        ' logging level, while description, PIN placeholder and type are added only in Enhanced
        ' mode. For example, an active card 1234 in Basic mode logs just "Card Number: 1234".
        If importCredential.IsActive = False Then
            description.Append(String.Format("{0}Is Active: False", Environment.NewLine))
        End If
        If loggingType = LoggingLevel.Enhanced Then
            If String.IsNullOrEmpty(importCredential.Name) = False Then
                description.Append(String.Format("{0}Description: {1}", Environment.NewLine, importCredential.Name))
            End If
            ' The PIN line is a fixed placeholder, so the PIN value never reaches the audit table.
            description.Append(String.Format("{0}PIN: {1}", Environment.NewLine, "Undisclosed"))
            description.Append(String.Format("{0}Type: {1}", Environment.NewLine, importCredential.Type))

        End If

        InsertSystemTransactionRowToDataTable(transactionID, Nothing, DateTime.UtcNow, DirectCast(SystemTransactionType.created, Integer), principalID, workStation, description.ToString, ObjectType.Credential.ToString, importCredential.FullName, SystemTransaction_ImportTable)
        InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Credential.ToString, importCredential.ID, 0, SystemTransactionItems_ImportTable)


        ' Records the credential's assignment to its parent person, stamped with the current UTC
        ' time.
        Using cmd As DbCommand = GetNewCommand("InsertPersonCredentialsAndHistory", transaction.Connection, 90)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, importCredential.Parent.ID))
            cmd.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, importCredential.ID))
            cmd.Parameters.Add(CreateParameterWithValue("@Assigned", DbDataType.DateTime, 8, DateTime.UtcNow))
            cmd.Transaction = transaction
            cmd.ExecuteNonQuery()
        End Using
        'New SystemTransaction for the assignment of credentials to a person in the system.
        transactionID = Guid.NewGuid 'create a new guid for the additional transaction
        ' The assignment entry lists the credential at position 0 and the person at position 1, so
        ' the audit links both objects.
        InsertSystemTransactionRowToDataTable(transactionID, Nothing, DateTime.UtcNow, SystemTransactionType.modified, principalID, workStation, String.Format("Credential {0} assigned to {1}", importCredential.FullName, importCredential.Parent.FullName), ObjectType.Credential.ToString(), importCredential.FullName, SystemTransaction_ImportTable)
        InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Credential.ToString(), importCredential.ID, 0, SystemTransactionItems_ImportTable)
        InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Person.ToString(), importCredential.Parent.ID, 1, SystemTransactionItems_ImportTable)

        'Create a system transaction for each site that the credential is assigned
        description.Clear()
        ' This text is built once and appended to every per-site entry below. For example, a
        ' temporary card with 5 limited uses yields "Is Temporary: True\r\nLimited Uses: 5".
        If importCredential.IsTemporary Then
            description.Append("Is Temporary: True")
            If importCredential.LimitedUses Is Nothing = False Then
                description.Append(Environment.NewLine & "Limited Uses: " & importCredential.LimitedUses)
            End If
            If importCredential.ValidFrom Is Nothing = False Then
                If importCredential.ValidFrom Is Nothing = False Then
                    description.Append(Environment.NewLine & "Valid From: " & importCredential.ValidFrom)
                    description.Append(Environment.NewLine & "Valid To: " & importCredential.ValidTo)
                End If
            End If
        Else
            description.Append("Is Temporary: False")
        End If

        'Generate the CredentialSettingsBySite by will associate appropriate settings for each site as it applies to a given credential
        For Each Site In importCredential.Sites
            ' Every site gets an identical settings row with the credential's temporary flag, use
            ' limits and validity window; empty nullable values become DBNull in the helper.
            InsertCredentialSettingsBySiteRowToDataTable(importCredential.ID, Site.ID, importCredential.IsTemporary, importCredential.LimitedUses, importCredential.OriginalLimitedUses, importCredential.ValidFrom, importCredential.ValidTo, CredentialSettingsBySiteImportTable)

            transactionID = Guid.NewGuid 'create a new guid for the additional transaction
            ' Per-site "updated" entry, for example "Settings created for credential (C1) in site
            ' (North)\r\nIs Temporary: False". Its items are the credential at position 0 and the
            ' site at position 1.
            InsertSystemTransactionRowToDataTable(transactionID, Site.ID, DateTime.UtcNow, SystemTransactionType.updated, principalID, workStation, String.Format("Settings created for credential ({0}) in site ({1}){2}{3}", importCredential.FullName, Site.Name, Environment.NewLine, description.ToString), ObjectType.Credential.ToString(), importCredential.FullName, SystemTransaction_ImportTable)
            InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Credential.ToString(), importCredential.ID, 0, SystemTransactionItems_ImportTable)
            InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Site.ToString(), Site.ID, 1, SystemTransactionItems_ImportTable)
        Next
        ' Skipped when the credential has no sites, since the settings table would then be empty.
        If importCredential.Sites.Count > 0 Then
            Save("InsertImportCredentialSettingsBySite", transaction, "@CredentialSettingsBySiteImportTable", CredentialSettingsBySiteImportTable)
        End If
#End Region

#Region "Adding CredentialSiteGroups"
        ' One audit entry is made per site-group set. The credential is queued first at position
        ' 0, then each group at positions 1..n in list order. For example, groups A and B in site
        ' S give positions 1 and 2 and the text "Credential (C) in site (S) added to
        ' groups:\r\nA\r\nB;".
        For Each credentialSiteGroups In importCredential.CredentialSiteGroups
            transactionID = Guid.NewGuid 'obtain another ID for the system transaction
            Dim lineItem As New StringBuilder()
            Dim position As Integer = 0
            InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Credential.ToString(), importCredential.ID, 0, SystemTransactionItems_ImportTable)

            For Each group In credentialSiteGroups.AssignedGroups
                position += 1
                InsertCredentialSiteGroupsRowToDataTable(importCredential.ID, credentialSiteGroups.Site.ID, group.ID, CredentialSiteGroupsImportTable)
                lineItem.Append(String.Format("{0}{1}", Environment.NewLine, group.Name))
                InsertSystemTransactionItemRowToDataTable(transactionID, ObjectType.Group.ToString(), group.ID, position, SystemTransactionItems_ImportTable)
            Next

            ' The transaction row is queued after its items. Both tables are sent only at the end
            ' of the method, so this order within the in-memory tables does not matter.
            InsertSystemTransactionRowToDataTable(transactionID, credentialSiteGroups.Site.ID, DateTime.UtcNow, DirectCast(SystemTransactionType.updated, Integer), principalID, workStation, String.Format("Credential ({0}) in site ({1}) added to groups:{2};", importCredential.FullName, credentialSiteGroups.Site.Name, lineItem.ToString), ObjectType.Credential.ToString, importCredential.FullName, SystemTransaction_ImportTable)
        Next
        ' Group links are sent before the audit tables; nothing is sent when there are no
        ' site-group sets.
        If importCredential.CredentialSiteGroups.Count > 0 Then
            Save("InsertImportCredentialSiteGroups", transaction, "@CredentialSiteGroupsImportTable", CredentialSiteGroupsImportTable)
        End If
#End Region
        ' These are the credential's own audit tables, separate from the person's. They are saved
        ' unconditionally, because each credential always queues at least the creation and
        ' assignment entries.
        Save("InsertImportSystemTransaction", transaction, "@SystemTransactionImportTable", SystemTransaction_ImportTable)
        Save("InsertImportSystemTransactionItems", transaction, "@SystemTransactionItemsImportTable", SystemTransactionItems_ImportTable)
    End Sub

    ''' <summary>
    ''' Queues one row per given site and sends them in a single InsertImportServerPackage call
    ''' within the caller's transaction. An empty list sends nothing. The method does not depend on
    ''' SavePerson.
    ''' </summary>
    Public Shared Sub ImportUpload(ByVal importSites As List(Of Valvivio.Site), ByVal transaction As DbTransaction)
        Dim ServerPackage_ImportTable As DataTable = CreateServerPackageDataTable() 'The import object
        For Each site As Valvivio.Site In importSites
            InsertServerPackageRowToDataTable(site.ID, ServerPackage_ImportTable)
        Next

        If importSites.Count > 0 Then
            Save("InsertImportServerPackage", transaction, "@ServerPackageImportTable", ServerPackage_ImportTable)
        End If
    End Sub


    ''' <summary>
    ''' The Create functions turn the member names into DataTable column names through ToString and
    ''' add the columns in declaration order. Renaming or reordering a member therefore changes the
    ''' table sent to the stored procedure.
    ''' </summary>
    Enum SystemTransactionColumnName As Integer
        ID
        Site_ID
        TransactionDate
        Type
        ValvivioPrincipal_ID
        Workstation
        DescriptionFormat
        ObjectType
        ObjectString
    End Enum
    Enum SystemTransactionItemsColumnName As Integer
        SystemTransaction_ID
        Type
        ObjectID
        ListPosition
    End Enum
    Enum PersonSettingsBySiteColumnName As Integer
        Person_ID
        Site_ID
    End Enum
    Enum PersonOptionalFieldsColumnName As Integer
        ID
        Person_ID
        OptionalField_ID
        Value
    End Enum
    Enum CredentialSettingsBySiteColumnName As Integer
        Credential_ID
        Site_ID
        IsTemporary
        LimitedUses
        OriginalLimitedUses
        ValidFrom
        ValidTo
    End Enum
    Enum CredentialSiteGroupsColumnName As Integer
        Credential_ID
        Site_ID
        Group_ID
    End Enum
    Enum ServerPackageColumnName As Integer
        Site_ID
    End Enum
    ''' <summary>
    ''' Each Create function returns a new, empty table with typed columns and no keys or
    ''' constraints, so duplicate rows are accepted in memory.
    ''' </summary>
    Private Shared Function CreateSystemTransactionDataTable() As DataTable
        CreateSystemTransactionDataTable = New DataTable

        CreateSystemTransactionDataTable.Columns.Add(SystemTransactionColumnName.ID.ToString, GetType(Guid))
        CreateSystemTransactionDataTable.Columns.Add(SystemTransactionColumnName.Site_ID.ToString, GetType(Guid))
        CreateSystemTransactionDataTable.Columns.Add(SystemTransactionColumnName.TransactionDate.ToString, GetType(DateTime))
        CreateSystemTransactionDataTable.Columns.Add(SystemTransactionColumnName.Type.ToString, GetType(Integer))
        CreateSystemTransactionDataTable.Columns.Add(SystemTransactionColumnName.ValvivioPrincipal_ID.ToString, GetType(Guid))
        CreateSystemTransactionDataTable.Columns.Add(SystemTransactionColumnName.Workstation.ToString, GetType(String))
        CreateSystemTransactionDataTable.Columns.Add(SystemTransactionColumnName.DescriptionFormat.ToString, GetType(String))
        CreateSystemTransactionDataTable.Columns.Add(SystemTransactionColumnName.ObjectType.ToString, GetType(String))
        CreateSystemTransactionDataTable.Columns.Add(SystemTransactionColumnName.ObjectString.ToString, GetType(String))
    End Function
    Private Shared Function CreateSystemTransactionItemsDataTable() As DataTable
        CreateSystemTransactionItemsDataTable = New DataTable

        CreateSystemTransactionItemsDataTable.Columns.Add(SystemTransactionItemsColumnName.SystemTransaction_ID.ToString, GetType(Guid))
        ' The Type column holds an ObjectType name as text, such as "Person" or "Site", not a
        ' number.
        CreateSystemTransactionItemsDataTable.Columns.Add(SystemTransactionItemsColumnName.Type.ToString, GetType(String))
        CreateSystemTransactionItemsDataTable.Columns.Add(SystemTransactionItemsColumnName.ObjectID.ToString, GetType(Guid))
        CreateSystemTransactionItemsDataTable.Columns.Add(SystemTransactionItemsColumnName.ListPosition.ToString, GetType(Integer))
    End Function
    Private Shared Function CreatePersonSettingsBySiteDataTable() As DataTable
        CreatePersonSettingsBySiteDataTable = New DataTable

        CreatePersonSettingsBySiteDataTable.Columns.Add(PersonSettingsBySiteColumnName.Person_ID.ToString, GetType(Guid))
        CreatePersonSettingsBySiteDataTable.Columns.Add(PersonSettingsBySiteColumnName.Site_ID.ToString, GetType(Guid))
    End Function
    Private Shared Function CreatePersonOptionalFieldDataTable() As DataTable
        CreatePersonOptionalFieldDataTable = New DataTable

        CreatePersonOptionalFieldDataTable.Columns.Add(PersonOptionalFieldsColumnName.ID.ToString, GetType(Guid))
        CreatePersonOptionalFieldDataTable.Columns.Add(PersonOptionalFieldsColumnName.Person_ID.ToString, GetType(Guid))
        CreatePersonOptionalFieldDataTable.Columns.Add(PersonOptionalFieldsColumnName.OptionalField_ID.ToString, GetType(Guid))
        CreatePersonOptionalFieldDataTable.Columns.Add(PersonOptionalFieldsColumnName.Value.ToString, GetType(String))
    End Function
    Private Shared Function CreateCredentialSettingsBySiteDataTable() As DataTable
        CreateCredentialSettingsBySiteDataTable = New DataTable

        CreateCredentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.Credential_ID.ToString, GetType(Guid))
        CreateCredentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.Site_ID.ToString, GetType(Guid))
        CreateCredentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.IsTemporary.ToString, GetType(Boolean))
        CreateCredentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.LimitedUses.ToString, GetType(Integer))
        CreateCredentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.OriginalLimitedUses.ToString, GetType(Integer))
        CreateCredentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.ValidFrom.ToString, GetType(DateTime))
        CreateCredentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.ValidTo.ToString, GetType(DateTime))
    End Function
    Private Shared Function CreateCredentialSiteGroupsDataTable() As DataTable
        CreateCredentialSiteGroupsDataTable = New DataTable

        CreateCredentialSiteGroupsDataTable.Columns.Add(CredentialSiteGroupsColumnName.Credential_ID.ToString, GetType(Guid))
        CreateCredentialSiteGroupsDataTable.Columns.Add(CredentialSiteGroupsColumnName.Site_ID.ToString, GetType(Guid))
        CreateCredentialSiteGroupsDataTable.Columns.Add(CredentialSiteGroupsColumnName.Group_ID.ToString, GetType(Guid))
    End Function
    Private Shared Function CreateServerPackageDataTable() As DataTable
        CreateServerPackageDataTable = New DataTable

        CreateServerPackageDataTable.Columns.Add(ServerPackageColumnName.Site_ID.ToString, GetType(Guid))
    End Function

    ''' <summary>
    ''' Adds one audit row to the given table. A Site_ID of Nothing becomes DBNull, and Workstation,
    ''' ObjectType and ObjectString are cut to 255 characters, while DescriptionFormat is stored at
    ''' full length. The three cut strings must be non-null, because their Length is read.
    ''' </summary>
    Private Shared Sub InsertSystemTransactionRowToDataTable(ByVal ID As Guid, ByVal Site_ID As Guid?, ByVal TransactionDate As DateTime, ByVal Type As Integer, ByVal ValvivioPrincipal_ID As Guid, ByVal Workstation As String, ByVal DescriptionFormat As String, ByVal ObjectType As String, ByVal ObjectString As String, ByVal SystemTransactionDataTable As DataTable)
        Dim dr As DataRow

        'Populate the ImportObject with the records to be updated to the server
        dr = SystemTransactionDataTable.NewRow
        dr(SystemTransactionColumnName.ID.ToString) = ID
        If Site_ID.HasValue = True Then
            dr(SystemTransactionColumnName.Site_ID.ToString) = Site_ID
        Else
            dr(SystemTransactionColumnName.Site_ID.ToString) = DBNull.Value
        End If
        dr(SystemTransactionColumnName.TransactionDate.ToString) = TransactionDate
        dr(SystemTransactionColumnName.Type.ToString) = Type
        dr(SystemTransactionColumnName.ValvivioPrincipal_ID.ToString) = ValvivioPrincipal_ID
        dr(SystemTransactionColumnName.DescriptionFormat.ToString) = DescriptionFormat
        ' For example, a 300-character workstation name is stored as its first 255 characters.
        If Workstation.Length > 255 Then
            dr(SystemTransactionColumnName.Workstation.ToString) = Workstation.Substring(0, 255)
        Else
            dr(SystemTransactionColumnName.Workstation.ToString) = Workstation
        End If
        If ObjectType.Length > 255 Then
            dr(SystemTransactionColumnName.ObjectType.ToString) = ObjectType.Substring(0, 255)
        Else
            dr(SystemTransactionColumnName.ObjectType.ToString) = ObjectType
        End If
        If ObjectString.Length > 255 Then
            dr(SystemTransactionColumnName.ObjectString.ToString) = ObjectString.Substring(0, 255)
        Else
            dr(SystemTransactionColumnName.ObjectString.ToString) = ObjectString
        End If
        SystemTransactionDataTable.Rows.Add(dr)
    End Sub
    ''' <summary>
    ''' Adds one item row linking an object to its audit entry. ListPosition is 0 for the entry's
    ''' main object and 1 or more for related objects, and Type is cut to 255 characters.
    ''' </summary>
    Private Shared Sub InsertSystemTransactionItemRowToDataTable(ByVal SystemTransaction_ID As Guid, ByVal Type As String, ByVal ObjectID As Guid, ByVal ListPosition As Integer, ByVal SystemTransactionItemsDataTable As DataTable)
        Dim dr As DataRow

        dr = SystemTransactionItemsDataTable.NewRow
        dr(SystemTransactionItemsColumnName.SystemTransaction_ID.ToString) = SystemTransaction_ID
        If Type.Length > 255 Then
            dr(SystemTransactionItemsColumnName.Type.ToString) = Type.Substring(0, 255)
        Else
            dr(SystemTransactionItemsColumnName.Type.ToString) = Type
        End If
        dr(SystemTransactionItemsColumnName.ObjectID.ToString) = ObjectID
        dr(SystemTransactionItemsColumnName.ListPosition.ToString) = ListPosition
        SystemTransactionItemsDataTable.Rows.Add(dr)
    End Sub
    Private Shared Sub InsertPersonSettingsBySiteRowToDataTable(ByVal Person_ID As Guid, ByVal Site_ID As Guid, ByVal PersonSettingsBySiteDataTable As DataTable)
        Dim dr As DataRow
        dr = PersonSettingsBySiteDataTable.NewRow
        dr(PersonSettingsBySiteColumnName.Person_ID.ToString) = Person_ID
        dr(PersonSettingsBySiteColumnName.Site_ID.ToString) = Site_ID
        PersonSettingsBySiteDataTable.Rows.Add(dr)
    End Sub
    ''' <summary>
    ''' Value must be non-null, because its Length is read. A 130-character value is stored as its
    ''' first 100 characters.
    ''' </summary>
    Private Shared Sub InsertPersonOptionalFieldsRowToDataTable(ByVal ID As Guid, ByVal Person_ID As Guid, ByVal OptionalField_ID As Guid, ByVal Value As String, PersonOptionalFieldsDataTable As DataTable)
        Dim dr As DataRow
        dr = PersonOptionalFieldsDataTable.NewRow
        dr(PersonOptionalFieldsColumnName.ID.ToString) = ID
        dr(PersonOptionalFieldsColumnName.Person_ID.ToString) = Person_ID
        dr(PersonOptionalFieldsColumnName.OptionalField_ID.ToString) = OptionalField_ID
        If Value.Length > 100 Then
            dr(PersonOptionalFieldsColumnName.Value.ToString) = Value.Substring(0, 100)
        Else
            dr(PersonOptionalFieldsColumnName.Value.ToString) = Value
        End If
        PersonOptionalFieldsDataTable.Rows.Add(dr)
    End Sub
    ''' <summary>
    ''' Each nullable setting that has no value is written as DBNull, so the column is left empty
    ''' rather than set to a default number or date.
    ''' </summary>
    Private Shared Sub InsertCredentialSettingsBySiteRowToDataTable(ByVal Credential_ID As Guid, ByVal Site_ID As Guid, ByVal IsTemporary As Boolean, ByVal LimitedUses As Integer?, ByVal OriginalLimitedUses As Integer?, ByVal ValidFrom As DateTime?, ByVal ValidTo As DateTime?, ByVal CredentialSettingsBySiteDataTable As DataTable)
        Dim dr As DataRow
        dr = CredentialSettingsBySiteDataTable.NewRow
        dr(CredentialSettingsBySiteColumnName.Credential_ID.ToString) = Credential_ID
        dr(CredentialSettingsBySiteColumnName.Site_ID.ToString) = Site_ID
        dr(CredentialSettingsBySiteColumnName.IsTemporary.ToString) = IsTemporary
        If LimitedUses Is Nothing = False Then
            dr(CredentialSettingsBySiteColumnName.LimitedUses.ToString) = LimitedUses
        Else
            dr(CredentialSettingsBySiteColumnName.LimitedUses.ToString) = DBNull.Value
        End If
        If OriginalLimitedUses Is Nothing = False Then
            dr(CredentialSettingsBySiteColumnName.OriginalLimitedUses.ToString) = OriginalLimitedUses
        Else
            dr(CredentialSettingsBySiteColumnName.OriginalLimitedUses.ToString) = DBNull.Value
        End If
        If ValidFrom Is Nothing = False Then
            dr(CredentialSettingsBySiteColumnName.ValidFrom.ToString) = ValidFrom
        Else
            dr(CredentialSettingsBySiteColumnName.ValidFrom.ToString) = DBNull.Value
        End If
        If ValidTo Is Nothing = False Then
            dr(CredentialSettingsBySiteColumnName.ValidTo.ToString) = ValidTo
        Else
            dr(CredentialSettingsBySiteColumnName.ValidTo.ToString) = DBNull.Value
        End If
        CredentialSettingsBySiteDataTable.Rows.Add(dr)
    End Sub
    Private Shared Sub InsertCredentialSiteGroupsRowToDataTable(ByVal Credential_ID As Guid, ByVal Site_ID As Guid, ByVal Group_ID As Guid, ByVal CredentialSiteGroupsDataTable As DataTable)
        Dim dr As DataRow
        dr = CredentialSiteGroupsDataTable.NewRow
        dr(CredentialSiteGroupsColumnName.Credential_ID.ToString) = Credential_ID
        dr(CredentialSiteGroupsColumnName.Site_ID.ToString) = Site_ID
        dr(CredentialSiteGroupsColumnName.Group_ID.ToString) = Group_ID
        CredentialSiteGroupsDataTable.Rows.Add(dr)
    End Sub
    ''' <summary>
    ''' Adds a single Site_ID row; duplicates in the input list produce duplicate rows.
    ''' </summary>
    Private Shared Sub InsertServerPackageRowToDataTable(ByVal Site_ID As Guid, ByVal ServerPackageDataTable As DataTable)
        Dim dr As DataRow

        dr = ServerPackageDataTable.NewRow
        dr(ServerPackageColumnName.Site_ID.ToString) = Site_ID
        ServerPackageDataTable.Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' Runs the named stored procedure with the whole DataTable as its only parameter, on the
    ''' transaction's own connection and enlisted in that transaction. It runs even when the table
    ''' is empty, so callers that want to skip empty tables check their counts first.
    ''' </summary>
    Private Shared Sub Save(ByVal SProcName As String, ByVal transaction As DbTransaction, ByVal tableParameterName As String, ByVal table As DataTable)
        Using cmd As DbCommand = GetNewCommand(SProcName, transaction.Connection, 90)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(CreateParameterWithValue(tableParameterName, DbDataType.Table, table))
            cmd.Transaction = transaction
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
End Namespace
