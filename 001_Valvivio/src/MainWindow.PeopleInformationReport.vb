' Creates the people information report the first time it is read, then returns that same report
' on every later read.
Partial Class MainWindow


#Region "Browse People"
    Private ReadOnly Property peopleInformationReport As PeopleInformationReport
        Get
            If _peopleInformationReport Is Nothing Then
                _peopleInformationReport = New PeopleInformationReport
            End If
            Return _peopleInformationReport
        End Get
    End Property
#End Region

End Class
