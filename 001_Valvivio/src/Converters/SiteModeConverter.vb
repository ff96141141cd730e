Imports System.Globalization
Imports System.Threading

Namespace Converters

    ''' <summary>
    ''' Narrows a list of sites to those the current user works with and may use for the mode
    ''' given as parameter: "AddPeople" keeps them only while he may add people.
    ''' </summary>
    Public Class SiteModeConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            Dim sites As IEnumerable = TryCast(value, IEnumerable)
            If principal Is Nothing OrElse sites Is Nothing Then Return Nothing

            Select Case CStr(parameter)
                Case "AddPeople"
                    If Not principal.IsInRole("Add-People") Then Return New List(Of Site)
            End Select
            Return (From s As Site In sites Where principal.Sites.Contains(s)).ToList
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function

    End Class

End Namespace
