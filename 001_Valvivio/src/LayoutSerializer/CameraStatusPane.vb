' Stores a camera status pane's selected site and video device as XML attributes when a layout is
' saved.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class CameraStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite As String
        <XmlAttribute()> _
        Public Property SelectedVideoDevice As String

    End Class


End Namespace
