' Partial class whose constructor only runs the generated component initialization.
Partial Public Class PersonOptionalFields
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
