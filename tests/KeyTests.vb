Imports System.IO
Imports Xunit

Public Class KeyTests

    <Fact>
    Sub KeyPairIsMadeAndRead()
        Dim key As LicenseSigningKey = NewKey()
        Assert.Contains("<Modulus>", key.PublicKeyXML)
        Assert.DoesNotContain("<D>", key.PublicKeyXML)
        Assert.Contains("<D>", key.PrivateKeyXML)
        ' PrivateKeyHash must be 40 lowercase hex digits, the length of a SHA-1 hex digest.
        Assert.Matches("^[0-9a-f]{40}$", key.PrivateKeyHash)
        Dim reader As New LicenseSigningKey
        ' Loading only the public XML must give the same PublicKeyHash, so that hash depends only
        ' on the public part of the pair.
        reader.LoadXMLKey(key.PublicKeyXML)
        Assert.Equal(key.PublicKeyHash, reader.PublicKeyHash)
        Assert.NotEqual(key.PublicKeyHash, key.PrivateKeyHash)
    End Sub

    <Fact>
    Sub PlainKeyFileLoadsBack()
        Dim path As String = IO.Path.GetTempFileName
        ' Key is the shared lazy test key, so these file tests generate no new key.
        Key.SaveFile(path)
        Dim loaded As New LicenseSigningKey
        loaded.LoadFile(path)
        Assert.Equal(Key.PrivateKeyHash, loaded.PrivateKeyHash)
        File.Delete(path)
    End Sub

    <Fact>
    Sub PasswordKeyFileLoadsBackOnlyWithItsPassword()
        Dim path As String = IO.Path.GetTempFileName
        Key.SaveFile(path, "secret")
        ' With a password, the saved file must not contain the key XML as plain text.
        Assert.DoesNotContain("<RSAKeyValue>", File.ReadAllText(path))
        Dim loaded As New LicenseSigningKey
        loaded.LoadFile(path, "secret")
        Assert.Equal(Key.PrivateKeyHash, loaded.PrivateKeyHash)
        ' A wrong password must make loading throw; any exception type is accepted.
        Assert.ThrowsAny(Of Exception)(Sub() loaded.LoadFile(path, "wrong"))
        File.Delete(path)
    End Sub

End Class
