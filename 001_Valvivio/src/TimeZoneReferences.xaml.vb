''' <summary>
''' Code-behind for the XAML view; x:Class must match this namespace and name.
''' </summary>
Public Class TimeZoneReferences

End Class
