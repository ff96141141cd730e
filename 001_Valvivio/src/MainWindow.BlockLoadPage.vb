' Creates the block load page on first read and reuses it afterwards. Because the field is
' WithEvents, Handles clauses can bind to its events.
Partial Public Class MainWindow
#Region "Block Load"
    Private WithEvents _blockLoadPage As BlockLoadPage
    Private ReadOnly Property blockLoadPage As BlockLoadPage
        Get
            If _blockLoadPage Is Nothing Then
                _blockLoadPage = New BlockLoadPage
            End If
            Return _blockLoadPage
        End Get
    End Property
#End Region
End Class
