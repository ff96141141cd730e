' Lazily creates the holiday reports page and the master holiday setup page. Each one is
' constructed on first read and reused after that.
Partial Public Class MainWindow

#Region "Holiday Reports"
    Private ReadOnly Property holidayReports As HolidayReports
        Get
            If _holidayReports Is Nothing Then
                _holidayReports = New HolidayReports
            End If
            Return _holidayReports
        End Get
    End Property
#End Region

#Region "Master Holiday Setup"
    ''' <summary>
    ''' Master holiday setup is cached separately from holidayReports, and neither property creates
    ''' the other.
    ''' </summary>
    Private ReadOnly Property masterHolidaySetup As MasterHolidaySetup
        Get
            If _masterHolidaySetup Is Nothing Then
                _masterHolidaySetup = New MasterHolidaySetup
            End If
            Return _masterHolidaySetup
        End Get
    End Property
#End Region

End Class
