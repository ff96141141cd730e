Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    ''' <summary>
    ''' Saves a ReaderDiag pane's site, panel and format choices as XML attributes; any that are
    ''' missing come back as Nothing when the layout is read.
    ''' </summary>
    Public Class ReaderDiagPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedPanel As String
        <XmlAttribute()> _
        Public Property SelectedFormat As String
    End Class
End Namespace
