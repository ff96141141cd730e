Namespace DAL.DALExceptions
''' <summary>
''' Writing the program files for an E-Plex lock failed; the message says why.
''' </summary>
Public Class ValvivioEPlexProgramException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
End Namespace
