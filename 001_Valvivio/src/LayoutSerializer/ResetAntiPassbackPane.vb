Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    ''' <summary>
    ''' Layout entry for the reset anti-passback pane; it keeps only the selected site.
    ''' </summary>
    Public Class ResetAntiPassbackPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String

    End Class

End Namespace
