Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Public Class NetworkTime
    '*********************************************************************************************
    'These methods obtain the current UTC from the nist-time-servers.
    '*********************************************************************************************

#Region "Public Methods"
    Public Function iTryGetNeworkTime() As DateTime
        Return (NetworkTime.TryGetNetworkTime)
    End Function
    Public Function iGetNetworkTime(Optional ByVal ntpServer As String = "time.windows.com") As DateTime
        Return (GetNetworkTime(ntpServer))
    End Function
    Public Shared Function TryGetNetworkTime() As DateTime
        '*********************************************************************************************
        'tries to get the network time from a time server.  if time.nist.gov doesn't respond
        'it tries time-nw.nist.gov.  if both of those arent working it returns local non network time
        '*********************************************************************************************
        Dim ETime As DateTime
        Try
            ETime = GetNetworkTime("time.nist.gov")
        Catch ex As Exception
            Try
                ETime = GetNetworkTime("time-nw.nist.gov")
            Catch ex2 As Exception
                'internet time failed
                ETime = Now
            End Try
        End Try
        Return (ETime)
    End Function
    Public Shared Function GetNetworkTime(Optional ByVal ntpServer As String = "time.windows.com") As DateTime
        '*********************************************************************************************
        'The default value (time.windows.com) gets a signed date from two web servers.  any other
        'server is queried over NTP.  time.nist.gov provides an Anycast address that's designed to route you to
        'the nearest Internet time server in the time.nist.gov domain.  note that there are also
        'region-based domains (time-a.nist.gov or time-nw.nist.gov).  However those will cause TryGetNetworkTime()
        'to fail more often
        '*********************************************************************************************

        If ntpServer = "time.windows.com" Then
            Return (GetWindowsNetworkTime)
        Else
            Return (GetUNIXNetworkTime(ntpServer))
        End If
    End Function
    Private Shared Function GetWindowsNetworkTime() As DateTime
        Dim clnt As New WebClient
        Dim ntp1 As String = clnt.DownloadString("http://www.licensing-time.example/netlicensing/c/time.php")
        Dim ntp2 As String = clnt.DownloadString("http://cdn.licensing-time.example/licensing_library/time.php")
        Dim signeddate1 As New SignedDate
        Dim signeddate2 As New SignedDate
        Dim r1 As Boolean = VerifySignedDate(ntp1, signeddate1)
        Dim r2 As Boolean = VerifySignedDate(ntp2, signeddate2)
        If r1 = True And r2 = True Then
            Dim span As TimeSpan = signeddate2.ActualDate - signeddate1.ActualDate
            If span.TotalSeconds < 120 And span.TotalSeconds > (-120) Then
                Return (signeddate1.ActualDate)
            Else
                Throw (New Exception("Dates did not verify"))
            End If
        Else
            Throw (New Exception("Dates did not verify"))
        End If
    End Function

    Private Shared Function VerifySignedDate(strXMLDoc As String, ByRef NTPObject As SignedDate) As Boolean

        Dim NTP As SignedDate = DeserializeXML(Of SignedDate)(strXMLDoc)

        If NTP Is Nothing Then
            Throw New Exception("Invalid NTP data passed")
        End If

        Dim lkey As New LicenseSigningKey
        lkey.LoadXMLKey(DeveloperLicense.AuthorPublicKey)

        Dim xmlDoc As New XmlDocument
        xmlDoc.PreserveWhitespace = True
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(strXMLDoc)

        Dim signedDocument As New SignedXml(xmlDoc)
        Dim nodelist As XmlNodeList

        nodelist = xmlDoc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
        signedDocument.LoadXml(CType(nodelist(0), XmlElement))

        If signedDocument.CheckSignature(lkey.Provider) = True Then
            NTPObject = NTP
            Return (True)
        Else
            Return (False)
        End If

    End Function

    Private Shared Function SerializeXML(Of T)(ByVal iClass As T) As String
        'this serializes the object to xml (no signature meta-data included)
        Dim serializer As New XmlSerializer(iClass.GetType)
        Dim mstream As New MemoryStream()
        Dim txtWriter As New StreamWriter(mstream)
        serializer.Serialize(txtWriter, iClass)

        mstream.Position = 0

        Dim txtReader As New StreamReader(mstream)

        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(txtReader)

        Dim xstring As String = xmlDoc.OuterXml

        Return xstring
    End Function

    Private Shared Function DeserializeXML(Of T)(ByVal strXML As String) As T
        Dim serializer As New XmlSerializer(GetType(T))
        Dim reader As New XmlTextReader(New StringReader(strXML))
        reader.XmlResolver = Nothing

        If serializer.CanDeserialize(reader) Then
            Dim licenseObjAsObj As Object = DirectCast(serializer.Deserialize(reader), T)
            reader.Close()
            Return CType(licenseObjAsObj, T)
        Else
            Dim generic As T = Nothing
            Return (generic)
        End If

    End Function

    Private Shared Function GetUNIXNetworkTime(ByVal ntpServer As String) As DateTime
        ' Create an instance of the Byte array used as input / output buffer.
        Dim byteArray(47) As Byte
        ' The first four bits are the Mode & VN flags.
        ' Represents Mode 3 (Client) and VN = 3 in binary.
        byteArray(0) = &H1B
        ' Resolve the IP Addresses of the ntpServer sent by the user.
        Dim ipEndPointAddresses As System.Net.IPAddress() = System.Net.Dns.GetHostEntry(ntpServer).AddressList
        ' Create a new endpoint for the NTP Server.
        Dim serverEndPoint As System.Net.IPEndPoint = New System.Net.IPEndPoint(ipEndPointAddresses(0), 123)
        ' Create the socket.
        Dim clientSocket As New System.Net.Sockets.Socket(serverEndPoint.AddressFamily, System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp)
        Try
            ' Connect to the endpoint.
            clientSocket.Connect(serverEndPoint)
            ' Set the ReceiveTimeout.
            clientSocket.ReceiveTimeout = 5000
            ' Send the 48 bytes input byte to the Socket.
            clientSocket.Send(byteArray)
            ' Receive the 48 bytes output byte from the Socket.
            clientSocket.Receive(byteArray)
        Finally
            ' Close the Socket.
            clientSocket.Close()
        End Try
        ' Seconds (32 bits) from System.Byte[(Int32)40,(Int32)41, (Int32)42, (Int32)43]
        Dim intPart As UInt64 = BitConverter.ToUInt32(byteArray, 40)
        ' Seconds Fraction (32 bits) from System.Byte[(Int32)44,(Int32)45, (Int32)46, (Int32)47]
        Dim fractPart As UInt64 = BitConverter.ToUInt32(byteArray, 44)
        ' Little Endian... Swap the latest bits.
        intPart = SwapBytes(intPart)
        fractPart = SwapBytes(fractPart)
        ' Calculate the time.
        Dim milliseconds As Decimal = ((intPart * CDec(1000)) + ((fractPart * CDec(1000)) / CDec(&H100000000)))
        ' Obtain the time.
        Dim networkDateTime As New System.DateTime(1900, 1, 1, 0, 0, 0, System.DateTimeKind.Utc)
        Dim result As DateTime = networkDateTime.AddMilliseconds(CLng(milliseconds))
        If VerifyNTPTime(ntpServer, result) = False Then
            Throw New Exception("Time server did not verify.  This indicates that GetNetworkTime may have been hijacked by a man-in-the-middle attack.")
        End If
        ' returns network utc time.
        Dim t As DateTime = result
        GetUNIXNetworkTime = (t.ToLocalTime)
    End Function
    Private Shared Function VerifyNTPTime(NTPServer As String, NTPTime As DateTime) As Boolean
        'this function verifies that the network time server is in fact giving us the
        'correct time.  if an attacker manipulated our DNS and DNS for the replacement server
        'then got to our GetNetworkTime function before we did, then the attacker could make GetNetworkTime()
        'return a false time.  this function verifies that the attacker didnt do this.
        If NTPServer.ToLower = "time.nist.gov" Or NTPServer.ToLower = "time-nw.nist.gov" Then
            Dim ip As String = GetIPfromdomain(NTPServer)
            If CheckIPinRange(ip, "98.0.0.0", "127.255.255.255") = True Then
                Return (False)
            End If
            If CheckIPinRange(ip, "172.16.0.0", "172.31.255.255") = True Then
                Return (False)
            End If
            If CheckIPinRange(ip, "192.168.0.0", "192.168.255.255") = True Then
                Return (False)
            End If
            If ip.StartsWith("10.") Then
                Return (False)
            End If
            Return (True)
        Else
            Return (True)
        End If
    End Function
    Private Shared Function GetIPfromdomain(domain As String) As String
        Dim ipEntry As IPHostEntry
        ipEntry = Dns.GetHostEntry(domain)
        Dim addr() As IPAddress = ipEntry.AddressList
        Dim strIP As String = addr(0).ToString
        Return (strIP)
    End Function
    Private Shared Function CheckIPinRange(rootip As String, startip As String, endip As String) As Boolean
        Dim SIP As System.Net.IPAddress = System.Net.IPAddress.Parse(startip)
        Dim EIP As System.Net.IPAddress = System.Net.IPAddress.Parse(endip)
        Dim RIP As System.Net.IPAddress = System.Net.IPAddress.Parse(rootip)
        Dim bytesST As Byte() = SIP.GetAddressBytes()
        Dim bytesEN As Byte() = EIP.GetAddressBytes()
        Dim bytesRT As Byte() = RIP.GetAddressBytes()
        Array.Reverse(bytesST)
        Array.Reverse(bytesEN)
        Array.Reverse(bytesRT)
        Dim startAdd As UInt32 = BitConverter.ToUInt32(bytesST, 0)
        Dim endAdd As UInt32 = BitConverter.ToUInt32(bytesEN, 0)
        Dim IPtoCheck As UInt32 = BitConverter.ToUInt32(bytesRT, 0)

        If IPtoCheck < startAdd OrElse IPtoCheck > endAdd Then
            Return (False)
        Else
            Return (True)
        End If
    End Function
#End Region
#Region "Private Methods"
    Private Shared Function SwapBytes(ByVal x As UInt64) As UInt32
        ' Swap the bytes (LittleEndian).
        SwapBytes = ((x And &HFF) << 24) + ((x And &HFF00) << 8) + ((x And &HFF0000) >> 8) + ((x And &HFF000000UI) >> 24)
    End Function
    Private Shared Function ConvertDate(date1 As Date) As String
        Dim strConcat As String = date1.Year & "-" & date1.Month & "-" & date1.Day & "-" & date1.Hour & "-" & date1.Minute & "-" & date1.Second
        Return (strConcat)
    End Function

    Private Shared Function ConvertString(datestring As String) As DateTime
        Dim parts() As String = datestring.Split("-"c)
        If parts.Length >= 6 Then
            Dim dateValue As New DateTime(CInt(parts(0)), CInt(parts(1)), CInt(parts(2)), CInt(parts(3)), CInt(parts(4)), CInt(parts(5)))
            Return (dateValue)
        Else
            If parts.Length >= 3 Then
                Dim dateValue As New DateTime(CInt(parts(0)), CInt(parts(1)), CInt(parts(2)), 0, 0, 0)
                Return (dateValue)
            Else
                Throw (New Exception("insufficient date components"))
            End If
        End If
    End Function
#End Region
#Region "Serialization / Deserialization"

    <Serializable()> _
    Public Class SignedDate
        Private dtActualDate As Date

        Public Property ActualDate As DateTime
            Get
                Return (dtActualDate)
            End Get
            Set(value As DateTime)
                dtActualDate = value
            End Set
        End Property


    End Class
#End Region
End Class
