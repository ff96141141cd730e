Namespace Enums

    ''' <summary>
    ''' The RequestedAction of a panel package, by what it carries. HolidayData is the command
    ''' Comms.CreateHolidayPackage sends.
    ''' </summary>
    Public Enum CommandCode
        HolidayData = 22
    End Enum

    ''' <summary>
    ''' The panel memory location a package is written to, passed as the package's MemoryLocation
    ''' text. Holidays is where Comms.CreateHolidayPackage writes the holiday table.
    ''' </summary>
    Public Enum CommandSuffix
        Holidays = 7936
    End Enum

End Namespace
