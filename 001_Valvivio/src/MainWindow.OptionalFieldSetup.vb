' Creates the optional field editor on first read, stores it in _commonOptionalFieldSetup, and
' returns that stored instance afterwards.
Partial Public Class MainWindow


#Region " Optional Field Editor"
    Private ReadOnly Property optionalFieldSetup As OptionalFieldSetup
        Get
            If _commonOptionalFieldSetup Is Nothing Then
                _commonOptionalFieldSetup = New OptionalFieldSetup
            End If
            Return _commonOptionalFieldSetup
        End Get
    End Property
#End Region

End Class
