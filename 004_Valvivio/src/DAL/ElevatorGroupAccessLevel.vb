Namespace DAL
    ''' <summary>
    ''' Data access for the elevator access levels: the time zone of each group at each floor.
    ''' </summary>
    Friend Class ElevatorGroupAccessLevel

        Friend Shared ReadOnly Data As New GroupAccessLevelTable("ElevatorGroupAccessLevel", "Floor_ID")

        Public Shared Function Create() As DataRow
            Return Data.Create()
        End Function

    End Class
End Namespace
