' Creates the visit report on first read of visitReport and returns it afterwards.
Partial Public Class MainWindow
#Region "Visitor Access Management Reports"
    Private ReadOnly Property visitReport As VisitReport
        Get
            If _visitReport Is Nothing Then
                _visitReport = New VisitReport
            End If
            Return _visitReport
        End Get
    End Property
#End Region

End Class
