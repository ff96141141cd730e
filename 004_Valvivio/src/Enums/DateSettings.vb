' Three date-filter modes, numbered 0, 1 and 2 by declaration order, with no display keys.
Namespace Enums
    Public Enum DateSettings
        DateRange
        LastNumberOfDays
        OneDay
    End Enum
End Namespace
