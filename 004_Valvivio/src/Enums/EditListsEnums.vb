' Defines the value sets used for device statuses, modes, options, directory fields and database
' column types. Most members carry a LocalizedDescription that names an EnumResource key.
' Utils.GetEnumResource(Enum) reads that attribute for display text and falls back to the member
' name. Utils.EnumToDataTable instead looks up each member name directly. Several enums add alias
' members that share a value with an earlier member, so any code that lists names also yields the
' aliases. Members without an explicit number take values in declaration order, so reordering or
' inserting members changes the stored numbers.
Namespace Enums

    ''' <summary>
    ''' Implicit values run 0 to 3 in the order shown, so an uninitialised field reads as Unknown.
    ''' </summary>
    Public Enum BatteryStatus

        <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> _
        Unknown

        <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))> _
        Normal

        <LocalizedDescription("Low", GetType(My.Resources.EnumResource))> _
        Low

        <LocalizedDescription("Dead", GetType(My.Resources.EnumResource))> _
        Dead

    End Enum

    ''' <summary>
    ''' Unknown, Armed and Disarmed take 0, 1 and 2, and DisarmedUnlocked below reuses 2.
    ''' </summary>
    Public Enum ArmedStatus

        <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> _
        Unknown

        <LocalizedDescription("Armed", GetType(My.Resources.EnumResource))> _
        Armed

        <LocalizedDescription("Disarmed", GetType(My.Resources.EnumResource))> _
        Disarmed

        ''' <summary>
        ''' DisarmedUnlocked is the client's name of Disarmed (a door unlocked). The client's other
        ''' states follow: Both (armed and disarmed parts at once), Pending (a command not yet
        ''' settled) and Warming (a device not ready to arm).
        ''' </summary>
        <LocalizedDescription("Disarmed", GetType(My.Resources.EnumResource))> _
        DisarmedUnlocked = Disarmed

        ''' <summary>
        ''' Explicit numbers from here on keep 3 to 5 clear of the alias, which shares 2 with
        ''' Disarmed. Both names carry the Disarmed key, so GetEnumResource(Enum) returns the same
        ''' text whichever name ToString picks for 2.
        ''' </summary>
        <LocalizedDescription("Both", GetType(My.Resources.EnumResource))> _
        Both = 3

        <LocalizedDescription("Pending", GetType(My.Resources.EnumResource))> _
        Pending = 4

        <LocalizedDescription("Warming", GetType(My.Resources.EnumResource))> _
        Warming = 5

    End Enum

    ''' <summary>
    ''' The seven members take 0 to 6 by position, with Unknown as the default.
    ''' </summary>
    Public Enum ArmedStatusReason

        <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> _
        Unknown

        <LocalizedDescription("Both", GetType(My.Resources.EnumResource))> _
        Both

        <LocalizedDescription("Manual", GetType(My.Resources.EnumResource))> _
        Manual

        ''' <summary>
        ''' The key is Auto1 rather than the member name. The attribute lookup therefore reads
        ''' Auto1, while EnumToDataTable, which looks up by name, reads Auto.
        ''' </summary>
        <LocalizedDescription("Auto1", GetType(My.Resources.EnumResource))> _
        Auto

        <LocalizedDescription("Timed", GetType(My.Resources.EnumResource))> _
        Timed

        <LocalizedDescription("Normal", GetType(My.Resources.EnumResource))> _
        Normal

        <LocalizedDescription("Pulse", GetType(My.Resources.EnumResource))> _
        Pulse

    End Enum

    ''' <summary>
    ''' New is 0 and so is the default; reordering these members would change how stored alarms read
    ''' back.
    ''' </summary>
    Public Enum AlarmStatus

        ''' <summary>
        ''' New is bracketed because it is a keyword. Its key New1 differs from the name, as with
        ''' Auto1 above.
        ''' </summary>
        <LocalizedDescription("New1", GetType(My.Resources.EnumResource))> _
        [New]

        <LocalizedDescription("OnHold", GetType(My.Resources.EnumResource))> _
        OnHold

        <LocalizedDescription("Cleared", GetType(My.Resources.EnumResource))> _
        Cleared

    End Enum

    ''' <summary>
    ''' All, not Unknown, holds 0 and is the default value here.
    ''' </summary>
    Public Enum AlarmWatchDirection

        <LocalizedDescription("All", GetType(My.Resources.EnumResource))> _
        All

        <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> _
        Unknown

        ''' <summary>
        ''' In is bracketed because it is a keyword, and its key In1 differs from the member name.
        ''' </summary>
        <LocalizedDescription("In1", GetType(My.Resources.EnumResource))> _
        [In]

        <LocalizedDescription("Out", GetType(My.Resources.EnumResource))> _
        Out

    End Enum

    ''' <summary>
    ''' Hard holds 0, so a mode never set reads as Hard.
    ''' </summary>
    Public Enum AntiPassbackMode

        <LocalizedDescription("Hard", GetType(My.Resources.EnumResource))> _
        Hard

        <LocalizedDescription("HardWithSoftInCommsFail", GetType(My.Resources.EnumResource))> _
        HardWithSoftInCommsFail

        <LocalizedDescription("Soft", GetType(My.Resources.EnumResource))> _
        Soft

        <LocalizedDescription("Timed", GetType(My.Resources.EnumResource))> _
        Timed

    End Enum

    ''' <summary>
    ''' There are no descriptions, so GetEnumResource(Enum) returns the member name. Dealer holds 0
    ''' and is therefore the default value even though it is declared second.
    ''' </summary>
    Public Enum ApplicationContactType

        Customer = 1

        Dealer = 0

    End Enum

    ''' <summary>
    ''' Each value equals its key size in bits, so a cast gives the bit count directly; for example,
    ''' CInt(AESKeyLength.AES192) is 192. The default 0 is not a member.
    ''' </summary>
    Public Enum AESKeyLength

        <LocalizedDescription("AES128", GetType(My.Resources.EnumResource))> _
        AES128 = 128

        <LocalizedDescription("AES192", GetType(My.Resources.EnumResource))> _
        AES192 = 192

        <LocalizedDescription("AES256", GetType(My.Resources.EnumResource))> _
        AES256 = 256

    End Enum


    ''' <summary>
    ''' NotUsed holds 0, so an unset option means no action on expiry.
    ''' </summary>
    Public Enum AutoDeleteOnExpiryType

        <LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))> _
        NotUsed

        <LocalizedDescription("RemoveCredentialFromSite", GetType(My.Resources.EnumResource))> _
        RemoveCredentialFromSite

        <LocalizedDescription("DeleteCredential", GetType(My.Resources.EnumResource))> _
        DeleteCredential

        <LocalizedDescription("DeletePerson", GetType(My.Resources.EnumResource))> _
        DeletePerson

    End Enum

    ''' <summary>
    ''' There are no descriptions. The 22 members take 0 to 21 in order, and GetEnumResource(Enum)
    ''' returns the plain member name.
    ''' </summary>
    Public Enum ADAgentProperties

        SID
        GivenName
        Surname
        FullName
        AccountName
        Email
        UserPrincipalName
        CredentialNumber
        WorkNumber
        StreetAddress
        City
        Province
        PostalCode
        Country
        HomePhone
        Mobile
        Info
        Title
        Department
        Company
        Custom
        SiteID

    End Enum

    ''' <summary>
    ''' AddNew holds 0 and is the default choice.
    ''' </summary>
    Public Enum ADCredentialChangedOption

        <LocalizedDescription("AddNew", GetType(My.Resources.EnumResource))> _
        AddNew

        <LocalizedDescription("DeactivateAllOthers", GetType(My.Resources.EnumResource))> _
        DeactivateAllOthers

        <LocalizedDescription("DeleteAllOthers", GetType(My.Resources.EnumResource))> _
        DeleteAllOthers

    End Enum


    ''' <summary>
    ''' Values are positions, not rates: baud57600 is 0 and baud115200 is 1, so code that needs the
    ''' actual rate must map it.
    ''' </summary>
    Public Enum BaudRate

        <LocalizedDescription("baud57600", GetType(My.Resources.EnumResource))> _
        baud57600

        <LocalizedDescription("baud115200", GetType(My.Resources.EnumResource))> _
        baud115200

    End Enum

    ''' <summary>
    ''' All, ActiveOnly and InactiveOnly take 0, 1 and 2. The aliases below reuse 1 and 0, so
    ''' EnumToDataTable lists five rows for three distinct values.
    ''' </summary>
    Public Enum ActiveType

        <LocalizedDescription("All", GetType(My.Resources.EnumResource))> _
        All

        <LocalizedDescription("ActiveOnly", GetType(My.Resources.EnumResource))> _
        ActiveOnly

        <LocalizedDescription("InactiveOnly", GetType(My.Resources.EnumResource))> _
        InactiveOnly

        ''' <summary>
        ''' The names the credential searches use: valid cards are the active ones, both means all.
        ''' </summary>
        <LocalizedDescription("ActiveOnly", GetType(My.Resources.EnumResource))> _
        Valid = ActiveOnly

        ''' <summary>
        ''' Both has value 0 like All and carries the same key, so both names display the same
        ''' attribute text.
        ''' </summary>
        <LocalizedDescription("All", GetType(My.Resources.EnumResource))> _
        Both = All

    End Enum

    ''' <summary>
    ''' The nine actions take 0 to 8. The six aliases below repeat 0, 1, 2, 3, 5 and 6, so a value
    ''' alone cannot tell an alias from the action it renames.
    ''' </summary>
    Public Enum BulkUpdateAction

        <LocalizedDescription("Activate", GetType(My.Resources.EnumResource))> _
        Activate

        <LocalizedDescription("Deactivate", GetType(My.Resources.EnumResource))> _
        Deactivate

        <LocalizedDescription("Delete", GetType(My.Resources.EnumResource))> _
        Delete

        <LocalizedDescription("EditOptionalFields", GetType(My.Resources.EnumResource))> _
        EditOptionalFields

        <LocalizedDescription("ClearOptionalFields", GetType(My.Resources.EnumResource))> _
        ClearOptionalFields

        <LocalizedDescription("AddGroupAccess", GetType(My.Resources.EnumResource))> _
        AddGroupAccess

        <LocalizedDescription("RemoveGroupAccess", GetType(My.Resources.EnumResource))> _
        RemoveGroupAccess

        <LocalizedDescription("AddPeopleToSite", GetType(My.Resources.EnumResource))> _
        AddPeopleToSite

        <LocalizedDescription("RemovePeopleFromSite", GetType(My.Resources.EnumResource))> _
        RemovePeopleFromSite

        ''' <summary>
        ''' The names the bulk update page uses for the actions above.
        ''' </summary>
        <LocalizedDescription("Activate", GetType(My.Resources.EnumResource))> _
        ActivatePeople = Activate

        <LocalizedDescription("Deactivate", GetType(My.Resources.EnumResource))> _
        DeactivatePeople = Deactivate

        <LocalizedDescription("Delete", GetType(My.Resources.EnumResource))> _
        DeletePeople = Delete

        <LocalizedDescription("EditOptionalFields", GetType(My.Resources.EnumResource))> _
        UpdateOptionalFields = EditOptionalFields

        <LocalizedDescription("AddGroupAccess", GetType(My.Resources.EnumResource))> _
        AddCardsToGroups = AddGroupAccess

        <LocalizedDescription("RemoveGroupAccess", GetType(My.Resources.EnumResource))> _
        RemoveCardsFromGroups = RemoveGroupAccess

    End Enum

    ''' <summary>
    ''' Analog holds 0 and is the default camera type.
    ''' </summary>
    Public Enum CameraTypeEnum

        <LocalizedDescription("Analog", GetType(My.Resources.EnumResource))> _
        Analog

        <LocalizedDescription("IP", GetType(My.Resources.EnumResource))> _
        IP

        <LocalizedDescription("Megapixel", GetType(My.Resources.EnumResource))> _
        Megapixel

    End Enum

    ''' <summary>
    ''' Every member has an explicit hex value, and the values are not in declaration order. For
    ''' example, AnsiStringFixedLength is &amp;H16 and sits between AnsiString &amp;H0 and Binary
    ''' &amp;H1, and &amp;H18 is not used. Casts to and from integers depend on these numbers, so
    ''' they must not be renumbered.
    ''' </summary>
    Public Enum BaseDbDataType

        AnsiString = &H0

        AnsiStringFixedLength = &H16

        Binary = &H1

        [Boolean] = &H3

        [Byte] = &H2

        Currency = &H4

        [Date] = &H5

        DateTime = &H6

        DateTime2 = &H1A

        DateTimeOffset = &H1B

        [Decimal] = &H7

        [Double] = &H8

        [Guid] = &H9

        Int16 = &HA

        Int32 = &HB

        Int64 = &HC

        [Object] = &HD

        [SByte] = &HE

        [Single] = &HF

        [String] = &H10

        StringFixedLength = &H17

        Time = &H11

        UInt16 = &H12

        UInt32 = &H13

        UInt64 = &H14

        VarNumeric = &H15

        Xml = &H19

    End Enum

End Namespace
