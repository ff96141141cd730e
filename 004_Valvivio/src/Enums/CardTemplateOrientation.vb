Namespace Enums
    ''' <summary>
    ''' Custom is 0, the value an unset field holds. The other four pair each card size with
    ''' landscape or portrait.
    ''' </summary>
    Public Enum CardTemplateOrientation
        <LocalizedDescription("Custom", GetType(My.Resources.EnumResource))>
        Custom = 0
        <LocalizedDescription("CR80Landscape", GetType(My.Resources.EnumResource))>
        CR80Landscape = 1
        <LocalizedDescription("CR79Landscape", GetType(My.Resources.EnumResource))>
        CR79Landscape = 2
        <LocalizedDescription("CR80Portrait", GetType(My.Resources.EnumResource))>
        CR80Portrait = 3
        <LocalizedDescription("CR79Portrait", GetType(My.Resources.EnumResource))>
        CR79Portrait = 4
    End Enum
End Namespace
