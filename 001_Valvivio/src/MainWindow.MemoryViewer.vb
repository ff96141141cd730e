' Creates the MemView instance on first read and keeps it for later reads. The field is
' WithEvents.
Partial Public Class MainWindow

    Private WithEvents _memoryViewer As MemView

    Private ReadOnly Property MemoryViewer As MemView
        Get
            If _memoryViewer Is Nothing Then
                _memoryViewer = New MemView
            End If
            Return _memoryViewer
        End Get
    End Property
End Class
