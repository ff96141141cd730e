' Lists the card template orientations, pairing each member with a resource key in EnumResource
' for its display text. There are only five distinct values, 0 to 4. The members after
' CR79Portrait are second names that share those values and the same resource keys.
Namespace Enums
    Public Enum CardTemplateOrientation
        <LocalizedDescription("Custom", GetType(My.Resources.EnumResource))>
        Custom = 0
        <LocalizedDescription("CR80Landscape", GetType(My.Resources.EnumResource))>
        CR80Landscape = 1
        <LocalizedDescription("CR79Landscape", GetType(My.Resources.EnumResource))>
        CR79Landscape = 2
        <LocalizedDescription("CR80Portrait", GetType(My.Resources.EnumResource))>
        CR80Portrait = 3
        ''' <summary>
        ''' Because names share values, ToString or Enum.GetName on a value such as 3 may return
        ''' either CR80Portrait or PortraitCr, so compare values rather than names.
        ''' </summary>
        <LocalizedDescription("CR79Portrait", GetType(My.Resources.EnumResource))>
        CR79Portrait = 4
        ''' <summary>
        ''' The client's names: Cr is CR80 (3.375 x 2.125 in), Hid is CR79 (3.303 x 2.051 in),
        ''' Other is Custom.
        ''' </summary>
        <LocalizedDescription("CR80Landscape", GetType(My.Resources.EnumResource))>
        LandscapeCr = CR80Landscape
        <LocalizedDescription("CR80Portrait", GetType(My.Resources.EnumResource))>
        PortraitCr = CR80Portrait
        <LocalizedDescription("CR79Landscape", GetType(My.Resources.EnumResource))>
        LandscapeStandardHid = CR79Landscape
        <LocalizedDescription("CR79Portrait", GetType(My.Resources.EnumResource))>
        PortraitHid = CR79Portrait
        <LocalizedDescription("Custom", GetType(My.Resources.EnumResource))>
        Other = Custom
    End Enum
End Namespace
