' Layout record for an auxiliary output status pane, serialized as XML attributes: selected site,
' selected panel and a text-mode flag.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class AuxiliaryOutputStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedPanel As String
        <XmlAttribute()> _
        Public Property TextMode As Boolean
    End Class
End Namespace
