' A WPF multi-binding converter that returns the text of a person's optional field for display, or
' an empty string. Values arrive as person, optional field and response instruction. The
' instruction is used only to find the site that owns it. The person's common fields are checked
' first, and only an empty result there makes the converter consult the matching site's field set.
Imports System.Globalization
Imports System.Windows.Data

Public Class GetOptionalFields
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim p As Person
        Dim scurr As PersonSettingsBySite
        Dim f As OptionalField
        Dim retVal As String = ""
        Dim scurrsite As Site = Nothing
        Dim instruction As ResponseInstruction
        p = TryCast(values(0), Person)
        f = TryCast(values(1), OptionalField)
        instruction = TryCast(values(2), ResponseInstruction)
        If instruction IsNot Nothing Then
            ' The site is reached through the instruction's parent TransactionSettings and that
            ' object's parent. Without an instruction, scurrsite stays Nothing, so the site
            ' fallback below never matches.
            scurrsite = DirectCast(TryCast(TryCast(values(2), ResponseInstruction).Parent, TransactionSettings).Parent, Site)
        End If
        If p IsNot Nothing AndAlso f IsNot Nothing Then
            Try
                If p.CommonFields.GetPersonOptionalField(f) IsNot Nothing Then
                    retVal = p.CommonFields.GetPersonOptionalField(f).Value
                End If
            Catch ex As KeyNotFoundException
                retVal = ""
            End Try
            ' Only the enrollment whose Site is the same object as scurrsite counts. For example,
            ' common value "" and site value "B12" gives "B12".
            If String.IsNullOrEmpty(retVal) Then
                For Each scurr In p.EnrolledSites
                    Try
                        If scurrsite IsNot Nothing AndAlso scurr.Site Is scurrsite AndAlso scurr.SiteFields.GetPersonOptionalField(f) IsNot Nothing Then
                            retVal = scurr.SiteFields.GetPersonOptionalField(f).Value
                            Exit For
                        End If
                    Catch ex As KeyNotFoundException
                        retVal = ""
                    End Try
                Next
            End If
        End If
        Return retVal
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
