Imports System.Xml
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.IO

Public Class LicenseVerification
    Private m_lkey As LicenseSigningKey
    ''' <summary>
    ''' One-shot flag: once a public key is loaded, SetPublicKey refuses to load another.
    ''' </summary>
    Private m_allowsettingkey As Boolean
    ''' <summary>
    ''' Keeps the random key generated by LicenseSigningKey until SetPublicKey is called; signatures
    ''' checked before then are tested against that random key.
    ''' </summary>
    Public Sub New()
        m_lkey = New LicenseSigningKey
        m_allowsettingkey = True

    End Sub
    Public Sub New(ByVal AuthorPublicKeyXML As String)

        m_lkey = New LicenseSigningKey
        m_allowsettingkey = True
        ' The flag is closed right after loading, so a later SetPublicKey throws.
        m_lkey.LoadXMLKey(AuthorPublicKeyXML)
        m_allowsettingkey = False
    End Sub
    Public Sub SetPublicKey(ByVal AuthorPublicKeyXML As String)
        If m_allowsettingkey = True Then
            m_lkey.LoadXMLKey(AuthorPublicKeyXML)
            m_allowsettingkey = False
        Else
            Throw New Exception("Key can only be set once.")
        End If
    End Sub
    ''' <summary>
    ''' Reads the file as text and delegates to VerifyLicenseXML. ErrorMessage and LicenseObject are
    ''' ByRef outputs.
    ''' </summary>
    Public Function VerifyLicenseFile(ByVal strPath As String, Optional ByRef ErrorMessage As String = Nothing, Optional ByRef LicenseObject As License = Nothing) As Boolean

        If File.Exists(strPath) Then
            Dim strXML As String = My.Computer.FileSystem.ReadAllText(strPath)
            If VerifyLicenseXML(strXML, ErrorMessage, LicenseObject) = True Then
                Return (True)
            Else
                Return (False)
            End If
        Else
            ' For a missing file, runs the same developer-license check as IVerifyLicenseXML
            ' before reporting the error. The modal frmDemo only pauses execution and never
            ' changes the result.
            If m_lkey.PublicKeyXML <> DeveloperLicense.AuthorPublicKey Then
                'verify developer license
                If DeveloperLicense.ValidateDeveloperLicense = False Then
                    Dim demo As New frmDemo
                    demo.ShowDialog()
                End If
            End If
            ErrorMessage = "File does not exist."
            Return (False)
        End If


    End Function
    Public Function VerifyLicenseXML(ByVal strXML As String, Optional ByRef ErrorMessage As String = Nothing, Optional ByRef LicenseObject As License = Nothing) As Boolean
        If IVerifyLicenseXML(strXML, ErrorMessage, LicenseObject) = True Then
            Return True
        Else
            Return (False)
        End If
    End Function

    ''' <summary>
    ''' Order of steps: developer-license check, deserialize, signature, expiry, hardware ID. Any
    ''' exception is turned into a False result with its message.
    ''' </summary>
    Private Function IVerifyLicenseXML(ByVal strXML As String, ByRef ErrorMessage As String, ByRef LicenseObject As License) As Boolean
        Try
            'first we verify the developer license (if needed)
            If m_lkey.PublicKeyXML <> DeveloperLicense.AuthorPublicKey Then
                'verify developer license
                If DeveloperLicense.ValidateDeveloperLicense = False Then
                    Dim demo As New frmDemo
                    demo.ShowDialog()
                End If
            End If

            'get the license object
            LicenseObject = License.DeserializeXML(strXML)
            ' LicenseObject is assigned before the signature check, so the caller's ByRef variable
            ' holds the parsed license even when a later step returns False.
            If LicenseObject Is Nothing Then
                ErrorMessage = "Invalid License object passed"
                Return (False)
            End If

            Dim xmlDoc As New XmlDocument
            xmlDoc.PreserveWhitespace = True
            ' Without a resolver, loading the document does not fetch external resources.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(strXML)

            Dim signedDocument As New SignedXml(xmlDoc)
            Dim nodelist As XmlNodeList

            ' Only the first Signature element in the XML-DSig namespace is used. If there is
            ' none, nodelist(0) is Nothing, LoadXml throws, and the catch reports "Error
            ' Validating License".
            nodelist = xmlDoc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
            signedDocument.LoadXml(CType(nodelist(0), XmlElement))

            ' Recomputes the digest over the document minus the Signature element and verifies it
            ' with the loaded public key.
            If signedDocument.CheckSignature(m_lkey.Provider) = True Then
                If CheckLicenseStatus(LicenseObject, strXML) = True Then
                    If LicenseObject.HardwareID <> String.Empty Then
                        ' A substring match, so a HardwareID listing several machines accepts any
                        ' of them.
                        If LicenseObject.HardwareID.Contains(ElteBex.HardwareID.ActualHardwareID) = True Then
                            Return (True)
                        Else
                            ErrorMessage = "HardwareID Violation"
                            Return (False)
                        End If
                    Else
                        Return (True)
                    End If
                Else
                    ' The same message covers an already-recorded expired hash and, for
                    ' online-only licenses, a failed time lookup.
                    ErrorMessage = "License Expired."
                    Return (False)
                End If
            Else
                'signature invalid
                ErrorMessage = "Signature invalid or document has been tampered."
                Return (False)
            End If
        Catch ex As Exception
            ErrorMessage = "Error Validating License: " & ex.Message
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' The hash covers the whole signed XML, signature included. Once a license is found expired,
    ''' its hash is stored in the registry, and it is rejected from then on even if the clock later
    ''' reads an earlier time.
    ''' </summary>
    Private Function CheckLicenseStatus(ByVal LicenseObject As License, ByVal LicenseXML As String) As Boolean
        If LicenseObject.ExpirationDate <> Nothing Then
            Dim sh1 As New SHA1
            Dim hashString As String = sh1.hashOfString(LicenseXML)
            If CheckHashExists(hashString) = False Then
                Return (False)
            Else
                If LicenseObject.ExpirationCheckOnlineOnly <> True Then
                    'first try the net otherwise use local time
                    Dim nistime As DateTime
                    Try
                        nistime = NetworkTime.GetNetworkTime
                    Catch ex As Exception
                        nistime = NetworkTime.TryGetNetworkTime
                    End Try

                    ' The comparison is strict: a license whose ExpirationDate equals the fetched
                    ' time still passes.
                    If LicenseObject.ExpirationDate < nistime Then
                        SetHashExpired(hashString)
                        Return (False)
                    Else
                        Return (True)
                    End If
                Else
                    'expiration check ONLINE ONLY so try to get online time or return false
                    Try

                        Dim nistime As DateTime = NetworkTime.GetNetworkTime

                        If LicenseObject.ExpirationDate < nistime Then
                            SetHashExpired(hashString)
                            Return (False)
                        Else
                            Return (True)
                        End If

                    Catch ex As Exception
                        ' A failed lookup rejects the license without recording its hash, so it
                        ' can pass again once the network time is available.
                        Return (False)
                    End Try
                End If
            End If
        Else
            'no expiration date set
            Return (True)
        End If
    End Function
    ''' <summary>
    ''' True means no value is stored under this hash, that is, the license has not been marked
    ''' expired.
    ''' </summary>
    Private Function CheckHashExists(ByVal strHash As String) As Boolean
        ' If the key is missing, GetValue returns Nothing, and in VB Nothing compares equal to
        ' String.Empty, so a missing key also counts as unmarked.
        Dim strValue As String = My.Computer.Registry.GetValue(DeveloperLicense.RegDir, strHash, String.Empty)

        If strValue <> String.Empty Then
            Return (False)
        Else
            Return (True)
        End If
    End Function
    Private Sub SetHashExpired(ByVal strHash As String)
        ' Only that the stored value is non-empty matters to CheckHashExists; its random content
        ' is never read back.
        My.Computer.Registry.SetValue(DeveloperLicense.RegDir, strHash, CreateRandomValueString(10))
    End Sub
#Region "Set Random Value"
    ''' <summary>
    ''' strid sets the length of the generated string, for example 10 when called from
    ''' SetHashExpired; the result is uppercased before it is returned.
    ''' </summary>
    Private Function CreateRandomValueString(ByVal strid As Integer) As String
        Dim generator As New RandomKeyGenerator()
        Dim str As String = String.Empty
        generator.KeyLetters() = "ABCDEFGHIJKLMNOPQRSTUVWXYZ123456789"
        generator.KeyNumbers() = "1234567890"
        generator.KeyChars = strid

        str = generator.Generate()
        Dim newstring As String = (str.ToUpper)
        Return (newstring)
    End Function
#End Region
End Class
