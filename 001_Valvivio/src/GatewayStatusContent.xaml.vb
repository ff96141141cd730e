Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.ScheduleView
''' <summary>
''' Content view whose DataContext is set by GatewayStatusWidget.
''' </summary>
Public Class GatewayStatusContent
  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

  End Sub
End Class
