Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Text box that holds a time of day as "HH:mm". Digit keys overwrite in place, Up/Down step a
''' field with wrap-around, and Paste and Cut are disabled.
''' </summary>
Class TimePicker
    Inherits TextBox

    ''' <summary>
    ''' Every assignment to Text in this class passes through ForceText, so Text always ends up in
    ''' the mask's "HH:mm" shape.
    ''' </summary>
    Shared Sub New()
        Dim fmeta As New FrameworkPropertyMetadata()
        fmeta.CoerceValueCallback = AddressOf ForceText
        TextProperty.OverrideMetadata(GetType(TimePicker), fmeta)
    End Sub

    ''' <summary>
    ''' Returning CanExecute = False leaves Paste and Cut disabled, so text can only change through
    ''' the key handlers below.
    ''' </summary>
    Sub New()
        'Disable editing of text
        CommandBindings.Add(New CommandBinding(ApplicationCommands.Paste, Nothing, AddressOf CancelCommand))
        CommandBindings.Add(New CommandBinding(ApplicationCommands.Cut, Nothing, AddressOf CancelCommand))

    End Sub

#Region " Properties"

    ''' <summary>
    ''' Returns TimeSpan.Zero when the text does not parse, because TryParse leaves result at its
    ''' default.
    ''' </summary>
    Public ReadOnly Property Time() As TimeSpan
        Get
            Dim result As TimeSpan
            TimeSpan.TryParse(TimeSpanString(Me.Text), result)
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh provider from the current Text on every read. Edits made to it stay invisible
    ''' until they are written back through RefreshText.
    ''' </summary>
    Public ReadOnly Property MaskProvider() As MaskedTextProvider
        Get
            Dim provider As MaskedTextProvider = Nothing

            If Me.Mask IsNot Nothing Then
                provider = New MaskedTextProvider(Me.Mask)
                provider.Set(Me.Text)
            End If

            Return provider
        End Get
    End Property

    ''' <summary>
    ''' Five characters, hours and minutes only. ForceText cuts any longer value to this length, so
    ''' seconds never survive.
    ''' </summary>
    Private ReadOnly Property Mask() As String
        Get
            Return "00:00"
        End Get
    End Property

#End Region

#Region " Methods"

    ''' <summary>
    ''' Coerces any candidate Text into "HH:mm". For example, "7:3" parses to "07:03:00", is cut to
    ''' "07:03", becomes "0703" and displays as "07:03".
    ''' </summary>
    Private Shared Function ForceText(ByVal sender As DependencyObject, ByVal value As Object) As Object
        Dim tp As New System.Globalization.CultureInfo("en-US")
        'Put values in correct format so can be set if user added values incorrectly
        Dim ct = DirectCast(sender, TimePicker)
        Dim d As DateTime
        ' Only values that parse as an en-US date or time are normalised to "HH:mm:ss" here.
        ' Anything else is split as given.
        If DateTime.TryParse(value.ToString, tp, DateTimeStyles.AdjustToUniversal, d) Then
            value = d.ToString("HH:mm:ss")
        End If

        ' Only upper bounds are enforced: hours above 23 become 23 and later fields above 59
        ' become 59. A field that does not parse is kept as written.
        Dim s() As String = DirectCast(value, String).Split(":"c)
        value = ""
        For i As Integer = 0 To s.Length - 1
            Dim val = s(i)
            Dim valnum As Integer
            Int32.TryParse(val, valnum)
            If i = 0 Then
                If valnum > 23 Then
                    val = CInt(23).ToString
                End If
            Else

                If valnum > 59 Then
                    val = CInt(59).ToString
                End If

            End If
            value += val.PadLeft(2, "0"c)
            If i < s.Length - 1 Then value += ":"
        Next

        ' Drops everything past the mask length, so "23:59:10" loses its seconds.
        If ct.Mask.Length < DirectCast(value, String).Length Then
            value = DirectCast(value, String).Remove(ct.Mask.Length, DirectCast(value, String).Length - ct.Mask.Length)
        End If
        value = DirectCast(value, String).Replace(":", "")

        If ct.Mask IsNot Nothing Then
            Dim provider As New MaskedTextProvider(ct.Mask)
            'now set the value 
            provider.Set(CStr(value))

            'and retrieve the actual display string 
            Return provider.ToDisplayString()
        End If
        Return value
    End Function

    Private Shared Sub TimeChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim newTS As TimeSpan = DirectCast(e.NewValue, TimeSpan)
        Dim picker = DirectCast(sender, TimePicker)
        If picker IsNot Nothing Then
            picker.Text = newTS.Hours.ToString.PadLeft(2, "0"c) & ":" & newTS.Minutes.ToString.PadLeft(2, "0"c)
        End If

    End Sub

    Private Shared Sub CancelCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        'mark the event as cancelled 
        e.CanExecute = False
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Assigning Text re-runs ForceText, so the displayed text can differ from the provider's
    ''' display string.
    ''' </summary>
    Private Sub RefreshText(ByVal provider As MaskedTextProvider, ByVal position As Integer)
        'get the display string from the mask and 
        'set the text to display 
        Me.Text = provider.ToDisplayString()

        'set the caret position 
        Me.SelectionStart = position

    End Sub

    ''' <summary>
    ''' Returns startPosition unchanged when no editable position is found at or after it.
    ''' </summary>
    Private Function GetNextCharacterPosition(ByVal startPosition As System.Int32) As Integer
        'starting at the requested start position, 
        'get the next editable character 
        Dim position As Integer = Me.MaskProvider.FindEditPositionFrom(startPosition, True)

        'if there are no more editable positions return 
        'the original starting point 
        If position = -1 Then
            Return startPosition
        End If

        'return the next editable position 
        Return position
    End Function

#End Region

    ''' <summary>
    ''' A value with no colon is treated as hours: "7" becomes "07:00". Plain TimeSpan parsing would
    ''' read "7" as seven days.
    ''' </summary>
    Private Function TimeSpanString(text As String) As String
        If text.Split(":"c).Length < 2 Then
            Return text.Split(":"c)(0).PadLeft(2, "0"c) & ":00"
        End If

        Return text

    End Function


#Region " Event Overrides"

    ''' <summary>
    ''' The event is marked handled so the base TextBox never inserts the typed characters. The only
    ''' change is the masked replacement.
    ''' </summary>
    Protected Overrides Sub OnPreviewTextInput(ByVal e As System.Windows.Input.TextCompositionEventArgs)

        'check to see if we are in read only mode
        If Me.IsReadOnly Then
            e.Handled = True
            Return
        End If

        'get the mask for this control
        Dim provider As MaskedTextProvider = Me.MaskProvider

        'get the current position 
        Dim position As Integer = Me.SelectionStart

        ' With the caret at or past the end, nothing is replaced and the text is only refreshed.
        If position < Me.Text.Length Then

            'find the next editable character 
            position = Me.GetNextCharacterPosition(position)

            'replace the character at the current position
            If provider.Replace(e.Text, position) Then
                'the replace was successful - move to the next editable
                'character position
                position += 1
            End If

            'find the next editable character
            position = Me.GetNextCharacterPosition(position)
        End If

        'get the new display text from the provider and set it 
        'as the text for the control - also, set the caret position 
        'appropriately 
        Me.RefreshText(provider, position)

        'and we are done - mark the event as handled
        e.Handled = True

        'fire the base event handler
        MyBase.OnPreviewTextInput(e)
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(ByVal e As System.Windows.Input.KeyEventArgs)
        ' The base handler runs first, so anything it does happens before these keys are
        ' processed.
        MyBase.OnPreviewKeyDown(e)

        ' endPosition is the last selected index, inclusive. A selection starting at 1 with length
        ' 3 gives 3.
        Dim endPosition, position, length As Integer
        'get the mask for this control
        Dim provider As MaskedTextProvider = Me.MaskProvider

        'get the current position
        position = Me.SelectionStart

        'get the length of the selection
        length = Me.SelectionLength
        'determine the end position - if we have a selection
        'this will be the start position plus the length
        'the .Net results are a little strange because they 
        'show any mouse selection as going from the end to the
        'start 
        endPosition = If(length = 0, position, position + length - 1)

        Dim i As Integer
        Dim time, newTime As TimeSpan
        Dim u As Char

        ' With the caret at the end there is no character to zero, so Delete is ignored there.
        If (e.Key = Key.[Delete]) AndAlso (position < Me.Text.Length) Then

            'delete requested
            'we basically treat a DELETE keypress like a BACKSPACE 
            'keypress with the following exception:
            '   1. If there is no selection, we move the focus forward

            If provider.Replace("0"c, position) Then
                Me.RefreshText(provider, position)
            End If

            ' Every index from position through endPosition is set to "0", and the caret stays at
            ' the selection start.
            If length <> 0 Then
                'we have a selection - we treat the DELETE keypress
                'as we would a BACKSPACE keypress - there is no need
                'to shifts any text or the caret position since the entire
                'selection is being removed
                For i = position To endPosition
                    provider.Replace("0"c, i)
                Next i
                Me.RefreshText(provider, position)
            End If

            'mark the event as handled so the framework
            'will not do anything else with this keypress
            e.Handled = True

        ElseIf e.Key = Key.Space Then
            ' Space zeroes the digit at the caret without moving it.
            If provider.Replace("0"c, position) Then
                Me.RefreshText(provider, position)
            End If

            e.Handled = True
        ElseIf e.Key = Key.Back Then

            'backspace requested
            'the behavior for backspace varies depending on 
            'whether or not there is a selection
            '   1. If there is no selection, we move the focus and the 
            '      caret position one character to the left
            '   2. If there is a selection, we set all the characters 
            '      to 0 starting with the first selected character and 
            '      do not move the caret position

            If (position > 0) AndAlso (length = 0) Then

                'move the focus one character to the left
                position -= 1
                'Skip the seperator
                If position = 2 Then position -= 1

                ' Zeroes the character to the left of the caret and leaves the caret on it.
                If provider.Replace("0"c, position) Then
                    Me.RefreshText(provider, position)
                End If
            End If

            If length <> 0 Then
                ' Each selected index is zeroed and position stays at the selection start.
                For i = position To endPosition
                    provider.Replace("0"c, i)
                Next i
                Me.RefreshText(provider, position)

            End If

            'mark the even as handled so the framework
            'will not do anything else with this keypress
            e.Handled = True

        ElseIf e.Key = Key.Up Then
            ' Text without a colon goes through TimeSpanString, so a bare number steps as hours
            ' rather than days.
            TimeSpan.TryParse(TimeSpanString(Me.Text), time)

            ' Caret 0-2 steps hours and 3-5 steps minutes. Each field wraps on its own: 23:15
            ' stepped up in hours gives 00:15, and minutes going past 59 do not carry into hours.
            If (position >= 0) And (position <= 2) Then
                'If hours 
                If time.Hours < 23 Then
                    newTime = New TimeSpan(1, 0, 0)
                    time = time.Add(newTime)
                Else
                    newTime = New TimeSpan(23, 0, 0)
                    time = time.Subtract(newTime)
                End If

            ElseIf (position >= 3) And (position <= 5) Then
                If time.Minutes < 59 Then
                    newTime = New TimeSpan(0, 1, 0)
                    time = time.Add(newTime)
                Else
                    newTime = New TimeSpan(0, 59, 0)
                    time = time.Subtract(newTime)
                End If

            ElseIf (position >= 6) Then
                If time.Seconds < 59 Then
                    newTime = New TimeSpan(0, 0, 1)
                    time = time.Add(newTime)
                Else

                    newTime = New TimeSpan(0, 0, 59)
                    time = time.Subtract(newTime)
                End If
            End If
            ' TimeSpan.ToString gives "hh:mm:ss", and coercion then cuts it back to "HH:mm".
            Me.Text = time.ToString()

        ElseIf e.Key = Key.Down Then
            ' Mirror of Up. A field at 0 wraps to its maximum, so 00:15 stepped down in hours
            ' gives 23:15.
            TimeSpan.TryParse(TimeSpanString(Me.Text), time)

            If (position >= 0) And (position <= 2) Then
                'If hours 
                If time.Hours > 0 Then
                    newTime = New TimeSpan(1, 0, 0)
                    time = time.Subtract(newTime)
                Else
                    newTime = New TimeSpan(23, 0, 0)
                    time = time.Add(newTime)
                End If

            ElseIf (position >= 3) And (position <= 5) Then
                If time.Minutes > 0 Then
                    newTime = New TimeSpan(0, 1, 0)
                    time = time.Subtract(newTime)
                Else
                    newTime = New TimeSpan(0, 59, 0)
                    time = time.Add(newTime)
                End If

            ElseIf (position >= 6) Then
                If time.Seconds > 0 Then
                    newTime = New TimeSpan(0, 0, 1)
                    time = time.Subtract(newTime)
                Else
                    newTime = New TimeSpan(0, 0, 59)
                    time = time.Add(newTime)
                End If
            End If
            Me.Text = time.ToString()


        ElseIf e.Key = Key.D0 Or e.Key = Key.D1 Or e.Key = Key.D2 Or e.Key = Key.D3 Or e.Key = Key.D4 Or e.Key = Key.D5 Or e.Key = Key.D6 _
                Or e.Key = Key.D7 Or e.Key = Key.D8 Or e.Key = Key.D9 Or e.Key = Key.NumPad0 Or e.Key = Key.NumPad1 Or e.Key = Key.NumPad2 _
                Or e.Key = Key.NumPad3 Or e.Key = Key.NumPad4 Or e.Key = Key.NumPad5 Or e.Key = Key.NumPad6 Or e.Key = Key.NumPad7 Or e.Key = Key.NumPad8 _
                Or e.Key = Key.NumPad9 Then

            ' Top-row and numpad digits map to the same character.
            If e.Key = Key.D0 Or e.Key = Key.NumPad0 Then u = "0"c
            If (e.Key = Key.D1 Or e.Key = Key.NumPad1) Then u = "1"c
            If (e.Key = Key.D2 Or e.Key = Key.NumPad2) Then u = "2"c
            If (e.Key = Key.D3 Or e.Key = Key.NumPad3) Then u = "3"c
            If (e.Key = Key.D4 Or e.Key = Key.NumPad4) Then u = "4"c
            If (e.Key = Key.D5 Or e.Key = Key.NumPad5) Then u = "5"c
            If (e.Key = Key.D6 Or e.Key = Key.NumPad6) Then u = "6"c
            If (e.Key = Key.D7 Or e.Key = Key.NumPad7) Then u = "7"c
            If (e.Key = Key.D8 Or e.Key = Key.NumPad8) Then u = "8"c
            If (e.Key = Key.D9 Or e.Key = Key.NumPad9) Then u = "9"c

            ' Replace edits only the provider snapshot. Text changes only through RefreshText.
            If provider.Replace(u, position) Then
                'the replace was successful - move to the next editable
                'character position
                position += 1
                'Skip the seperator
                If position = 3 Then position += 1
                'we're done with this keypress - refresh our text with the updated 
                'values and reset our caret position
                Me.RefreshText(provider, position)
            End If

            ' Re-reads the text after the digit is written and validates each field. A prompt "_"
            ' counts as 0.
            Dim times() = Me.Text.Split(":"c)
            Dim hour As Integer = 0
            Dim min As Integer = 0
            Dim sec As Integer = 0

            If times.Length > 0 Then
                ' An hour of 24 passes this check and is then clamped to 23 by ForceText. Typing 9
                ' over the 1 in "12:30" gives 92, which is set to 23 here.
                If Not Integer.TryParse(times(0).Replace("_", "0"), hour) OrElse hour > 24 Then
                    hour = 23
                End If
            End If

            If times.Length > 1 Then
                ' Out-of-range minutes and seconds are reset to 0, not clamped as ForceText does.
                If Not Integer.TryParse(times(1).Replace("_", "0"), min) OrElse min > 59 Then
                    min = 0
                End If
            End If

            If times.Length > 2 Then
                If Not Integer.TryParse(times(2).Replace("_", "0"), sec) OrElse sec > 59 Then
                    sec = 0
                End If
            End If

            ' Written with seconds, but coercion keeps only "HH:mm".
            Me.Text = hour.ToString.PadLeft(2, "0"c) & ":" & min.ToString.PadLeft(2, "0"c) & ":" & sec.ToString.PadLeft(2, "0"c)
            e.Handled = True
        End If

        ' Text may have been reassigned above, so the caret is set back to where the key logic
        ' left it.
        Me.SelectionStart = position

    End Sub

#End Region

End Class
