' Validates a whole binding group for a Holiday. When its recurrence mode is Convergent, the
' pending week, day and month values are checked through the holiday's ValidateRecurrencePattern,
' and a localized error is returned if that check fails.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Public Class HolidayRecurrenceValidationRule
    Inherits ValidationRule
    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        Dim group = TryCast(value, BindingGroup)
        If group IsNot Nothing AndAlso group.Items.Count > 0 Then
            Dim holidayItem = TryCast(group.Items(0), Holiday)
            If holidayItem IsNot Nothing Then
                If holidayItem.RecurrenceMode = HolidayRecurrenceMode.Convergent Then
                    Try
                        ' GetValue reads the group's proposed values rather than committed ones.
                        ' If any value is unavailable, the exception is swallowed and the group
                        ' passes.
                        Dim week As Integer = CInt(group.GetValue(holidayItem, "RecurrenceWeek"))
                        Dim day As FirstDayOfWeek = CInt(group.GetValue(holidayItem, "RecurrenceDay"))
                        Dim month As Integer = CInt(group.GetValue(holidayItem, "RecurrenceMonth"))
                        If holidayItem.ValidateRecurrencePattern(week, day, month) = False Then
                            Return New ValidationResult(False, LocalizationExtension.GetResource("HolidayWithThisDateExists", Nothing))
                        End If
                    Catch ex As System.Windows.Data.ValueUnavailableException
                    End Try
                End If
            End If
        End If
        ' Groups with no items, first items that are not Holiday, and non-Convergent modes all
        ' pass.
        Return New ValidationResult(True, Nothing)
    End Function
End Class
