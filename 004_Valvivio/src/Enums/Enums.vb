' Defines the status codes, schedule event codes and report filter categories used for
' transactions. Each member carries a LocalizedDescription attribute whose key is looked up in the
' EnumResource resources for its display text, so the shown label depends on that key and not on
' the member name.
Imports GenericToolBox

Namespace Enums
#Region "Transaction Status"
''' <summary>
''' Complete and Completed share value 2, and Hold and OnHold share value 1, so parsing either name
''' gives the same value, while calling ToString on 1 or 2 may return either name; compare by value,
''' not by name text.
''' </summary>
Public Enum TransactionStatus
    ''' <summary>
    ''' New is a Visual Basic keyword, so the member is bracketed; its resource key is New1 rather
    ''' than the member name.
    ''' </summary>
    <LocalizedDescription("New1", GetType(My.Resources.EnumResource))> [New] = 0
    <LocalizedDescription("Hold", GetType(My.Resources.EnumResource))> Hold = 1
    <LocalizedDescription("Completed", GetType(My.Resources.EnumResource))> Completed = 2
    <LocalizedDescription("RecordOnly", GetType(My.Resources.EnumResource))> RecordOnly = 3
    ''' <summary>
    ''' Complete and OnHold are the names the client uses for Completed and Hold, with the same
    ''' values. Errors is the state of an event whose stored status letter is none of N, H, C, R.
    ''' </summary>
    <LocalizedDescription("Completed", GetType(My.Resources.EnumResource))> Complete = 2
    <LocalizedDescription("Hold", GetType(My.Resources.EnumResource))> OnHold = 1
    <LocalizedDescription("Errors", GetType(My.Resources.EnumResource))> Errors = 4
End Enum
#End Region

#Region "Schedule Transaction"
''' <summary>
''' The values are not contiguous (31 to 33, 43, 48 to 49, 70 to 72), so loop with Enum.GetValues
''' rather than over a numeric range.
''' </summary>
Public Enum TimeZoneTransactions
    <LocalizedDescription("TimeZoneOn", GetType(My.Resources.EnumResource))> TimeZoneOn = 31
    <LocalizedDescription("TimeZoneOff", GetType(My.Resources.EnumResource))> TimeZoneOff = 32
    <LocalizedDescription("TimeZoneOnFPI", GetType(My.Resources.EnumResource))> TimeZoneOnFPI = 33
    <LocalizedDescription("TimeZoneWaitingForFPI", GetType(My.Resources.EnumResource))> TimeZoneWaitingforFPI = 43
    <LocalizedDescription("TimeZoneOnManual", GetType(My.Resources.EnumResource))> TimeZoneOnManual = 48
    <LocalizedDescription("TimeZoneOffManual", GetType(My.Resources.EnumResource))> TimeZoneOffManual = 49
    <LocalizedDescription("HolidayActivated", GetType(My.Resources.EnumResource))> HolidayActivated = 70
    <LocalizedDescription("HolidayDeactivated", GetType(My.Resources.EnumResource))> HolidayDeactivated = 71
    <LocalizedDescription("TimeZoneTriggeredByAuxiliaryInput", GetType(My.Resources.EnumResource))> TimeZoneTriggeredByAuxiliaryInput = 72
End Enum
#End Region

#Region "Transaction Report Quick Filter"
Public Enum TransactionReportQuickAction
    <LocalizedDescription("QuickAction", GetType(My.Resources.EnumResource))> QuickAction = 0
    <LocalizedDescription("AccessGranted", GetType(My.Resources.EnumResource))> AccessGranted = 1
    <LocalizedDescription("AccessDenied", GetType(My.Resources.EnumResource))> AccessDenied = 2
    <LocalizedDescription("Communications", GetType(My.Resources.EnumResource))> Communications = 3
    <LocalizedDescription("Intrusion", GetType(My.Resources.EnumResource))> Intrusion = 4
    <LocalizedDescription("Holidays", GetType(My.Resources.EnumResource))> Holidays = 5
    ''' <summary>
    ''' Schedules takes its text from the TimeZone resource key, so renaming the member leaves its
    ''' label unchanged.
    ''' </summary>
    <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> Schedules = 6
End Enum
#End Region
End Namespace
