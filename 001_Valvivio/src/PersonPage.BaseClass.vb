Imports System.Dynamic
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls.Charting
Imports Aurora.Management.Services
Imports Aurora.Custom
Imports Aurora.Common.Data
Imports Aurora.Intrusion.Data
Imports Aurora.Intrusion
Imports Telerik.Windows.Controls.ScheduleView
Imports Aurora.Common
Imports Aurora.Visitors.Data
Imports System.Windows.Input
Imports Valvivio.My.Resources

Partial Public Class PersonPage
    Inherits Page

End Class
