Imports System.Xml.Serialization
Imports System.Windows

Namespace LayoutSerializer
    ''' <summary>
    ''' Keeps the visit status pane's two filters, today's visits only and pending visits only, as
    ''' Boolean XML attributes; absent ones load as False.
    ''' </summary>
    Public Class VisitStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property TodaysVisitsOnly As Boolean
        <XmlAttribute()> _
        Public Property PendingVisitsOnly As Boolean

    End Class
End Namespace
