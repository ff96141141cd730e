' Named integer codes shared by the program: panel models, passage and Present3 modes, phone
' selection times, reader jumper formats, report columns and filters, anti-passback reset hours,
' scans, schedules and SQL column kinds. Most members carry a LocalizedDescription that takes a
' key string and the EnumResource type. The key usually matches the member name but not always, so
' renaming a member and changing its key are separate changes. A stored value holds the number,
' not the position in the list, and several enums list members out of numeric order or give two
' names one number. What 0, the default of an unset field, means differs from enum to enum.
Imports Valvivio.My.Resources

Namespace Enums

    ' ----------------------------------------------------------------
    ' Enum : PanelType
    '
    ' Use : Miscelaneous enums
    ' ----------------------------------------------------------------
    Public Enum PanelType
        ''' <summary>
        ''' CA8000 is 0, so a PanelType field that is never assigned reads as CA8000, not as Unknown
        ''' (18). Code that must tell an unset panel apart cannot rely on the default value.
        ''' </summary>
        <LocalizedDescription("CA8000", GetType(EnumResource))> [CA8000] = 0
        <LocalizedDescription("CA4000", GetType(EnumResource))> [CA4000] = 1
        <LocalizedDescription("CA200", GetType(EnumResource))> [CA200] = 2
        <LocalizedDescription("CA100", GetType(EnumResource))> [CA100] = 3
        ''' <summary>
        ''' The numbers are not in declaration order: CA8WLS (10) and CA150WLN (12) come before
        ''' EC1000 (4). Sorting by number and sorting by position give different lists, so a new
        ''' member's number must be checked against the whole enum, not just the line above it.
        ''' </summary>
        <LocalizedDescription("CA8WLS", GetType(EnumResource))> [CA8WLS] = 10
        <LocalizedDescription("CA150WLN", GetType(EnumResource))> [CA150WLN] = 12
        <LocalizedDescription("EC1000", GetType(EnumResource))> [EC1000] = 4
        <LocalizedDescription("EC2000", GetType(EnumResource))> [EC2000] = 5
        <LocalizedDescription("DSCPC1616", GetType(EnumResource))> [DSCPC1616] = 6
        <LocalizedDescription("DSCPC1832", GetType(EnumResource))> [DSCPC1832] = 7
        <LocalizedDescription("DSCPC1864", GetType(EnumResource))> [DSCPC1864] = 8
        <LocalizedDescription("DSCMaxsys", GetType(EnumResource))> [DSCMaxsys] = 9
        <LocalizedDescription("DMPXR550", GetType(EnumResource))> [DMPXR550] = 11
        <LocalizedDescription("CA150EVKX", GetType(EnumResource))> [CA150EVKX] = 13
        <LocalizedDescription("MR52", GetType(EnumResource))> [MR52] = 14
        ''' <summary>
        ''' The client's names of panel models: Koneio is the KONE elevator panel, Keyio the
        ''' 40-floor elevator controller. The others, from 15, are models the client tells apart
        ''' (no panel class here takes them).
        ''' </summary>
        <LocalizedDescription("CA150EVKX", GetType(EnumResource))> [Koneio] = CA150EVKX
        ''' <summary>
        ''' Keyio shares 4 with EC1000, just as Koneio shares 13 with CA150EVKX, so a stored 4
        ''' cannot say which name was meant. ToString on such a value may return either name, so
        ''' comparisons should go by the number.
        ''' </summary>
        <LocalizedDescription("EC1000", GetType(EnumResource))> [Keyio] = EC1000
        <LocalizedDescription("Aurora_AFM", GetType(EnumResource))> [Aurora_AFM] = 15
        <LocalizedDescription("Aurora_AFM_SSL", GetType(EnumResource))> [Aurora_AFM_SSL] = 16
        <LocalizedDescription("LCM2", GetType(EnumResource))> [LCM2] = 17
        ''' <summary>
        ''' Unknown sits at 18, between real models rather than at 0 or at the end. A check such as
        ''' value &lt; Unknown therefore does not separate known models from it.
        ''' </summary>
        <LocalizedDescription("Unknown", GetType(EnumResource))> [Unknown] = 18
        <LocalizedDescription("DGP_SNIB3", GetType(EnumResource))> [DGP_SNIB3] = 19
        <LocalizedDescription("EdgeEVO", GetType(EnumResource))> [EdgeEVO] = 20
        <LocalizedDescription("EPlex", GetType(EnumResource))> [EPlex] = 21
        <LocalizedDescription("ACU4500", GetType(EnumResource))> [ACU4500] = 22
        <LocalizedDescription("ACUR2", GetType(EnumResource))> [ACUR2] = 23
        <LocalizedDescription("ACUR3", GetType(EnumResource))> [ACUR3] = 24
        <LocalizedDescription("ACUXR2", GetType(EnumResource))> [ACUXR2] = 25
        <LocalizedDescription("ECU", GetType(EnumResource))> [ECU] = 26
        <LocalizedDescription("ECU2", GetType(EnumResource))> [ECU2] = 27
        <LocalizedDescription("ICU", GetType(EnumResource))> [ICU] = 28
        <LocalizedDescription("ICU6", GetType(EnumResource))> [ICU6] = 29
        <LocalizedDescription("ICU16", GetType(EnumResource))> [ICU16] = 30
        ''' <summary>
        ''' Every number from 0 to 31 has at least one member and Simulation takes the top, 31.
        ''' Casting any integer in that range gives a named value, while 32 and above give an
        ''' unnamed one.
        ''' </summary>
        <LocalizedDescription("Simulation", GetType(EnumResource))> [Simulation] = 31
    End Enum

    ' ----------------------------------------------------------------
    ' Enum : PassageMode
    '
    ' Use : Miscelaneous enums
    ' ----------------------------------------------------------------
    Public Enum PassageMode
        ''' <summary>
        ''' None is 0, so a passage mode that was never set reads as None.
        ''' </summary>
        <LocalizedDescription("None", GetType(EnumResource))> [None] = 0
        <LocalizedDescription("Auto", GetType(EnumResource))> [Auto] = 1
        <LocalizedDescription("FirstAuthorizedPassage", GetType(EnumResource))> [FirstAuthorizedPassage] = 2
        <LocalizedDescription("ManualKeypad", GetType(EnumResource))> [ManualKeypad] = 3
        <LocalizedDescription("PassageModeOpen", GetType(EnumResource))> [PassageModeOpen] = 4
        <LocalizedDescription("PassageModeClosed", GetType(EnumResource))> [PassageModeClosed] = 5
    End Enum

    ''' <summary>
    ''' Each value counts five-second steps: ThirtySeconds is 6, and 6 × 5 = 30. No member takes 0,
    ''' so the default of an unset field has no name and ToString gives "0".
    ''' </summary>
    Public Enum PhoneSelectionValues
        <LocalizedDescription("FiveSeconds", GetType(EnumResource))> [FiveSeconds] = 1
        <LocalizedDescription("TenSeconds", GetType(EnumResource))> [TenSeconds] = 2
        <LocalizedDescription("FifteenSeconds", GetType(EnumResource))> [FifteenSeconds] = 3
        <LocalizedDescription("TwentySeconds", GetType(EnumResource))> [TwentySeconds] = 4
        <LocalizedDescription("TwentyFiveSeconds", GetType(EnumResource))> [TwentyFiveSeconds] = 5
        <LocalizedDescription("ThirtySeconds", GetType(EnumResource))> [ThirtySeconds] = 6
        <LocalizedDescription("ThirtyFiveSeconds", GetType(EnumResource))> [ThirtyFiveSeconds] = 7
        <LocalizedDescription("FourtySeconds", GetType(EnumResource))> [FourtySeconds] = 8
        <LocalizedDescription("FourtyFiveSeconds", GetType(EnumResource))> [FourtyFiveSeconds] = 9
        <LocalizedDescription("FiftySeconds", GetType(EnumResource))> [FiftySeconds] = 10
        <LocalizedDescription("FiftyFiveSeconds", GetType(EnumResource))> [FiftyFiveSeconds] = 11
        <LocalizedDescription("SixtySeconds", GetType(EnumResource))> [SixtySeconds] = 12
        ''' <summary>
        ''' After SixtySeconds (12) the steps jump by 12, one minute each. TwoMinutes is 24, and 24
        ''' × 5 = 120 seconds, while 13 to 23, 25 to 35 and so on are unnamed. Casting a computed
        ''' step count gives a named member only on these marks.
        ''' </summary>
        <LocalizedDescription("TwoMinutes", GetType(EnumResource))> [TwoMinutes] = 24
        <LocalizedDescription("ThreeMinutes", GetType(EnumResource))> [ThreeMinutes] = 36
        <LocalizedDescription("FourMinutes", GetType(EnumResource))> [FourMinutes] = 48
        <LocalizedDescription("FiveMinutes", GetType(EnumResource))> [FiveMinutes] = 60
        <LocalizedDescription("SixMinutes", GetType(EnumResource))> [SixMinutes] = 72
        <LocalizedDescription("SevenMinutes", GetType(EnumResource))> [SevenMinutes] = 84
        <LocalizedDescription("EightMinutes", GetType(EnumResource))> [EightMinutes] = 96
        <LocalizedDescription("NineMinutes", GetType(EnumResource))> [NineMinutes] = 108
        <LocalizedDescription("TenMinutes", GetType(EnumResource))> [TenMinutes] = 120

    End Enum

    ' ----------------------------------------------------------------
    ' Enum : Present3Mode
    '
    ' Use : Miscellaneous enums
    ' ----------------------------------------------------------------
    Public Enum Present3Mode
        ''' <summary>
        ''' Each attribute stands on its own line above its member and Visual Basic joins the two,
        ''' so the pairing holds only while nothing is put between them.
        ''' </summary>
        <LocalizedDescription("NotUsed", GetType(EnumResource))>
        [NotUsed] = 0
        <LocalizedDescription("DoorToggle", GetType(EnumResource))>
        [DoorToggle] = 1
        <LocalizedDescription("TimeZoneWithoutCardLockout", GetType(EnumResource))>
        [TimeZoneWithoutCardLockout] = 2
        <LocalizedDescription("TimeZoneWithCardLockout", GetType(EnumResource))>
        [TimeZoneWithCardLockout] = 3
        <LocalizedDescription("TimeZoneWithCardLockoutAndExitDelay", GetType(EnumResource))>
        [TimeZoneWithCardLockoutAndExitDelay] = 4
        ''' <summary>
        ''' The modes run 0 to 5 with no gap. NotSet below shares 0 with NotUsed, so a stored 0
        ''' stands for both names and ToString may return either.
        ''' </summary>
        <LocalizedDescription("TimeZoneWithCardLockoutAndExitAndEntryDelay", GetType(EnumResource))>
        [TimeZoneWithCardLockoutAndExitAndEntryDelay] = 5
        ''' <summary>
        ''' The client's name of NotUsed.
        ''' </summary>
        <LocalizedDescription("NotUsed", GetType(EnumResource))>
        [NotSet] = NotUsed
    End Enum

    ' ----------------------------------------------------------------
    ' Enum : ReaderJumpers
    '
    ' Use : Miscellaneous enums
    ' ----------------------------------------------------------------
    Public Enum ReaderJumpers
        ' SUPERVISED JUMPER OPTIONS
        ' We ideally migrate storage of values here to store actual jumper values vs seperate menu entries
        <LocalizedDescription("Valvivio36Bit", GetType(EnumResource))> [Valvivio36Bit] = 0
        ''' <summary>
        ''' Valvivio36Bit above is 0, so an unset jumper field reads as it. The literals are decimal
        ''' integers written only with the digits 0 and 1: FIPSTWIC is 100000, one hundred thousand,
        ''' and the largest, 111111, fits in the enum's Integer.
        ''' </summary>
        <LocalizedDescription("FIPSTWIC", GetType(EnumResource))> [FIPSTWIC] = 100000
        <LocalizedDescription("HIDCorporate1000", GetType(EnumResource))> [HIDCorporate1000] = 100001
        <LocalizedDescription("MIFARE32Bit", GetType(EnumResource))> [MIFARE32Bit] = 100010
        <LocalizedDescription("MIFAREReverse", GetType(EnumResource))> [MIFAREReverse] = 100011
        <LocalizedDescription("MIFARE40Bit", GetType(EnumResource))> [MIFARE40Bit] = 100100
        ''' <summary>
        ''' PassThrough (111111) is listed before PassThroughFLDrop (111110), and University1000
        ''' (100110) follows both, so numeric order and declaration order differ. No two members
        ''' share a number, so ToString maps each value to a single name.
        ''' </summary>
        <LocalizedDescription("PassThrough", GetType(EnumResource))> [PassThrough] = 111111
        <LocalizedDescription("PassThroughFLDrop", GetType(EnumResource))> [PassThroughFLDrop] = 111110
        <LocalizedDescription("University1000", GetType(EnumResource))> [University1000] = 100110
        <LocalizedDescription("MIFAREReverse40Bit", GetType(EnumResource))> [MIFAREReverse40Bit] = 100101
        <LocalizedDescription("MLFIndala", GetType(EnumResource))> [MLFIndala] = 100111
        <LocalizedDescription("FIPSTWICValvivio", GetType(EnumResource))> [FIPSTWICValvivio] = 101001
        <LocalizedDescription("FIPSTWICValvivioMIFARECSN", GetType(EnumResource))> [FIPSTWICValvivioMIFARECSN] = 101010

        ' UNSUPERVISED JUMPER OPTIONS
        <LocalizedDescription("StandardValvivio", GetType(EnumResource))> [StandardValvivio] = 1
        ''' <summary>
        ''' The unsupervised values start at 1 and stay distinct from the supervised six-digit ones.
        ''' A new value must be checked against both groups, since the number alone does not say
        ''' which group it belongs to.
        ''' </summary>
        <LocalizedDescription("NorthernStandardValvivio", GetType(EnumResource))> [NorthernStandardValvivio] = 10
        <LocalizedDescription("CorbyValvivio", GetType(EnumResource))> [CorbyValvivio] = 11
        <LocalizedDescription("KantechValvivio", GetType(EnumResource))> [KantechValvivio] = 100
        <LocalizedDescription("DSXValvivio", GetType(EnumResource))> [DSXValvivio] = 101
        <LocalizedDescription("InterconValvivio", GetType(EnumResource))> [InterconValvivio] = 110
        <LocalizedDescription("ChubbValvivio", GetType(EnumResource))> [ChubbValvivio] = 111
        <LocalizedDescription("ValvivioZerobatch", GetType(EnumResource))> [ValvivioZerobatch] = 1000
        <LocalizedDescription("StandardZeroBatchValvivio", GetType(EnumResource))> [StandardZeroBatchValvivio] = 1001
        <LocalizedDescription("NorthernZeroBatchValvivio", GetType(EnumResource))> [NorthernZeroBatchValvivio] = 1010
        <LocalizedDescription("CorbyZeroBatchValvivio", GetType(EnumResource))> [CorbyZeroBatchValvivio] = 1011
        <LocalizedDescription("CasiRusco", GetType(EnumResource))> [CasiRusco] = 1100
        <LocalizedDescription("H10302Valvivio", GetType(EnumResource))> [H10302Valvivio] = 1101
        <LocalizedDescription("ValvivioEngland", GetType(EnumResource))> [ValvivioEngland] = 1110
        <LocalizedDescription("HIDValvivio", GetType(EnumResource))> [HIDValvivio] = 1111
        <LocalizedDescription("HIDComputrolValvivio", GetType(EnumResource))> [HIDComputrolValvivio] = 10000
        <LocalizedDescription("StandardValvivioAlternate", GetType(EnumResource))> [StandardValvivioAlternate] = 10001
        <LocalizedDescription("LegChubbValvivio", GetType(EnumResource))> [LegChubbValvivio] = 10010
        <LocalizedDescription("HoneywellValvivio", GetType(EnumResource))> [HoneywellValvivio] = 10011
        ''' <summary>
        ''' The member is named Unassigned but its description key is Unassigned20, while
        ''' UnassignedCheck's key matches its name. Anything looking up this description must use
        ''' the string in the attribute.
        ''' </summary>
        <LocalizedDescription("Unassigned20", GetType(EnumResource))> [Unassigned] = 10100
        <LocalizedDescription("UnassignedCheck", GetType(EnumResource))> [UnassignedCheck] = 10101
        <LocalizedDescription("ITI26BitValviVio", GetType(EnumResource))> [ITI26BitValviVio] = 10110
        ''' <summary>
        ''' H10304Valvivio36Bit and H10302Corp are listed with the unsupervised options but use
        ''' six-digit values like the supervised ones. The number alone does not tell which group a
        ''' member belongs to.
        ''' </summary>
        <LocalizedDescription("H10304Valvivio36Bit", GetType(EnumResource))> [H10304Valvivio36Bit] = 101011
        <LocalizedDescription("H10302Corp", GetType(EnumResource))> [H10302Corp] = 101000
        <LocalizedDescription("StandardValvivio37Bit", GetType(EnumResource))> [StandardValvivio37Bit] = 10111
        <LocalizedDescription("KantechIOProxValvivio", GetType(EnumResource))> [KantechIOProxValvivio] = 11000
        <LocalizedDescription("CardKeyValvivio", GetType(EnumResource))> [CardKeyValvivio] = 11001
        <LocalizedDescription("Valvivio26BitNoParityCheck", GetType(EnumResource))> [Valvivio26BitNoParityCheck] = 11010
        <LocalizedDescription("Modern26BitValvivio", GetType(EnumResource))> [Modern26BitValvivio] = 11011
        <LocalizedDescription("InterconValvivioStandard", GetType(EnumResource))> [InterconValvivioStandard] = 11100
        <LocalizedDescription("IndalaValvivio", GetType(EnumResource))> [IndalaValvivio] = 11101
        <LocalizedDescription("CardBetween2640", GetType(EnumResource))> [CardBetween2640] = 11110
        <LocalizedDescription("Diagnostic", GetType(EnumResource))> [Diagnostic] = 11111
        ''' <summary>
        ''' HIDCorporate100048, H10302Corp3548 and H10302Corp3548Standard26 take 101100 to 101110,
        ''' right after H10304Valvivio36Bit's 101011. The six-digit values are therefore spread over
        ''' both groups' lists.
        ''' </summary>
        <LocalizedDescription("HIDCorporate100048", GetType(EnumResource))> [HIDCorporate100048] = 101100
        <LocalizedDescription("H10302Corp3548", GetType(EnumResource))> [H10302Corp3548] = 101101
        <LocalizedDescription("H10302Corp3548Standard26", GetType(EnumResource))> [H10302Corp3548Standard26] = 101110
        ' These readers have 17 Hex output formats
        <LocalizedDescription("KabaIntegrated17Byte", GetType(EnumResource))> [KabaIntegrated17Byte] = 111101
    End Enum

    ' ----------------------------------------------------------------
    ' Enum : ReadersParentType
    '
    ' Use : Simple enum to distinguish the event calling the dialog
    '       The Dialog holds an xCelerator and an Event. This enum tell
    '       the context in which it was called.
    ' ----------------------------------------------------------------
    Public Enum ReadersParentType
        ''' <summary>
        ''' AlarmWatchReport is 0, so a dialog whose context was never set acts as the alarm watch
        ''' case. These two members have no description attribute.
        ''' </summary>
        AlarmWatchReport = 0
        TotalPeopleByHourReport = 1
    End Enum

    ' ----------------------------------------------------------------
    ' Enum : ReducePhotos
    '
    ' Use : Miscelaneous enums
    ' ----------------------------------------------------------------
    Public Enum ReducePhotos
        ''' <summary>
        ''' NotUsed is 0 and each step above it adds 256 MB: Size768MB is 3, and 3 × 256 = 768.
        ''' </summary>
        <LocalizedDescription("NotUsed", GetType(EnumResource))> [NotUsed] = 0
        <LocalizedDescription("Size256MB", GetType(EnumResource))> [Size256MB] = 1
        <LocalizedDescription("Size512MB", GetType(EnumResource))> [Size512MB] = 2
        <LocalizedDescription("Size768MB", GetType(EnumResource))> [Size768MB] = 3
        <LocalizedDescription("Size1024MB", GetType(EnumResource))> [Size1024MB] = 4
    End Enum

    ' ----------------------------------------------------------------
    ' Enum : ReportColumns
    '
    ' Use : Select the reports data columns.
    ' ----------------------------------------------------------------
    Public Enum ReportColumns
        <LocalizedDescription("Site", GetType(EnumResource))> [Site] = 0
        ''' <summary>
        ''' Here the key differs from the member name: Panel uses ACU, GroupName uses Group and
        ''' TransactionDate uses Date1. A lookup by member name would not find those keys.
        ''' </summary>
        <LocalizedDescription("ACU", GetType(EnumResource))> [Panel] = 1
        <LocalizedDescription("Reader", GetType(EnumResource))> [Reader] = 2
        <LocalizedDescription("Group", GetType(EnumResource))> [GroupName] = 3
        <LocalizedDescription("TimeZone", GetType(EnumResource))> [TimeZone] = 4
        <LocalizedDescription("Device", GetType(EnumResource))> [Device] = 5
        <LocalizedDescription("Transaction", GetType(EnumResource))> [Transaction] = 6
        <LocalizedDescription("Person", GetType(EnumResource))> [Person] = 7
        <LocalizedDescription("Credential", GetType(EnumResource))> [Credential] = 8
        <LocalizedDescription("Date1", GetType(EnumResource))> [TransactionDate] = 9
        <LocalizedDescription("Door", GetType(EnumResource))> [Door] = 10
    End Enum

    ''' <summary>
    ''' The numbers do not match ReportColumns for the same names: Transaction is 1 here and 6
    ''' there, and Panel is 3 against 1. Converting between the two enums must go by name, not by
    ''' casting the integer.
    ''' </summary>
    Public Enum ReportFilterType
        <LocalizedDescription("Site", GetType(EnumResource))> [Site] = 0
        <LocalizedDescription("Transaction", GetType(EnumResource))> [Transaction] = 1
        <LocalizedDescription("Person", GetType(EnumResource))> [Person] = 2
        <LocalizedDescription("Panel", GetType(EnumResource))> [Panel] = 3
        <LocalizedDescription("Door", GetType(EnumResource))> [Door] = 4
        <LocalizedDescription("Reader", GetType(EnumResource))> [Reader] = 5
        <LocalizedDescription("AuxiliaryOutput", GetType(EnumResource))> [AuxiliaryOutput] = 6
        <LocalizedDescription("Input", GetType(EnumResource))> [Input] = 7
        <LocalizedDescription("IOCB", GetType(EnumResource))> [IOCB] = 8
        <LocalizedDescription("Floor", GetType(EnumResource))> [Floor] = 9
        ''' <summary>
        ''' Partition, Zone and Area use keys that begin with Intrusion, so their descriptions come
        ''' from keys other than their names.
        ''' </summary>
        <LocalizedDescription("IntrusionPartition", GetType(EnumResource))> [Partition] = 10
        <LocalizedDescription("IntrusionZone", GetType(EnumResource))> [Zone] = 11
        <LocalizedDescription("Group", GetType(EnumResource))> [Group] = 12
        <LocalizedDescription("TimeZone", GetType(EnumResource))> [TimeZone] = 13
        <LocalizedDescription("Credential", GetType(EnumResource))> [Credential] = 14
        <LocalizedDescription("IntrusionArea", GetType(EnumResource))> [Area] = 15
        <LocalizedDescription("CommonOptionalField", GetType(EnumResource))> [CommonOptionalField] = 16
        <LocalizedDescription("EPlexDoor", GetType(EnumResource))> [EPlexDoor] = 17
    End Enum

    ' ----------------------------------------------------------------
    ' Enum : ReportFormat
    '
    ' Use : Type of report to create
    ' ----------------------------------------------------------------
    Public Enum ReportFormat
        ''' <summary>
        ''' These members carry no description attribute, so ToString returns the lower-case names
        ''' exactly as written.
        ''' </summary>
        pdf = 0
        csv = 1
        transactions = 2
    End Enum

    ' ----------------------------------------------------------------
    ' Enum : ResetAntiPassback
    '
    ' Use : Time on which all the cards are reset from Anti-PassBack
    ' ----------------------------------------------------------------
    Public Enum ResetAntiPassback
        ''' <summary>
        ''' NotSet is -1, so the default 0 of an unset field reads as AM12 rather than NotSet. The
        ''' values 0 to 6 equal the hour after midnight, for example AM3 is 3.
        ''' </summary>
        <LocalizedDescription("NotSet", GetType(EnumResource))> [NotSet] = -1
        <LocalizedDescription("AM12", GetType(EnumResource))> [AM12] = 0
        <LocalizedDescription("AM1", GetType(EnumResource))> [AM1] = 1
        <LocalizedDescription("AM2", GetType(EnumResource))> [AM2] = 2
        <LocalizedDescription("AM3", GetType(EnumResource))> [AM3] = 3
        <LocalizedDescription("AM4", GetType(EnumResource))> [AM4] = 4
        <LocalizedDescription("AM5", GetType(EnumResource))> [AM5] = 5
        <LocalizedDescription("AM6", GetType(EnumResource))> [AM6] = 6
    End Enum

    ''' <summary>
    ''' The keys differ from the names: DriversLicense uses ScanDL, BusinessCard uses ScanBC and
    ''' ImageOnly uses ScanImage. DriversLicense is 0, so it is the default.
    ''' </summary>
    Public Enum ScanType
        <LocalizedDescription("ScanDL", GetType(EnumResource))> [DriversLicense] = 0
        <LocalizedDescription("ScanBC", GetType(EnumResource))> [BusinessCard] = 1
        <LocalizedDescription("ScanImage", GetType(EnumResource))> [ImageOnly] = 2
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so 0, the default of an unset field, has no member and ToString gives
    ''' "0".
    ''' </summary>
    Public Enum ScheduleType
        <LocalizedDescription("DatabaseBackup", GetType(EnumResource))> [DatabaseBackup] = 1
        <LocalizedDescription("TransactionReport", GetType(EnumResource))> [TransactionReport] = 2
    End Enum

    ''' <summary>
    ''' This enum has the same name as System.Data.SqlDbType; inside Valvivio.Enums the bare name
    ''' means this one, so code that needs the framework type must qualify it. Date, Char, Decimal
    ''' and Variant are bracketed because they are Visual Basic keywords. No member takes 24, 26, 27
    ''' or 28, so casting those numbers gives unnamed values.
    ''' </summary>
    Public Enum SqlDbType
        ''' <summary>
        ''' Members are listed alphabetically, not by number, and none carries a description
        ''' attribute. For every member except Table, the number matches the member of the same name
        ''' in System.Data.SqlDbType, so converting through the integer keeps the kind.
        ''' </summary>
        [BigInt] = 0
        [Binary] = 1
        [Bit] = 2
        [Char] = 3
        [Date] = 31
        [DateTime] = 4
        [DateTime2] = 33
        [DateTimeOffset] = 34
        [Decimal] = 5
        [Float] = 6
        [Image] = 7
        [Int] = 8
        [Money] = 9
        [NChar] = 10
        [NText] = 11
        [NVarChar] = 12
        [Real] = 13
        [SmallDateTime] = 15
        [SmallInt] = 16
        [SmallMoney] = 17
        [Structured] = 30
        ''' <summary>
        ''' Table, at 35, is the highest value here, so a range check that stops at 34 leaves it
        ''' out.
        ''' </summary>
        [Table] = 35
        [Text] = 18
        [Time] = 32
        [Timestamp] = 19
        [TinyInt] = 20
        [Udt] = 29
        [UniqueIdentifier] = 14
        [VarBinary] = 21
        [VarChar] = 22
        [Variant] = 23
        [Xml] = 25
    End Enum

    ''' <summary>
    ''' The kind of a column of the people export; the optional field columns keep the ID of
    ''' their field.
    ''' </summary>
    Public Enum HeaderType
        ''' <summary>
        ''' Only 2 and 3 have names, so 0, 1 and the default of an unset field have no member.
        ''' </summary>
        CommonOptionalFields = 2
        SiteOptionalFields = 3
    End Enum
End Namespace
