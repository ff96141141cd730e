' Gateway status pane layout entry; it adds no settings beyond what Pane carries.
Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    Public Class GatewayStatusPane
        Inherits Pane

    End Class
End Namespace
