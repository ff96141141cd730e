' Event arguments that carry a list of changed GUIDs to handlers.
Namespace DAL
Friend Class SiteChangedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal ids As List(Of Guid))
        ChangedIDs = ids
    End Sub

#Region " Properties "

    Public Property ChangedIDs() As List(Of Guid)

#End Region

End Class
End Namespace
