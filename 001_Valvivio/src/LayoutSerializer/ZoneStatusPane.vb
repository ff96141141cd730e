Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    ''' <summary>
    ''' Zone status pane layout entry that persists the selected site and panel and a text-mode flag
    ''' as XML attributes.
    ''' </summary>
    Public Class ZoneStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedPanel As String
        <XmlAttribute()> _
        Public Property TextMode As Boolean
    End Class
End Namespace
