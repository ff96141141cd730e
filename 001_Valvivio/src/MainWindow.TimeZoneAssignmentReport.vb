' Creates the time zone assignment report on first read of timeZoneAssignmentReport and returns
' that cached report afterwards.
Partial Public Class MainWindow


#Region "Visitor Timezone Management Reports"
    Private ReadOnly Property timeZoneAssignmentReport As TimeZoneAssignmentReport
        Get
            If _timeZoneAssignmentReport Is Nothing Then
                _timeZoneAssignmentReport = New TimeZoneAssignmentReport
            End If
            Return _timeZoneAssignmentReport
        End Get
    End Property
#End Region

End Class
