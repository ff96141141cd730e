''' <summary>
''' The visits of the people the user works with, loaded on first use.
''' </summary>
Partial Public Class ValvivioPrincipal

    Private _visits As VisitList

    Public ReadOnly Property Visits As VisitList
        Get
            If _visits Is Nothing Then _visits = New VisitList(Me)
            Return _visits
        End Get
    End Property

End Class
