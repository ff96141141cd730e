Imports System.Windows.Data

Public Class TimeZoneDebugControl

End Class

''' <summary>
''' Picks one holiday set by position. With parameter "1", the second inner list is returned as is.
''' </summary>
Public Class HolidayTimesConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' value will always be a List(Of List(of TimePeriod)); it could be empty of course.
        'parameter will always be a an integer; 0, 1 or 2 (or yes, 3).
        ' Try to parse the parameter:
        Dim index As Integer
        ' A parameter that does not parse as an integer leaves valid False, so Nothing is
        ' returned.
        Dim valid As Boolean = Int32.TryParse(parameter, index)

        If TypeOf value Is List(Of List(Of TimePeriod)) And valid Then
            Dim periods As List(Of List(Of TimePeriod)) = DirectCast(value, List(Of List(Of TimePeriod)))
            ' Any index outside the list, including every index on an empty list, returns Nothing
            ' instead of throwing.
            If index >= 0 AndAlso index < periods.Count Then
                Return periods(index)
            End If
        End If

        Return Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

''' <summary>
''' Gives the size of the holiday set at the parameter index. With parameter "2" and a third set of
''' 4 periods, the result is 4.
''' </summary>
Public Class HolidayTimesCountConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' value will always be a List(Of List(of TimePeriod)); it could be empty of course.
        'parameter will always be a an integer; 0, 1 or 2 (or yes, 3).
        ' Try to parse the parameter:
        Dim index As Integer
        Dim valid As Boolean = Int32.TryParse(parameter, index)
        If TypeOf value Is List(Of List(Of TimePeriod)) And valid Then
            Dim periods As List(Of List(Of TimePeriod)) = DirectCast(value, List(Of List(Of TimePeriod)))
            If index >= 0 AndAlso index < periods.Count Then
                Dim periodsAtIndex As List(Of TimePeriod) = periods(index)
                ' A missing inner list counts as zero periods.
                If Not periodsAtIndex Is Nothing Then
                    Return periodsAtIndex.Count
                End If
            End If
        End If
        ' A wrong value type, an unparsable parameter or an out-of-range index all give 0 rather
        ' than Nothing.
        Return 0
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
