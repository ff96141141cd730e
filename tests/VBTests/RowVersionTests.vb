Imports Valvivio.DAL

Public Class RowVersionTests

    <Fact>
    Public Sub RowVersionsCompareAsBigEndianNumbers()
        Dim older As Byte() = {0, 0, 0, 0, 0, 0, 0, &HFF}
        Dim newer As Byte() = {0, 0, 0, 0, 0, 0, 1, 0}

        Assert.True(TimestampOperators.Compare(older, newer) < 0)
        Assert.Equal(0, TimestampOperators.Compare(newer, 256L))
        ' The caller's arrays keep their byte order.
        Assert.Equal(CByte(1), newer(6))
    End Sub

End Class
