''' <summary>
''' An observable list of time-zone appointments filled from a given collection and optionally
''' tagged with a holiday number, which is -1 when none is given.
''' </summary>
Class TimeZoneAppointmentsList
    Inherits ObjectModel.ObservableCollection(Of TimeZoneAppointment)

    Private _holidayNumber As Integer = -1

    Public ReadOnly Property HolidayNumber As Integer
        Get
            Return _holidayNumber
        End Get
    End Property


    Public Sub New()

    End Sub

    Public Sub New(ByVal holidayAppointments As System.Collections.ObjectModel.ObservableCollection(Of TimeZoneAppointment))
        MyBase.New(holidayAppointments)
    End Sub

    Public Sub New(number As Integer, ByVal holidayAppointments As System.Collections.ObjectModel.ObservableCollection(Of TimeZoneAppointment))
        ' The base constructor copies the items, so later changes to the source collection do not
        ' appear here.
        MyBase.New(holidayAppointments)
        _holidayNumber = number
    End Sub

End Class
