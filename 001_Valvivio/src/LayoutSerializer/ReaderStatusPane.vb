Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    ''' <summary>
    ''' Reader status pane layout entry that writes the selected site, the selected panel and a
    ''' text-mode flag as XML attributes of the pane element.
    ''' </summary>
    Public Class ReaderStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedPanel As String
        <XmlAttribute()> _
        Public Property TextMode As Boolean
    End Class
End Namespace
