' Select-list item that also carries a device and a time zone, for a grid row.
Imports System.Web.Mvc

Public Class GroupAccessLevelGridItem
    Inherits SelectListItem

    Public Property Device As Valvivio.Device
    Public Property TimeZone As Valvivio.TimeZone

End Class
