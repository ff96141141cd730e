''' <summary>
''' Columns, colour rules and data bindings are defined in InitializeComponent.
''' </summary>
Public Class SiteInputSchedules
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
