Imports GenericToolBox.ExtensionMethods
Namespace Enums
''' <summary>
''' Values run from 0 to 63 with no gaps, and each is written out, so moving a line does not
''' renumber a member. Changing a number changes what an integer cast to this type means.
''' </summary>
Public Enum ObjectType
    ''' <summary>
    ''' Each value is written out and the underlying type defaults to Integer, so ACU, at 0, is also
    ''' the value of any ObjectType variable that has not been assigned. Each attribute passes a
    ''' resource key and the EnumResource type, and for most members the key is spelled exactly like
    ''' the member name.
    ''' </summary>
    <LocalizedDescription("ACU", GetType(My.Resources.EnumResource))> ACU = 0
    <LocalizedDescription("Agent", GetType(My.Resources.EnumResource))> Agent = 1
    <LocalizedDescription("AlarmWatch", GetType(My.Resources.EnumResource))> AlarmWatch = 2
    <LocalizedDescription("AntiPassback", GetType(My.Resources.EnumResource))> AntiPassback = 3
    <LocalizedDescription("ApplicationContact", GetType(My.Resources.EnumResource))> ApplicationContact = 4
    <LocalizedDescription("AppSettings", GetType(My.Resources.EnumResource))> AppSettings = 5
    <LocalizedDescription("AuxiliaryOutput", GetType(My.Resources.EnumResource))> AuxiliaryOutput = 6
    ''' <summary>
    ''' Converting an integer gives the member with that number, so CType(7, ObjectType) gives Bank.
    ''' Bank.ToString() returns the member name "Bank", not the text behind the attribute's key,
    ''' which is looked up separately.
    ''' </summary>
    <LocalizedDescription("Bank", GetType(My.Resources.EnumResource))> Bank = 7
    <LocalizedDescription("Camera", GetType(My.Resources.EnumResource))> Camera = 8
    <LocalizedDescription("CardTemplate", GetType(My.Resources.EnumResource))> CardTemplate = 9
    <LocalizedDescription("CommandAction", GetType(My.Resources.EnumResource))> CommandAction = 10
    <LocalizedDescription("Comms", GetType(My.Resources.EnumResource))> Comms = 11
    <LocalizedDescription("CommunicationServer", GetType(My.Resources.EnumResource))> CommunicationServer = 12
    <LocalizedDescription("Credential", GetType(My.Resources.EnumResource))> Credential = 13
    <LocalizedDescription("CustomerContact", GetType(My.Resources.EnumResource))> CustomerContact = 14
    <LocalizedDescription("CustomTransactionName", GetType(My.Resources.EnumResource))> CustomTransactionName = 15
    <LocalizedDescription("Database", GetType(My.Resources.EnumResource))> Database = 16
    <LocalizedDescription("DealerContact", GetType(My.Resources.EnumResource))> DealerContact = 17
    <LocalizedDescription("DeviceTransaction", GetType(My.Resources.EnumResource))> DeviceTransaction = 18
    <LocalizedDescription("Door", GetType(My.Resources.EnumResource))> Door = 19
    <LocalizedDescription("DoorGroupAccessLevel", GetType(My.Resources.EnumResource))> DoorGroupAccessLevel = 20
    <LocalizedDescription("ECU", GetType(My.Resources.EnumResource))> ECU = 21
    <LocalizedDescription("ElevatorGroupAccessLevel", GetType(My.Resources.EnumResource))> ElevatorGroupAccessLevel = 22
    <LocalizedDescription("EmailAction", GetType(My.Resources.EnumResource))> EmailAction = 23
    <LocalizedDescription("Escalation", GetType(My.Resources.EnumResource))> Escalation = 24
    <LocalizedDescription("Floor", GetType(My.Resources.EnumResource))> Floor = 25
    <LocalizedDescription("Group", GetType(My.Resources.EnumResource))> Group = 26
    ''' <summary>
    ''' The display key differs from the member name here: ICU shows the Intrusion entry, and
    ''' ValvivioImage below shows the Image entry.
    ''' </summary>
    <LocalizedDescription("Intrusion", GetType(My.Resources.EnumResource))> ICU = 27
    <LocalizedDescription("Image", GetType(My.Resources.EnumResource))> ValvivioImage = 28
    <LocalizedDescription("Input", GetType(My.Resources.EnumResource))> Input = 29
    ''' <summary>
    ''' IntrusionPartition, IntrusionUser and IntrusionZone each use their own name as the key, so
    ''' only ICU at 27 carries the bare Intrusion key.
    ''' </summary>
    <LocalizedDescription("IntrusionPartition", GetType(My.Resources.EnumResource))> IntrusionPartition = 30
    <LocalizedDescription("IntrusionUser", GetType(My.Resources.EnumResource))> IntrusionUser = 31
    <LocalizedDescription("IntrusionZone", GetType(My.Resources.EnumResource))> IntrusionZone = 32
    <LocalizedDescription("IOCB", GetType(My.Resources.EnumResource))> IOCB = 33
    <LocalizedDescription("IOCBRule", GetType(My.Resources.EnumResource))> IOCBRule = 34
    <LocalizedDescription("License", GetType(My.Resources.EnumResource))> License = 35
    <LocalizedDescription("LoggingFilter", GetType(My.Resources.EnumResource))> LoggingFilter = 36
    <LocalizedDescription("LoggingReason", GetType(My.Resources.EnumResource))> LoggingReason = 37
    <LocalizedDescription("LoggingSettings", GetType(My.Resources.EnumResource))> LoggingSettings = 38
    <LocalizedDescription("Map", GetType(My.Resources.EnumResource))> Map = 39
    <LocalizedDescription("MapAction", GetType(My.Resources.EnumResource))> MapAction = 40
    <LocalizedDescription("MasterHoliday", GetType(My.Resources.EnumResource))> MasterHoliday = 41
    <LocalizedDescription("OptionalField", GetType(My.Resources.EnumResource))> OptionalField = 42
    <LocalizedDescription("Person", GetType(My.Resources.EnumResource))> Person = 43
    <LocalizedDescription("PersonType", GetType(My.Resources.EnumResource))> PersonType = 44
    <LocalizedDescription("Priority", GetType(My.Resources.EnumResource))> Priority = 45
    <LocalizedDescription("Report", GetType(My.Resources.EnumResource))> Report = 46
    ''' <summary>
    ''' Reader at 47 comes after Report at 46, so even among the first 62 members the lines follow
    ''' the numbers rather than strict name order. Keep new lines in number order.
    ''' </summary>
    <LocalizedDescription("Reader", GetType(My.Resources.EnumResource))> Reader = 47
    <LocalizedDescription("ResponseInstruction", GetType(My.Resources.EnumResource))> ResponseInstruction = 48
    <LocalizedDescription("SiteHoliday", GetType(My.Resources.EnumResource))> SiteHoliday = 49
    <LocalizedDescription("SMTP", GetType(My.Resources.EnumResource))> SMTP = 50
    <LocalizedDescription("Sound", GetType(My.Resources.EnumResource))> Sound = 51
    <LocalizedDescription("SystemLog", GetType(My.Resources.EnumResource))> SystemLog = 52
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> TimeZone = 53
    <LocalizedDescription("TimeZoneSettingsBySite", GetType(My.Resources.EnumResource))> TimeZoneSettingsBySite = 54
    ''' <summary>
    ''' The transaction-related members sit at 15, 18, 55 and 56, so code that selects them has to
    ''' list each value; a numeric range would take in unrelated members.
    ''' </summary>
    <LocalizedDescription("Transactions", GetType(My.Resources.EnumResource))> Transactions = 55
    <LocalizedDescription("TransactionSettings", GetType(My.Resources.EnumResource))> TransactionSettings = 56
    ''' <summary>
    ''' ValvivioPrincipal and ValvivioIdentity share the User display key, so a shown name cannot
    ''' tell them apart or map back to one member.
    ''' </summary>
    <LocalizedDescription("User", GetType(My.Resources.EnumResource))> ValvivioPrincipal = 57
    <LocalizedDescription("User", GetType(My.Resources.EnumResource))> ValvivioIdentity = 58
    <LocalizedDescription("VideoAction", GetType(My.Resources.EnumResource))> VideoAction = 59
    <LocalizedDescription("VideoDevice", GetType(My.Resources.EnumResource))> VideoDevice = 60
    <LocalizedDescription("ViewFilter", GetType(My.Resources.EnumResource))> ViewFilter = 61
    ''' <summary>
    ''' Alphabetical order stops after ViewFilter. ADAgent and Visit follow by number, so a new
    ''' member takes 64 instead of an alphabetical slot that would renumber others.
    ''' </summary>
    <LocalizedDescription("ADAgent", GetType(My.Resources.EnumResource))> ADAgent = 62
    <LocalizedDescription("Visit", GetType(My.Resources.EnumResource))> Visit = 63
    ''' <summary>
    ''' From 62 upward the lines follow numeric order only. For example, ScheduledTask at 64 comes
    ''' before Site at 67 and ADUser at 68.
    ''' </summary>
    <LocalizedDescription("ScheduledTask", GetType(My.Resources.EnumResource))> ScheduledTask = 64
    ''' <summary>
    ''' ReportTask at 65 and Report at 46 are separate values with separate keys, so code that
    ''' matches one does not match the other.
    ''' </summary>
    <LocalizedDescription("ReportTask", GetType(My.Resources.EnumResource))> ReportTask = 65
    <LocalizedDescription("SoftwareConnection", GetType(My.Resources.EnumResource))> SoftwareConnection = 66
    <LocalizedDescription("Site", GetType(My.Resources.EnumResource))> Site = 67
    ''' <summary>
    ''' ADUser and ADPeople sit at 68 and 69, apart from ADAgent at 62. A check such as value &gt;=
    ''' 62 therefore also catches Visit, ScheduledTask, ReportTask, SoftwareConnection, Site and
    ''' ArchivedEvents, not only the AD-prefixed members.
    ''' </summary>
    <LocalizedDescription("ADUser", GetType(My.Resources.EnumResource))> ADUser = 68
    <LocalizedDescription("ADPeople", GetType(My.Resources.EnumResource))> ADPeople = 69
    ''' <summary>
    ''' ArchivedEvents at 70 is the highest value, and the numbers run from 0 with no gaps, so the
    ''' next free number is 71. An integer outside 0 to 70, such as 71, still converts to ObjectType
    ''' without error, but Enum.IsDefined returns False for it and ToString gives the digits "71".
    ''' </summary>
    <LocalizedDescription("ArchivedEvents", GetType(My.Resources.EnumResource))> ArchivedEvents = 70
End Enum
End Namespace
