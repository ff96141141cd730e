' Creates the people in/out report on first read and reuses it. Its WithEvents field allows
' Handles clauses on the report's events.
Partial Public Class MainWindow

#Region "In Out Reports"
    Private WithEvents _peopleInOutReport As PeopleInOutReport
    Private ReadOnly Property peopleInOutReport() As PeopleInOutReport
        Get
            If _peopleInOutReport Is Nothing Then
                _peopleInOutReport = New PeopleInOutReport
            End If
            Return _peopleInOutReport
        End Get
    End Property
#End Region


End Class
