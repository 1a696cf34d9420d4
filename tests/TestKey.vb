Friend Module TestKey
    'one small signing key for the tests: a 4096-bit key takes about ten seconds under Mono
    Private ReadOnly m_key As New Lazy(Of LicenseSigningKey)(Function() NewKey())

    Function NewKey() As LicenseSigningKey
        Dim key As New LicenseSigningKey
        key.Create(1024)
        Return key
    End Function

    ReadOnly Property Key As LicenseSigningKey
        Get
            Return m_key.Value
        End Get
    End Property

    Function SignedLicense(Optional ByVal configure As Action(Of License) = Nothing) As String
        Dim lic As New License With {.OwnerName = "Jane Doe", .ProductName = "Tests", .SerialNumber = Guid.NewGuid.ToString}
        If configure IsNot Nothing Then configure(lic)
        Return lic.GenerateSignedLicenseXML(Key)
    End Function

    'verifies through a verifier made as a vendor's program makes it, dismissing the notice
    Function Verify(ByVal xml As String, ByRef message As String, Optional ByRef lic As License = Nothing) As Boolean
        Dim verifier As New LicenseVerification(Key.PublicKeyXML)
        Dim result As Boolean, msg As String = Nothing, found As License = Nothing
        Notice.Dismissed(Sub() result = verifier.VerifyLicenseXML(xml, msg, found))
        message = msg
        lic = found
        Return result
    End Function
End Module
