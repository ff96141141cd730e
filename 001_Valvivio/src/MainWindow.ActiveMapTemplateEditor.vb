' Creates the active map template editor on first read of activeMapSetup and returns that same
' instance on every later read.
Partial Public Class MainWindow


#Region " Map Template Management"
    Private ReadOnly Property activeMapSetup As ActiveMapTemplateEditor
        Get
            If _activeMapSetup Is Nothing Then
                _activeMapSetup = New ActiveMapTemplateEditor
            End If
            Return _activeMapSetup
        End Get
    End Property

#End Region

End Class
