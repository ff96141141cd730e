Imports System.Globalization
Imports System.Windows.Data
Imports System.Threading

''' <summary>
''' Enables the response comment area. Returns False when the principal is not a ValvivioPrincipal
''' or lacks Edit-TransactionResponse, and False for a Completed transaction. Returns True
''' otherwise, including when the value is not a Transaction.
''' </summary>
Class ResponseEnabledConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim principal As ValvivioPrincipal
        Dim tran As Transaction

        principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal Is Nothing Then Return False
        If Not principal.IsInRole("Edit-TransactionResponse") Then Return False

        tran = TryCast(value, Transaction)
        If tran IsNot Nothing Then
            If tran.Status = Enums.TransactionStatus.Completed Then
                Return False

            End If
        End If

        Return True
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
