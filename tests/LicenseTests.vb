Imports System.IO
Imports Microsoft.Win32
Imports Xunit

Public Class LicenseTests

    <Fact>
    Sub LicenceXmlRoundTripsAndRejectsOtherText()
        ' Each field gets a distinct value, so a field that is dropped or swapped in the XML round
        ' trip fails an assertion.
        Dim lic As New License With {.OwnerName = "Jane Doe", .SerialNumber = "S-1", .ProductName = "P", .Restrictions = "R",
            .HardwareID = "H", .LicenseInfo1 = "I1", .ExpirationDate = New DateTime(2030, 1, 2), .ExpirationCheckOnlineOnly = True}
        Dim back As License = License.DeserializeXML(lic.GenerateXML)
        Assert.Equal("Jane Doe", back.OwnerName)
        Assert.Equal("S-1", back.SerialNumber)
        Assert.Equal("R", back.Restrictions)
        Assert.Equal("H", back.HardwareID)
        Assert.Equal(New DateTime(2030, 1, 2), back.ExpirationDate)
        Assert.True(back.ExpirationCheckOnlineOnly)
        ' The instance method iDeserializeXML is checked only for reaching the same ProductName.
        Assert.Equal("P", New License().iDeserializeXML(lic.GenerateXML).ProductName)
        ' XML that is not a licence gives Nothing rather than an exception.
        Assert.Null(License.DeserializeXML("<NotALicense/>"))
    End Sub

    <Fact>
    Sub SignedLicenceVerifies()
        Dim message As String = Nothing, lic As License = Nothing
        Dim xml As String = SignedLicense()
        ' The signed XML must carry an XML-DSig Signature element in the W3C namespace.
        Assert.Contains("<Signature xmlns=""http://www.w3.org/2000/09/xmldsig#"">", xml)
        Assert.True(Verify(xml, message, lic), message)
        Assert.Equal("Jane Doe", lic.OwnerName)
    End Sub

    <Fact>
    Sub ChangedUnsignedOrForeignXmlFails()
        Dim message As String = Nothing
        Dim xml As String = SignedLicense()
        ' Changing the owner after signing must break the signature.
        Assert.False(Verify(xml.Replace("Jane Doe", "John Doe"), message))
        Assert.Equal("Signature invalid or document has been tampered.", message)

        ' Text that is not a licence is rejected with its own message.
        Assert.False(Verify("<NotALicense/>", message))
        Assert.Equal("Invalid License object passed", message)

        ' Unsigned licence XML fails, and only the message prefix is fixed by the test.
        Assert.False(Verify(New License With {.OwnerName = "Jane Doe"}.GenerateXML, message))
        Assert.StartsWith("Error Validating License: ", message)

        ' A licence signed with a fresh key fails like a tampered one, because Verify checks
        ' against the shared test key.
        Dim other As String = New License With {.OwnerName = "Jane Doe"}.GenerateSignedLicenseXML(NewKey())
        Assert.False(Verify(other, message))
        Assert.Equal("Signature invalid or document has been tampered.", message)
    End Sub

    <Fact>
    Sub LicenceFileVerifiesAndMissingFileFails()
        Dim path As String = IO.Path.GetTempFileName
        File.WriteAllText(path, SignedLicense())
        Dim verifier As New LicenseVerification(Key.PublicKeyXML)
        Dim result As Boolean, message As String = Nothing, lic As License = Nothing
        ' The call runs inside Notice.Dismissed so that any developer notice it opens is clicked
        ' away.
        Notice.Dismissed(Sub() result = verifier.VerifyLicenseFile(path, message, lic))
        Assert.True(result, message)
        Assert.Equal("Jane Doe", lic.OwnerName)

        File.Delete(path)
        ' After the file is deleted, the same verifier returns False with a message instead of
        ' throwing.
        Notice.Dismissed(Sub() result = verifier.VerifyLicenseFile(path, message, lic))
        Assert.False(result)
        Assert.Equal("File does not exist.", message)
    End Sub

    <Fact>
    Sub ExpiryIsChecked()
        Dim message As String = Nothing
        Dim past As String = SignedLicense(Sub(l) l.ExpirationDate = Now.AddDays(-1))
        Assert.False(Verify(past, message))
        Assert.Equal("License Expired.", message)
        ' An expired licence must leave a non-empty value under the current user's registry key,
        ' named by the SHA-1 of the licence XML.
        Dim mark As Object = Registry.GetValue("HKEY_CURRENT_USER\Software\Telbeza\Licensing", New SHA1().hashOfString(past), "")
        Assert.NotEqual("", CStr(mark))

        ' An expiry ten days ahead passes when online-only checking is off.
        Assert.True(Verify(SignedLicense(Sub(l) l.ExpirationDate = Now.AddDays(10)), message), message)

        'the author's signed-time servers cannot be reached, so an online-only check fails
        Dim onlineOnly As String = SignedLicense(Sub(l)
                                                     l.ExpirationDate = Now.AddDays(10)
                                                     l.ExpirationCheckOnlineOnly = True
                                                 End Sub)
        ' With online-only checking, a future expiry date is still reported as expired.
        Assert.False(Verify(onlineOnly, message))
        Assert.Equal("License Expired.", message)
    End Sub

    <Fact>
    Sub HardwareLockIsChecked()
        Dim message As String = Nothing
        Dim id As String = HardwareID.ActualHardwareID
        Assert.True(Verify(SignedLicense(Sub(l) l.HardwareID = id), message), message)
        ' HardwareID may list several IDs separated by semicolons, and the licence passes when
        ' this machine's ID is among them, even in the middle.
        Assert.True(Verify(SignedLicense(Sub(l) l.HardwareID = "0123456789abcdef;" & id & ";fedcba9876543210"), message), message)
        ' A list without this machine's ID fails with a fixed message.
        Assert.False(Verify(SignedLicense(Sub(l) l.HardwareID = "0123456789abcdef"), message))
        Assert.Equal("HardwareID Violation", message)
    End Sub

    <Fact>
    Sub PublicKeyCanBeSetOnlyOnce()
        Dim verifier As New LicenseVerification()
        verifier.SetPublicKey(Key.PublicKeyXML)
        Dim result As Boolean, message As String = Nothing
        Notice.Dismissed(Sub() result = verifier.VerifyLicenseXML(SignedLicense(), message))
        Assert.True(result, message)
        ' A second SetPublicKey call throws a plain Exception carrying this message.
        Assert.Equal("Key can only be set once.", Assert.Throws(Of Exception)(Sub() verifier.SetPublicKey(Key.PublicKeyXML)).Message)
        Dim keyed As New LicenseVerification(Key.PublicKeyXML)
        ' Giving the key to the constructor counts as setting it, so a later SetPublicKey throws
        ' too.
        Assert.Equal("Key can only be set once.", Assert.Throws(Of Exception)(Sub() keyed.SetPublicKey(Key.PublicKeyXML)).Message)
    End Sub

    <Fact>
    Sub DeveloperNoticeShowsThenVerificationGoesOn()
        Dim verifier As New LicenseVerification(Key.PublicKeyXML)
        Dim result As Boolean, message As String = Nothing
        Dim shown As Integer = Notice.Dismissed(Sub() result = verifier.VerifyLicenseXML(SignedLicense(), message))
        ' A count above zero means the notice opened during a single verification, and the result
        ' still holds after it is dismissed.
        Assert.True(shown > 0)
        Assert.True(result, message)
    End Sub

End Class
