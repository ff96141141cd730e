' ECU sub-types, where NotUsed is 0 and None is a second name for it. DOP and COP take their
' captions from resource keys that differ from their member names.
Namespace Enums
    Public Enum ECUSubType
        <LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))>
        NotUsed = 0
        <LocalizedDescription("KONEDOP", GetType(My.Resources.EnumResource))>
        DOP = 1
        <LocalizedDescription("KONECOP", GetType(My.Resources.EnumResource))>
        COP = 2
        ''' <summary>
        ''' The client's name of NotUsed.
        ''' </summary>
        <LocalizedDescription("NotUsed", GetType(My.Resources.EnumResource))>
        None = NotUsed
    End Enum
End Namespace
