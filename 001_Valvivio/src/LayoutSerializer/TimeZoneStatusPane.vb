Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    ''' <summary>
    ''' Stores a time zone status pane's selected site and panel as XML attributes.
    ''' </summary>
    Public Class TimeZoneStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedPanel As String

    End Class
End Namespace
