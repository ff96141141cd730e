' Panel status pane layout entry, storing only the selected site as an attribute.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class PanelStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String

    End Class
End Namespace
