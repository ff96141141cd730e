''' <summary>
''' Two sources of options for editing holidays, each filled once in its constructor and exposed as
''' a list that can be replaced. HolidayViewModel offers the integers 1 to 3.
''' HolidayRecurrenceViewModel builds day-of-week and recurrence-mode entries from their enums,
''' twelve numbered months and five week positions. None of the setters raise change notices, so a
''' view sees a replaced list only when it reads the property again.
''' </summary>
Class HolidayViewModel
#Region "Private Properties"
    Private _HolidayTypeValues As List(Of Integer)
#End Region
#Region "Public Properties"
    Public Property HolidayTypeValues() As List(Of Integer)
        Get
            Return Me._HolidayTypeValues
        End Get
        Set(ByVal value As List(Of Integer))
            Me._HolidayTypeValues = value
        End Set
    End Property
#End Region
#Region "Constructor"
    Public Sub New()
        Me.HolidayTypeValues = New List(Of Integer)
        ' The loop is inclusive, giving exactly 1, 2 and 3 in that order.
        For i = 1 To 3
            Me.HolidayTypeValues.Add(i)
        Next
    End Sub
#End Region
End Class
Class HolidayRecurrenceViewModel
#Region "Private Properties"
    Private _DayOfWeekValues As List(Of EnumListItem)
    Private _MonthValues As List(Of NumberedListItem)
    Private _WeekValues As List(Of NumberedListItem)
    Private _HolidayRecurrenceModes As List(Of EnumListItem)
#End Region
#Region "Public Properties"
    Public Property DayOfWeekValues() As List(Of EnumListItem)
        Get
            Return Me._DayOfWeekValues
        End Get
        Set(ByVal value As List(Of EnumListItem))
            Me._DayOfWeekValues = value
        End Set
    End Property
    Public Property MonthValues() As List(Of NumberedListItem)
        Get
            Return Me._MonthValues
        End Get
        Set(ByVal value As List(Of NumberedListItem))
            Me._MonthValues = value
        End Set
    End Property
    Public Property WeekValues() As List(Of NumberedListItem)
        Get
            Return Me._WeekValues
        End Get
        Set(ByVal value As List(Of NumberedListItem))
            Me._WeekValues = value
        End Set
    End Property
    Public Property HolidayRecurrenceModes() As List(Of EnumListItem)
        Get
            Return Me._HolidayRecurrenceModes
        End Get
        Set(ByVal value As List(Of EnumListItem))
            Me._HolidayRecurrenceModes = value
        End Set
    End Property
#End Region
#Region "Constructor"
    Public Sub New()
        Me.DayOfWeekValues = New List(Of EnumListItem)
        Me.MonthValues = New List(Of NumberedListItem)
        Me.WeekValues = New List(Of NumberedListItem)
        Me.HolidayRecurrenceModes = New List(Of EnumListItem)
        ' Enum.GetValues returns the members in ascending value order, so the days run from Sunday
        ' to Saturday; the empty strings are passed to EnumListItem as they stand.
        For Each enumValue In [Enum].GetValues(GetType(DayOfWeek))
            Me.DayOfWeekValues.Add(New EnumListItem(enumValue, "", ""))
        Next
        For Each enumValue In [Enum].GetValues(GetType(Enums.HolidayRecurrenceMode))
            Me.HolidayRecurrenceModes.Add(New EnumListItem(enumValue, "", ""))
        Next
        Dim monthNames = New List(Of String)({"January", "February", "March", "April", "May", "June", "July", _
                                              "August", "September", "October", "November", "December"})
        ' Month numbers start at one: index 0, January, gets 1, and index 11, December, gets 12.
        For i = 0 To monthNames.Count - 1
            Me.MonthValues.Add(New NumberedListItem(i + 1, monthNames(i)))
        Next
        Me.WeekValues.Add(New NumberedListItem(1, "First"))
        Me.WeekValues.Add(New NumberedListItem(2, "Second"))
        Me.WeekValues.Add(New NumberedListItem(3, "Third"))
        Me.WeekValues.Add(New NumberedListItem(4, "Fourth"))
        ' The fifth position is labelled Last, not Fifth, and keeps the value 5.
        Me.WeekValues.Add(New NumberedListItem(5, "Last"))
    End Sub
#End Region
End Class
