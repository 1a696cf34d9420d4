Imports ElteBex

''' <summary>
''' Demonstrates the licensing round trip. A 2048-bit signing key signs a 30-day License tied to
''' this machine's hardware ID, the signed XML is written to a temp file, and a LicenseVerification
''' holding only the public key checks it. The owner is then replaced inside the signed XML and the
''' file is checked again, showing how an edit made after signing is reported.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        ' The first command-line argument, if given, names the owner; otherwise a fixed example
        ' name is used.
        Dim owner As String = If(args.Length > 0, args(0), "Example User")

        'the vendor's signing key
        Dim key As New LicenseSigningKey
        key.Create(2048)

        'a licence for this machine, valid for 30 days
        Dim lic As New License
        lic.OwnerName = owner
        lic.ProductName = "Example"
        lic.SerialNumber = Guid.NewGuid.ToString
        lic.HardwareID = HardwareID.ActualHardwareID
        lic.ExpirationDate = Now.AddDays(30)
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, "example-license.xml")
        Dim signed As String = lic.GenerateSignedLicenseXML(key)
        IO.File.WriteAllText(path, signed)

        'the vendor's program checks the file with the public key
        Dim verifier As New LicenseVerification(key.PublicKeyXML)
        Dim message As String = Nothing
        Dim found As License = Nothing
        If verifier.VerifyLicenseFile(path, message, found) Then
            Console.WriteLine("Licence valid for " & found.OwnerName)
        Else
            Console.WriteLine("Licence invalid: " & message)
        End If

        'a copy whose owner was changed
        IO.File.WriteAllText(path, signed.Replace("<OwnerName>" & Security.SecurityElement.Escape(owner) & "</OwnerName>", "<OwnerName>Someone Else</OwnerName>"))
        If verifier.VerifyLicenseFile(path, message) Then
            Console.WriteLine("Changed copy valid")
        Else
            Console.WriteLine("Changed copy invalid: " & message)
        End If
    End Sub

End Module
