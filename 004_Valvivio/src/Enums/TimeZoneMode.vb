' Numbers the three time zone modes from 0 to 2, each with a description key equal to its name.
' CardOrKeypad takes 0, so an unset value reads as it.
Imports Valvivio.My.Resources

Namespace Enums

    ' ----------------------------------------------------------------
    ' Enum : TimeZoneMode
    '
    ' Use : Time zone modes enum
    ' ----------------------------------------------------------------
  Public Enum TimeZoneMode
    <LocalizedDescription("CardOrKeypad", GetType(EnumResource))> [CardOrKeypad] = 0
    <LocalizedDescription("CardOnly", GetType(EnumResource))> [CardOnly] = 1
    <LocalizedDescription("CardAndKeypad", GetType(EnumResource))> [CardAndKeypad] = 2
  End Enum

End Namespace
