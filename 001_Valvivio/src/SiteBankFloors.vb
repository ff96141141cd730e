' Partial class whose constructor calls InitializeComponent whenever an instance is created.
Partial Public Class SiteBankFloors
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
