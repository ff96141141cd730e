' Saves a floor status pane's selected site and bank, plus its text-mode flag, as XML attributes.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class FloorStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedBank As String
        <XmlAttribute()> _
        Public Property TextMode As Boolean
    End Class
End Namespace
