''' <summary>
''' The time of day text box with its time as a bindable SelectedTime, raising the routed
''' SelectedTimeChanged event whenever the entered time changes.
''' </summary>
Friend Class TimePicker2
    Inherits TimePicker

    Public Shared ReadOnly SelectedTimeProperty As DependencyProperty =
        DependencyProperty.Register("SelectedTime", GetType(TimeSpan), GetType(TimePicker2),
                                    New FrameworkPropertyMetadata(TimeSpan.Zero, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedTimeChanged))

    Public Shared ReadOnly SelectedTimeChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("SelectedTimeChanged", RoutingStrategy.Bubble, GetType(TimeSelectedChangedEventHandler), GetType(TimePicker2))

    Public Property SelectedTime As TimeSpan
        Get
            Return CType(GetValue(SelectedTimeProperty), TimeSpan)
        End Get
        Set(value As TimeSpan)
            SetValue(SelectedTimeProperty, value)
        End Set
    End Property

    Public Custom Event SelectedTimeChanged As TimeSelectedChangedEventHandler
        AddHandler(value As TimeSelectedChangedEventHandler)
            [AddHandler](SelectedTimeChangedEvent, value)
        End AddHandler
        RemoveHandler(value As TimeSelectedChangedEventHandler)
            [RemoveHandler](SelectedTimeChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As TimeSelectedChangedRoutedEventArgs)
            [RaiseEvent](e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Typing a time updates SelectedTime from the text.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
        MyBase.OnTextChanged(e)
        SelectedTime = Time
    End Sub

    Private Shared Sub OnSelectedTimeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim picker = CType(d, TimePicker2)
        Dim newTime = CType(e.NewValue, TimeSpan)
        ' A time set in code is shown; one typed is already there.
        If picker.Time <> newTime Then picker.Text = newTime.Hours.ToString.PadLeft(2, "0"c) & ":" & newTime.Minutes.ToString.PadLeft(2, "0"c)
        picker.RaiseEvent(New TimeSelectedChangedRoutedEventArgs(SelectedTimeChangedEvent, CType(e.OldValue, TimeSpan), newTime))
    End Sub

End Class
