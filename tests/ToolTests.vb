Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Xunit

Public Class ToolTests

    <Fact>
    Sub RijndaelRoundTripsOnlyWithItsPassPhrase()
        ' The string round trip must work with the same pass phrase, and the instance i-methods
        ' must agree with the shared ones.
        Dim cipher As String = Rijndael256.EncryptString256Bit("plain text", "phrase")
        Assert.Equal("plain text", Rijndael256.DecryptString256Bit(cipher, "phrase"))
        Assert.Equal("plain text", New Rijndael256().iDecryptString256Bit(New Rijndael256().iEncryptString256Bit("plain text", "phrase"), "phrase"))
        Dim wrong As String = Nothing
        ' A wrong pass phrase may either throw or return other text, and both are accepted as long
        ' as the plain text is not recovered.
        Try
            wrong = Rijndael256.DecryptString256Bit(cipher, "other")
        Catch ex As Exception
        End Try
        Assert.NotEqual("plain text", wrong)

        Dim data As Byte() = Encoding.UTF8.GetBytes(New String("x"c, 1000))
        ' EncryptBytes256Bit returns Object: a Base64 string by default, or a Byte array when
        ' ReturnBase64String is False. DecryptBytes256Bit accepts either form.
        Dim base64 As String = CStr(Rijndael256.EncryptBytes256Bit(data, "phrase"))
        Assert.Equal(data, Rijndael256.DecryptBytes256Bit(base64, "phrase"))
        Dim raw As Byte() = CType(Rijndael256.EncryptBytes256Bit(data, "phrase", ReturnBase64String:=False), Byte())
        Assert.Equal(data, Rijndael256.DecryptBytes256Bit(raw, "phrase"))
        Assert.Equal(data, New Rijndael256().iDecryptBytes256Bit(CType(New Rijndael256().iEncryptBytes256Bit(data, "phrase", ReturnBase64String:=False), Byte()), "phrase"))
    End Sub

    <Fact>
    Sub Sha1HashesStringsAndFiles()
        Dim sh1 As New SHA1
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", sh1.hashOfString("abc"))
        Dim path As String = IO.Path.GetTempFileName
        File.WriteAllText(path, "some text", Encoding.ASCII)
        ' The file digest equals the string digest here because ASCII encoding writes the text
        ' with no byte-order mark.
        Assert.Equal(sh1.hashOfString("some text"), sh1.hashOfFile(path))
        File.Delete(path)
        ' A missing file hashes to an empty string instead of throwing.
        Assert.Equal("", sh1.hashOfFile(path))
    End Sub

    <Fact>
    Sub VersionIsTheProgramsVersion()
        ' Under a test runner GetEntryAssembly may return Nothing, so the assembly holding
        ' VersionInfo is used instead.
        Dim program As Assembly = If(Assembly.GetEntryAssembly(), GetType(VersionInfo).Assembly)
        Assert.Equal(program.GetName.Version, VersionInfo.AssemblyVersion)
        Assert.Equal(program.GetName.Version, New VersionInfo().iAssemblyVersion)
    End Sub

End Class
