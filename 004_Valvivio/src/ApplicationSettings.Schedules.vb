''' <summary>
''' The shared lists of the scheduling part: the master holiday library.
''' </summary>
Partial Public Class ApplicationSettings

    Private Shared _masterHolidays As MasterHolidayList
    Private Shared ReadOnly _schedulesLock As New Object

    ''' <summary>
    ''' The master holidays every site may take up.
    ''' </summary>
    Public Shared ReadOnly Property MasterHolidays As MasterHolidayList
        Get
            SyncLock _schedulesLock
                If _masterHolidays Is Nothing Then _masterHolidays = New MasterHolidayList
            End SyncLock
            Return _masterHolidays
        End Get
    End Property

End Class
