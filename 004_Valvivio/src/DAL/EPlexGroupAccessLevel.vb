Namespace DAL
    ''' <summary>
    ''' Data access for the E-Plex access levels: the time zone of each group at each E-Plex door.
    ''' </summary>
    Friend Class EPlexGroupAccessLevel

        Friend Shared ReadOnly Data As New GroupAccessLevelTable("EPlexGroupAccessLevel", "EPlexDoor_ID")

        Public Shared Function Create() As DataRow
            Return Data.Create()
        End Function

    End Class
End Namespace
