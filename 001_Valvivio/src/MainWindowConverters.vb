Imports System.ComponentModel
Imports System.Globalization

' Converters declared in MainWindow.xaml's resources. The count converters read the bound text or
' content as a whole number; anything that is not one counts as zero.

''' <summary>
''' A BackgroundWorker placed on a binding: once the bound data has loaded (is not Nothing) the
''' worker runs with it as its argument, unless it is already busy. The value passes through.
''' </summary>
Public Class RunWorkerOnDataLoad
    Inherits BackgroundWorker
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing AndAlso Not IsBusy Then
            RunWorkerAsync(value)
        End If
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

''' <summary>
''' A count above zero shows red; otherwise the header's white. The header counts of the main window
''' each name their own converter below.
''' </summary>
Public Class CountToAlertBrushConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(CountOf(value) > 0, Brushes.Red, Brushes.White)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Missed credentials above zero show red; otherwise the header's white.
''' </summary>
Public Class MissedCredentialsCountToBrushConverter
    Inherits CountToAlertBrushConverter
End Class

''' <summary>
''' Health problems above zero show red; otherwise the header's white.
''' </summary>
Public Class HealthProblemsToBrushConverter
    Inherits CountToAlertBrushConverter
End Class

''' <summary>
''' People waiting for an arbiter above zero show red; otherwise white.
''' </summary>
Public Class WaitingArbitersToBrushConverter
    Inherits CountToAlertBrushConverter
End Class

''' <summary>
''' Shows the waiting-arbiters grid only while someone is waiting.
''' </summary>
Public Class RevealWaitingArbitersGrid
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(CountOf(value) > 0, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' A licence with no site reads "Not Assigned"; one with a site reads the site's name.
''' </summary>
Public Class NoSiteForLicenseToStringConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Utils.GetEnumResource("NotAssigned")
        Return value.ToString()
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Takes the working-site count and list; the site icon shows while at least one site is
''' selected, and no image while none is.
''' </summary>
Public Class WorkingSitesCountImageConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values As Object(), ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If CountOf(values(0)) = 0 Then Return Nothing
        Return New BitmapImage(New Uri("pack://application:,,,/Images/SiteIcon.png"))
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As Type(), ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' True collapses, False (or no value) shows.
''' </summary>
Public Class InverseBooleanToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Not (TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible)
    End Function
End Class

''' <summary>
''' True shows, False (or no value) collapses.
''' </summary>
Public Class BooleanToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return TypeOf value Is Visibility AndAlso CType(value, Visibility) = Visibility.Visible
    End Function
End Class

''' <summary>
''' Enabled (True) gives a white background, disabled a light grey one.
''' </summary>
Public Class EnabledDisabledToBackgroundColorConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Brushes.White, Brushes.LightGray)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Enabled (True) gives black text, disabled grey.
''' </summary>
Public Class EnabledDisabledToTextColorConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Brushes.Black, Brushes.Gray)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' A percentage (0 to 100) as that share of the full width given as the parameter: 25 of 200
''' gives 50.
''' </summary>
Public Class ConvertPercentageToWidth
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return CDbl(parameter) * CDbl(value) / 100
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' As ConvertPercentageToWidth, on the full width less 60: 25 of 200 gives 35.
''' </summary>
Public Class ConvertPercentageToWidthDblMinus60
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return (CDbl(parameter) - 60) * CDbl(value) / 100
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

Friend Module CountConversion

    ''' <summary>
    ''' The whole number a bound count shows; text that is not one (or no value) counts as zero.
    ''' </summary>
    Friend Function CountOf(ByVal value As Object) As Integer
        Dim count As Integer
        If value Is Nothing OrElse Not Integer.TryParse(value.ToString(), count) Then Return 0
        Return count
    End Function

End Module
