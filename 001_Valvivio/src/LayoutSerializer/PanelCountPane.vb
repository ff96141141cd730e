' Keeps the site and panel that a panel count pane was showing, as XML attributes.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class PanelCountPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedPanel As String

    End Class
End Namespace
