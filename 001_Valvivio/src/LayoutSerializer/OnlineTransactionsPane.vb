' Saves an online transactions pane's filters (site, time zone and panel), its photo toggle and
' eight per-column index values, all as XML attributes of the pane element.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class OnlineTransactionsPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedTimeZone As String
        <XmlAttribute()> _
        Public Property SelectedPanel As String
        <XmlAttribute()> _
        Public Property ShowPhoto As Boolean
        ''' <summary>
        ''' One integer per named column; a layout missing one of these attributes loads it as 0, so
        ''' several columns can end up with the same value.
        ''' </summary>
        <XmlAttribute()> _
        Public Property PhotoDisplayIndex As Integer
        <XmlAttribute()> _
        Public Property DeviceDisplayIndex As Integer
        <XmlAttribute()> _
        Public Property PersonDisplayIndex As Integer
        <XmlAttribute()> _
        Public Property CredentialDisplayIndex As Integer
        <XmlAttribute()> _
        Public Property TypeDisplayIndex As Integer
        <XmlAttribute()> _
        Public Property DateDisplayIndex As Integer
        <XmlAttribute()> _
        Public Property PanelDisplayIndex As Integer
        <XmlAttribute()> _
        Public Property SiteDisplayIndex As Integer
    End Class
End Namespace
