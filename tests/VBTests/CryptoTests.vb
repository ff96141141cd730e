Imports Valvivio

Public Class CryptoTests

    <Fact>
    Public Sub PasswordHashMatchesOnlyTheSamePasswordAndSalt()
        Dim salt As String = Crypto.GenerateSalt(64)
        Dim stored As String = Crypto.HashPassword("Secret#1", salt)

        ' Only the same password with the same salt gives the same hash; changing either the
        ' password or the salt from GenerateSalt(64) gives a different one.
        Assert.Equal(stored, Crypto.HashPassword("Secret#1", salt))
        Assert.NotEqual(stored, Crypto.HashPassword("Secret#2", salt))
        Assert.NotEqual(stored, Crypto.HashPassword("Secret#1", Crypto.GenerateSalt(64)))
    End Sub

End Class
