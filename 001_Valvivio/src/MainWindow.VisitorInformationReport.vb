' Creates the visitor information report the first time visitorInformationReport is read, then
' returns that same report on later reads.
Partial Public Class MainWindow
#Region "Magazine Holder Management Reports"
#Region "Visitor Magazine Holder Management Reports"
    Private ReadOnly Property visitorInformationReport As VisitorInformationReport
        Get
            If _visitorInformationReport Is Nothing Then
                _visitorInformationReport = New VisitorInformationReport
            End If
            Return _visitorInformationReport
        End Get
    End Property

#End Region
#End Region
End Class
