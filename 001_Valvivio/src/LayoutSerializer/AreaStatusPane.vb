' Saved layout settings for an area status pane: the chosen site and panel plus a text-mode flag,
' each written as an XML attribute.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class AreaStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedPanel As String
        <XmlAttribute()> _
        Public Property TextMode As Boolean
    End Class

End Namespace
