Imports System.Globalization

''' <summary>
''' What the print visitor command of an attendee row passes: the attendee and the visit.
''' </summary>
Public Class AttendeeVisitPrintInfo
    Public Property Attendee As Person
    Public Property Visit As Visit
End Class

''' <summary>
''' Builds the AttendeeVisitPrintInfo of an attendee row from its two bindings: the attendee, then
''' the visit.
''' </summary>
Public Class AttendeeVisitPrintInfoConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Return New AttendeeVisitPrintInfo With {.Attendee = TryCast(values(0), Person), .Visit = TryCast(values(1), Visit)}
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function

End Class
