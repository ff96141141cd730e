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
        ''' <summary>
        ''' The client's names of the three layers: the card layout is the global one, the reader
        ''' (site) layout carries site fields and credential dates, the visitor layout the visit.
        ''' </summary>
        <LocalizedDescription("Global", GetType(My.Resources.EnumResource))>
        CardLayout = [Global]
        <LocalizedDescription("Site", GetType(My.Resources.EnumResource))>
        ReaderLayout = Site
        <LocalizedDescription("Visit", GetType(My.Resources.EnumResource))>
        VisitorCardLayout = Visit
    End Enum
End Namespace
