Imports System.Security.Cryptography
Imports Xunit

Public Class TokenCacheHelperTests

    <Fact>
    Public Sub EncDec4PHPRoundTripsAndRefusesAWrongKey()
        For Each key As String In {"", "SERVICE_TOKEN_KEY_PLACEHOLDER"}
            ' Each key must yield a cipher text that differs from the input and decrypts back to
            ' it, umlaut included.
            Dim cipher As String = TokenCacheHelper.EncDec4PHP.Encrypt("geheimes Passwort ä", key)
            Assert.NotEqual("geheimes Passwort ä", cipher)
            Assert.Equal("geheimes Passwort ä", TokenCacheHelper.EncDec4PHP.Decrypt(cipher, key))
            ' A key with one extra character must make decryption throw rather than return wrong
            ' text.
            Assert.Throws(Of CryptographicException)(Function() TokenCacheHelper.EncDec4PHP.Decrypt(cipher, key & "x"))
        Next
    End Sub

End Class
