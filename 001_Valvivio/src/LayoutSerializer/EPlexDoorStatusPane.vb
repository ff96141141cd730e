' Layout entry for an EPlex door status pane: the site, the door group and a text-mode flag, each
' saved as an XML attribute.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class EPlexDoorStatusPane
        Inherits Pane
        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedDoorGroup As String
        <XmlAttribute()> _
        Public Property TextMode As Boolean

    End Class

End Namespace
