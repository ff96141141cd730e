Imports System.Text.RegularExpressions
Imports Valvivio

Public Class ResourceTests

    <Fact>
    Public Sub EnumMemberShowsItsLocalizedDescription()
        Assert.Equal("OpenEye E-Series", Utils.GetEnumResource(Enums.VideoDeviceManufacturerEnum.OpenEyeESeries))
    End Sub

    <Fact>
    Public Sub CardFormatAcceptsBatchAndNumberInRangeOnly()
        Dim cardFormat As New Regex(Utils.RegularExpressionResources.GetString("ValvivioCardFormat"))

        ' A match needs the leading dot and a batch in range: '.012-00345' passes, batch 256 is
        ' rejected, and the same digits without the dot fail.
        Assert.Matches(cardFormat, ".012-00345")
        Assert.DoesNotMatch(cardFormat, ".256-00001")
        Assert.DoesNotMatch(cardFormat, "012-00345")
    End Sub

End Class
