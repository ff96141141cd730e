' Layout settings for an IOCB output status pane: the site, panel and text-mode flag are kept as
' XML attributes, so an older layout without them still loads.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class IOCBOutputStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedPanel As String
        <XmlAttribute()> _
        Public Property TextMode As Boolean

    End Class
End Namespace
