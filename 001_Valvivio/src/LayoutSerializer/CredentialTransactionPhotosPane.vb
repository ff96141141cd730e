' Holds the site, time zone and panel chosen in a credential transaction photos pane;
' XmlSerializer writes each one as an attribute of the pane element.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class CredentialTransactionPhotosPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedTimeZone As String
        <XmlAttribute()> _
        Public Property SelectedPanel As String

    End Class
End Namespace
