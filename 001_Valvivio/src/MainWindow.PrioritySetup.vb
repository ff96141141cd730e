' Creates the priority setup page on first read and returns that cached page afterwards.
Partial Public Class MainWindow
#Region " Priority Editors"
    Private ReadOnly Property prioritySetup As PrioritySetup
        Get
            If _prioritySetup Is Nothing Then
                _prioritySetup = New PrioritySetup
            End If
            Return _prioritySetup
        End Get
    End Property
#End Region

End Class
