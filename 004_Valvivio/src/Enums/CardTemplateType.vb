Namespace Enums
    ''' <summary>
    ''' Global is a Visual Basic keyword, so it needs brackets. It is also 0, the default.
    ''' </summary>
    Public Enum CardTemplateType
        <LocalizedDescription("Global", GetType(My.Resources.EnumResource))>
        [Global] = 0
        <LocalizedDescription("Site", GetType(My.Resources.EnumResource))>
        Site = 1
        <LocalizedDescription("Visit", GetType(My.Resources.EnumResource))>
        Visit = 2
    End Enum
End Namespace
