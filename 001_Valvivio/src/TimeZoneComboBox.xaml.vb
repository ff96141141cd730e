' A ComboBox for time zones that styles itself from two resource dictionaries and shows a detail
' popup on right-click. On initialization it loads the shared ComboBox style and picks an item
' template according to NAResourceKey. A right mouse release over an item finds that item's popup,
' fills it once with a disabled TimeZoneCalendar bound to the item's time zone, and opens it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Public Class TimeZoneComboBox : Inherits ComboBox
    Private _stylesDictionary As New ResourceDictionary,
            _comboBoxStylesDictionary As New ResourceDictionary,
            _naResourceKey As String = String.Empty
    ''' <summary>
    ''' Read only in the Initialized handler, so it must be set before then, as a XAML attribute is;
    ''' "NoAccess" and "NotAssigned" select their own templates, and any other value, including the
    ''' empty default, selects the plain one.
    ''' </summary>
    Public Property NAResourceKey As String
        Get
            Return _naResourceKey
        End Get
        Set(value As String)
            _naResourceKey = value
        End Set
    End Property
    Private Sub TimeZoneComboBox_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        _stylesDictionary.Source = New Uri("pack://application:,,,/Resources/StylesDictionary.xaml")
        _comboBoxStylesDictionary.Source = New Uri("pack://application:,,,/Resources/Styles/ComboBox.xaml")
        ' Implicit styles apply by exact type, so this derived control looks up the style keyed to
        ' ComboBox explicitly to get the standard look.
        Style = _comboBoxStylesDictionary(GetType(Windows.Controls.ComboBox))
        Select Case _naResourceKey
            Case "NoAccess"
                ItemTemplate = _stylesDictionary("TZItemTemplateBoundToTZPropertyNoAccess")
            Case "NotAssigned"
                ItemTemplate = _stylesDictionary("TZItemTemplateBoundToTZPropertyNotAssigned")
            Case Else
                ItemTemplate = _stylesDictionary("TZItemTemplateBoundToTZProperty")
        End Select
        HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch
    End Sub
    Private Sub TimeZoneComboBox_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonUp
        Dim originalSource As FrameworkElement = e.OriginalSource,
            parent As Grid = Nothing
        ' The click may land on a TextBlock inside the item grid or on the grid itself; both
        ' resolve to the Grid named TZItem, and anything else leaves parent Nothing so no popup
        ' opens.
        If TypeOf originalSource Is TextBlock AndAlso TypeOf (CType(originalSource, TextBlock).Parent) Is Grid Then
            If CType(CType(originalSource, TextBlock).Parent, Grid).Name = "TZItem" Then
                parent = CType(CType(originalSource, TextBlock).Parent, Grid)
            End If
        ElseIf TypeOf originalSource Is Grid AndAlso CType(originalSource, Grid).Name = "TZItem" Then
            parent = CType(originalSource, Grid)
        End If
        Try
            If Not parent Is Nothing Then
                Dim infoPopup As Primitives.Popup = parent.FindName("TZInfoPopup")
                If Not infoPopup Is Nothing Then
                    Dim calendarContent As Grid = infoPopup.FindName("CalendarContent")
                    ' The calendar is built only while CalendarContent is empty, so later
                    ' right-clicks on the same item reuse it and only reopen the popup.
                    If Not calendarContent Is Nothing AndAlso calendarContent.Children.Count = 0 Then
                        Dim calendar As New TimeZoneCalendar
                        With calendar
                            .IsEnabled = False                                                  'prevent user selection for this content
                            .HorizontalAlignment = Windows.HorizontalAlignment.Left             'left aligned due to grid structure (specified to be ....*, auto)
                        End With
                        ' Items may be site settings or bare time zones, and the calendar gets the
                        ' TimeZone in both cases; any other DataContext type leaves the calendar's
                        ' DataContext unassigned.
                        If TypeOf parent.DataContext Is TimeZoneSettingsBySite Then             'set datacontext to correct type for content selection
                            calendar.DataContext = CType(parent.DataContext, TimeZoneSettingsBySite).TimeZone
                        ElseIf TypeOf parent.DataContext Is TimeZone Then
                            calendar.DataContext = CType(parent.DataContext, TimeZone)
                        End If
                        calendarContent.Children.Add(calendar)                                  'Add the calendar
                    End If
                    infoPopup.IsOpen = True
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("Something went wrong: {0}", ex.ToString))
        End Try
        ' Marked handled on every right release over the control, even when no popup opened, so
        ' the event stops here.
        e.Handled = True
    End Sub
End Class
