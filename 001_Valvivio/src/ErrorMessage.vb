''' <summary>
''' A dialog that shows one message; its window's Close command dismisses it.
''' </summary>
Friend Class ErrorMessage
    Inherits DialogViewModel

    Private ReadOnly _message As String

    Public Sub New(ByVal message As String)
        _message = message
    End Sub

    Public ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property

End Class
