' Creates the global card template editor on first read of globalCardTemplateSetup and hands back
' that single instance on later reads.
Partial Public Class MainWindow

#Region " Card Template Management"
    Private ReadOnly Property globalCardTemplateSetup As CardTemplateEditor
        Get
            If _globalCardTemplateSetup Is Nothing Then
                _globalCardTemplateSetup = New CardTemplateEditor
            End If
            Return _globalCardTemplateSetup
        End Get
    End Property

#End Region

End Class
