''' <summary>
''' Bundles a holiday number, that holiday's appointments and the site's time-zone settings for
''' display. The appointment list is built with the same number. HolidayViewModelDate derives a date
''' in the current week whose weekday matches the number.
''' </summary>
Class HolidayAppointmentViewModel

    Private _Appointments As TimeZoneAppointmentsList

    Public Property Appointments As TimeZoneAppointmentsList
        Get
            Return _Appointments
        End Get
        Set(value As TimeZoneAppointmentsList)
            _Appointments = value
        End Set
    End Property

    Public Property HolidayNumber As Integer

    Public Property TimeZoneSettingsBySite As TimeZoneSettingsBySite

    Public ReadOnly Property HolidayDayOfWeek As DayOfWeek
        Get
            Return HolidayViewModelDate.DayOfWeek
        End Get
    End Property

    Public ReadOnly Property HolidayViewModelDate() As Date
        Get
            Dim d As Date = Now
            ' Numbers follow DayOfWeek, with Sunday as 0. If Now is a Wednesday (3) and
            ' HolidayNumber is 5, this adds 2 days and gives this week's Friday at the current
            ' time.
            If d.DayOfWeek <> HolidayNumber Then
                d = d.AddDays(HolidayNumber - Now.DayOfWeek)
            End If
            Return d

        End Get
    End Property

    Public Sub New(ByVal number As Integer, holidayAppointments As Collections.ObjectModel.ObservableCollection(Of TimeZoneAppointment), tzSettings As TimeZoneSettingsBySite)
        HolidayNumber = number
        Appointments = New TimeZoneAppointmentsList(number, holidayAppointments)
        Me.TimeZoneSettingsBySite = tzSettings
    End Sub

End Class
