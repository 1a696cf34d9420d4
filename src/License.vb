Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.IO

''' <summary>
''' Holds the license fields as public read/write properties, and XmlSerializer writes exactly these
''' properties. The XML produced from them is what gets signed and then checked in
''' LicenseVerification. Renaming a property therefore changes the element names, and a license
''' signed under the old names no longer carries that value when it is read back.
''' </summary>
<Serializable()> _
Public Class License
    Private strOwnerName As String = String.Empty
    Private strSerialNumber As String = String.Empty
    Private strRestrictions As String = String.Empty
    ''' <summary>
    ''' An empty string means the license is not bound to a machine; IVerifyLicenseXML only runs the
    ''' hardware check when this is not String.Empty.
    ''' </summary>
    Private strHardwareID As String = String.Empty
    Private strLicenseInfo1 As String = String.Empty
    Private strLicenseInfo2 As String = String.Empty
    Private strLicenseInfo3 As String = String.Empty
    Private strProductName As String = String.Empty
    ''' <summary>
    ''' Nothing here is the default DateTime value. CheckLicenseStatus treats that value as "no
    ''' expiry", so a license whose date is never set is never checked for expiration.
    ''' </summary>
    Private objExpirationDate As DateTime = Nothing
    ''' <summary>
    ''' When True, CheckLicenseStatus judges expiry only against NetworkTime.GetNetworkTime and
    ''' rejects the license if that call throws. When False, it falls back to
    ''' NetworkTime.TryGetNetworkTime.
    ''' </summary>
    Private blnExpirationCheckOnlineOnly As Boolean = False

    Public Property ProductName() As String
        Get
            Return strProductName
        End Get
        Set(ByVal value As String)
            strProductName = value
        End Set
    End Property

    Public Property OwnerName() As String
        Get
            Return strOwnerName
        End Get
        Set(ByVal value As String)
            strOwnerName = value
        End Set
    End Property
    Public Property SerialNumber() As String
        Get
            Return strSerialNumber
        End Get
        Set(ByVal value As String)
            strSerialNumber = value
        End Set
    End Property
    Public Property ExpirationDate() As DateTime
        Get
            Return objExpirationDate
        End Get
        Set(ByVal value As DateTime)
            objExpirationDate = value
        End Set
    End Property
    Public Property ExpirationCheckOnlineOnly() As Boolean
        Get
            Return blnExpirationCheckOnlineOnly
        End Get
        Set(ByVal value As Boolean)
            blnExpirationCheckOnlineOnly = value
        End Set
    End Property
    Public Property Restrictions() As String
        Get
            Return strRestrictions
        End Get
        Set(ByVal value As String)
            strRestrictions = value
        End Set
    End Property
    ''' <summary>
    ''' Verification passes when this string contains the current machine's ID as a substring, so
    ''' one license can list several IDs in a single value.
    ''' </summary>
    Public Property HardwareID() As String
        Get
            Return strHardwareID
        End Get
        Set(ByVal value As String)
            strHardwareID = value
        End Set
    End Property

    Public Property LicenseInfo1() As String
        Get
            Return strLicenseInfo1
        End Get
        Set(ByVal value As String)
            strLicenseInfo1 = value
        End Set
    End Property
    Public Property LicenseInfo2() As String
        Get
            Return strLicenseInfo2
        End Get
        Set(ByVal value As String)
            strLicenseInfo2 = value
        End Set
    End Property
    Public Property LicenseInfo3() As String
        Get
            Return strLicenseInfo3
        End Get
        Set(ByVal value As String)
            strLicenseInfo3 = value
        End Set
    End Property

    ''' <summary>
    ''' Serializes the current object into a StringWriter, with the XML declaration XmlSerializer
    ''' emits. The trimmed text is the exact input that iGeneratedSignedLicenseXML loads and signs.
    ''' </summary>
    Public Function GenerateXML() As String
        Dim writer As New StringWriter
        Dim xmlserial As New XmlSerializer(GetType(License))
        xmlserial.Serialize(writer, Me)
        Return writer.ToString.Trim
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing on any failure, such as malformed XML or a different
    ''' root element, so callers must test the result. XmlSerializer skips unknown child elements,
    ''' which lets a signed license with its appended Signature element still deserialize.
    ''' </summary>
    Public Shared Function DeserializeXML(ByVal strXML As String) As License
        Dim ly As License
        Try
            Dim reader As New StringReader(strXML)
            Dim xmlserial As New XmlSerializer(GetType(License))
            ly = CType(xmlserial.Deserialize(reader), License)
            reader.Close()
            Return ly
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Works the same as the shared DeserializeXML: it ignores the instance it is called on and
    ''' returns a new License, or Nothing on failure.
    ''' </summary>
    Public Function iDeserializeXML(ByVal strXML As String) As License
        Dim ly As License
        Try
            Dim reader As New StringReader(strXML)
            Dim xmlserial As New XmlSerializer(GetType(License))
            ly = CType(xmlserial.Deserialize(reader), License)
            reader.Close()
            Return ly
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Both public names forward to the same private routine, so either produces an identical
    ''' signed document.
    ''' </summary>
    Public Function GenerateSignedLicenseXML(ByVal lkey As LicenseSigningKey) As String
        Return (iGeneratedSignedLicenseXML(lkey))
    End Function
    Public Function GeneratedSignedLicenseXML(ByVal lkey As LicenseSigningKey) As String
        Return (iGeneratedSignedLicenseXML(lkey))
    End Function
    ''' <summary>
    ''' Builds an enveloped XML-DSig signature: serialize, sign the whole document with the RSA key
    ''' from lkey, append the Signature element under the root, then drop the declaration.
    ''' </summary>
    Private Function iGeneratedSignedLicenseXML(ByVal lkey As LicenseSigningKey) As String
        Dim xmlDoc As New XmlDocument()
        ' Whitespace is kept so the digest covers the text as serialized; IVerifyLicenseXML also
        ' loads with PreserveWhitespace, and the two must agree for the digest to match.
        xmlDoc.PreserveWhitespace = True
        xmlDoc.LoadXml(Me.GenerateXML)
        ' Create a SignedXml object.
        Dim signedDocument As New SignedXml(xmlDoc)
        ' Add the key to the SignedXml document.
        signedDocument.SigningKey = lkey.Provider

        Dim docReference As Reference = New Reference
        ' An empty Uri makes the reference cover the whole containing document rather than a
        ' single element.
        docReference.Uri = String.Empty
        'set transform
        Dim tr As New XmlDsigC14NTransform
        ' Canonical XML gives a stable byte form for hashing; it omits the XML declaration, which
        ' is why removing the declaration later does not break the signature.
        docReference.AddTransform(tr)

        Dim tre As New XmlDsigEnvelopedSignatureTransform
        ' Excludes the Signature element itself from the digest, so appending it to the document
        ' after signing leaves the digest valid at verification time.
        docReference.AddTransform(tre)

        signedDocument.AddReference(docReference)

        ' Needs SigningKey and the reference in place first; it computes the digest and the RSA
        ' signature value that GetXml then returns.
        signedDocument.ComputeSignature()

        Dim xmlDigitalSignature As XmlElement = signedDocument.GetXml()

        ' Append the element to the XML document.
        xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xmlDigitalSignature, True))

        ' Runs after signing; by the canonicalization rule above, removing the declaration changes
        ' nothing that was hashed.
        If TypeOf xmlDoc.FirstChild Is XmlDeclaration Then
            'remove xml declaration
            xmlDoc.RemoveChild(xmlDoc.FirstChild)
        End If
        Return xmlDoc.OuterXml.Trim
    End Function

End Class
