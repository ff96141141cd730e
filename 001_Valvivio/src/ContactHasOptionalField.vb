' A WPF multi-binding converter that answers whether a person's contact entry in a response
' instruction lists a given optional field. It expects the values in order: person, optional
' field, response instruction. Any slot of the wrong type makes the result False.
Imports System.Globalization
Imports System.Windows.Data

Public Class ContactHasOptionalField
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim toCheck As OptionalField
        Dim retVal As Boolean = False
        Dim foundContact As Contact
        Dim p = TryCast(values(0), Person)
        Dim instruction = TryCast(values(2), ResponseInstruction)

        toCheck = TryCast(values(1), OptionalField)
        foundContact = Nothing
        Dim instructionSite As Site = Nothing
        If instruction IsNot Nothing AndAlso p IsNot Nothing Then
            ' Picks the first contact whose person ID equals p's. With no match, foundContact
            ' stays Nothing and the result is False.
            foundContact = instruction.Contacts.FirstOrDefault(Function(c) c.Person.ID = p.ID)
            instructionSite = DirectCast(TryCast(TryCast(values(2), ResponseInstruction).Parent, TransactionSettings).Parent, Site)

        End If
        If foundContact IsNot Nothing AndAlso toCheck IsNot Nothing Then
            Try
                If foundContact.OptionalFields.Contains(toCheck) Then
                    retVal = True
                End If
            Catch ex As KeyNotFoundException
                ' A KeyNotFoundException from the lookup counts as the field being absent.
                retVal = False
            End Try
        End If

        Return retVal
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
