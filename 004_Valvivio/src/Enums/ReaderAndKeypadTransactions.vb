Imports Valvivio.My.Resources

Namespace Enums

    ' *****************************************************************
    ' Enum : Transactions
    '
    ' Use : Defines all Valvivio transactions
    '       Use this to know preloaded transaction codes
    '       refer to documentation regarding these values
    ' *****************************************************************
    Public Enum ReaderAndKeypadTransactions

        ' Reader or Reader and Keypad-generated Messages
        '
        ' 37:Access Denied - PIN not in ACU
        ' 38:Access Denied - Reader operating in a combination mode and the PIN combination must be entered in lieu of normal card presentation.
        ' 39:Access Denied - Invalid Card or Keypad code
        ' 40:Invalid Card Keypad code combination
        ' 41:Temporary card activation
        ' 42:Temporary card de-activation
        ' - Pres3 triggered by card (Ex Card Lockout Transactions)  
        ' 76:Reader Supervision Input Failure
        ' 77:Reader supervisory input tamper alarm
        ' 78:Reader Tamper Alarm Restored at 1-10
        ' 163:Reader Tamper Alarm Restored via Reader Power up
        ' 166:Low Battery Critical
        ' 167:Battery OK
        ' Tamper IO transaction must be displayed in the first Panel sessional log.
        ' Common Readers
        ' - AccessDeniedPINNotInACU
        ' - AccessDeniedPINCardOnlyMode
        ' - InvalidCardKeypadCode
        ' - CardandPINDoNotMatch
        ' - TempCardActivated
        ' - TempCardDeactivated
        ' - Present3TriggeredByCard (Ex Card Lockout Transactions)
        ' - ReaderCommunicationFailure
        ' - ReaderTamperAlarm
        ' - ReaderRestored
        ' - ReaderTamperCleared
        ' - BatteryLowCritical 
        ' - BatteryOK

        <LocalizedDescription("AccessDeniedPINNotInACU", GetType(EnumResource))> [AccessDeniedPINNotInACU] = 37
        ''' <summary>
        ''' Values are the transaction codes listed above and must keep those numbers. Codes 37 to
        ''' 42 are contiguous.
        ''' </summary>
        <LocalizedDescription("AccessDeniedPINCardOnlyMode", GetType(EnumResource))> [AccessDeniedPINCardOnlyMode] = 38
        <LocalizedDescription("InvalidCardKeypadCode", GetType(EnumResource))> [InvalidCardKeypadCode] = 39
        <LocalizedDescription("CardandPINDoNotMatch", GetType(EnumResource))> [CardandPINDoNotMatch] = 40
        <LocalizedDescription("TempCardActivated", GetType(EnumResource))> [TempCardActivated] = 41
        <LocalizedDescription("TempCardDeactivated", GetType(EnumResource))> [TempCardDeactivated] = 42
        ''' <summary>
        ''' Present3TriggeredByCard is 60, not 43, and no member here takes 43 to 59.
        ''' </summary>
        <LocalizedDescription("Present3TriggeredByCard", GetType(EnumResource))> [Present3TriggeredByCard] = 60

        ''' <summary>
        ''' Codes 76 to 78 are contiguous, and the next member jumps to 163. The gap between them
        ''' holds no member.
        ''' </summary>
        <LocalizedDescription("ReaderCommunicationFailure", GetType(EnumResource))> [ReaderCommunicationFailure] = 76
        <LocalizedDescription("ReaderTamperAlarm", GetType(EnumResource))> [ReaderTamperAlarm] = 77
        <LocalizedDescription("ReaderRestored", GetType(EnumResource))> [ReaderRestored] = 78
        <LocalizedDescription("ReaderTamperCleared", GetType(EnumResource))> [ReaderTamperCleared] = 163
        <LocalizedDescription("BatteryLowCritical ", GetType(EnumResource))> [BatteryLowCritical] = 166
        <LocalizedDescription("BatteryOK", GetType(EnumResource))> [BatteryOK] = 167

    End Enum

End Namespace
