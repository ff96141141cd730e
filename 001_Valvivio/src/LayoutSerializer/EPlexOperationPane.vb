' Records which gateway and EPlex door an EPlex operation pane had selected, stored as XML
' attributes.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class EPlexOperationPane
        Inherits Pane
        <XmlAttribute()> _
        Public Property SelectedGateway As String
        <XmlAttribute()> _
        Public Property SelectedEPlexDoor As String

    End Class

End Namespace
