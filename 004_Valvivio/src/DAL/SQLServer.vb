' Plain holder of three public server-describing strings, with no behavior.
Namespace DAL
Public Class SQLServer
    Public ServerName As String
    Public ServerInstance As String
    Public EPlexServer As String

End Class
End Namespace
