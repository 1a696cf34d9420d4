Imports System.Text
Imports System.Security.Cryptography
''' <summary>
''' Wraps one RSA key pair. License uses it as the signing key, and LicenseVerification uses it with
''' only the public half loaded to check signatures.
''' </summary>
Public Class LicenseSigningKey
    Private m_rsa As RSACryptoServiceProvider
    Private m_sha1 As SHA1
    Public Sub New()
        ' Every instance starts with a freshly generated 4096-bit pair; LoadFile, LoadXMLKey and
        ' Create replace it.
        m_rsa = New RSACryptoServiceProvider(4096)
        m_sha1 = New SHA1()
    End Sub

    Public ReadOnly Property Provider() As RSACryptoServiceProvider
        Get
            Provider = m_rsa
        End Get
    End Property

    Public ReadOnly Property PrivateKeyXML() As String
        Get
            ' Includes the private parameters, so this fails when only a public key has been
            ' loaded.
            PrivateKeyXML = m_rsa.ToXmlString(True)
        End Get
    End Property

    Public ReadOnly Property PublicKeyXML() As String
        Get
            ' Public parameters only. LicenseVerification compares this text with
            ' DeveloperLicense.AuthorPublicKey.
            PublicKeyXML = m_rsa.ToXmlString(False)
        End Get
    End Property

    Public ReadOnly Property PrivateKeyBytes() As Byte()
        Get
            ' The key XML is Base64 inside plain tags, so ASCII encodes it without loss; LoadFile
            ' decodes with ASCII to match.
            Return Encoding.ASCII.GetBytes(PrivateKeyXML)
        End Get
    End Property

    Public ReadOnly Property PublicKeyHash() As String
        Get
            PublicKeyHash = m_sha1.hashOfString(PublicKeyXML)
        End Get
    End Property

    Public ReadOnly Property PrivateKeyHash() As String
        Get
            PrivateKeyHash = m_sha1.hashOfString(PrivateKeyXML)
        End Get
    End Property

    ''' <summary>
    ''' An empty password means the file holds plain key XML. Otherwise it is decrypted with the
    ''' same fixed extra arguments SaveFile passes, and the two calls must keep identical arguments
    ''' or the read fails.
    ''' </summary>
    Public Sub LoadFile(ByVal strPath As String, Optional ByVal EncryptionPassword As String = "")

        Dim bytes As Byte() = My.Computer.FileSystem.ReadAllBytes(strPath)
        If EncryptionPassword <> "" Then
            Dim dbytes As Byte() = Rijndael256.DecryptBytes256Bit(bytes, EncryptionPassword, "<SALT_PLACEHOLDER>", 256, 7321, "NMH2DKI8780832O3", "<PARAMETER_PLACEHOLDER_2>")
            Dim strXML As String = Encoding.ASCII.GetString(dbytes)
            m_rsa.FromXmlString(strXML)
        Else
            Dim XMLString As String = Encoding.ASCII.GetString(bytes)
            m_rsa.FromXmlString(XMLString)
        End If
    End Sub
    ''' <summary>
    ''' Always writes the private key, replacing any existing file because append is False.
    ''' </summary>
    Public Sub SaveFile(ByVal strPath As String, Optional ByVal EncryptionPassword As String = "")
        If EncryptionPassword <> "" Then
            Dim bytes As Byte() = Rijndael256.EncryptBytes256Bit(PrivateKeyBytes, EncryptionPassword, "<SALT_PLACEHOLDER>", 256, 7321, "NMH2DKI8780832O3", "<PARAMETER_PLACEHOLDER_2>", False)
            My.Computer.FileSystem.WriteAllBytes(strPath, bytes, False)
        Else
            My.Computer.FileSystem.WriteAllBytes(strPath, PrivateKeyBytes, False)
        End If
    End Sub
    Public Sub LoadXMLKey(ByVal strXMLKey As String)
        ' Accepts either a public-only or a full key XML; verifiers load only the public part.
        m_rsa.FromXmlString(strXMLKey)
    End Sub
    Public Sub Create(Optional ByVal KeySize As Integer = 4096)
        ' Replaces the provider object itself. Any key not saved is lost, and Provider references
        ' taken earlier still point to the old object.
        m_rsa = New RSACryptoServiceProvider(KeySize)
    End Sub
End Class
