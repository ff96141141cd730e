Partial Public Class HolidaySummary
    'This is the basic Holiday Summary. This just looks at holidays that have been setup in the system

    Sub New()
        InitializeComponent()
    End Sub

End Class
