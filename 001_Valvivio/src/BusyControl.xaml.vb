''' <summary>
''' Markup-only control with no logic beyond designer initialization.
''' </summary>
Public Class BusyControl

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
