Imports System.Text
Imports System.Security.Cryptography
Imports System.IO


Public Class SHA1
    Implements IHash


#Region "Interface"

    ''' <summary>
    ''' Returns the SHA-1 digest of the file's bytes as 40 lowercase hex characters. Returns an
    ''' empty string when the path does not name an existing file. ComputeHash reads the stream to
    ''' its end before the stream is closed.
    ''' </summary>
    Public Function hashOfFile(ByVal fileToHash As String) As String Implements IHash.hashOfFile

        Dim SHA As New SHA1CryptoServiceProvider
        Dim fileStream As FileStream
        Dim FileHash As String

        Dim bytes As Byte()

        FileHash = String.Empty

        If File.Exists(fileToHash) Then
            fileStream = New FileStream(fileToHash, FileMode.Open, FileAccess.Read)

            bytes = SHA.ComputeHash(fileStream)
            fileStream.Close()
            FileHash = getHash(bytes)
        End If

        Return FileHash

    End Function

    ''' <summary>
    ''' Characters outside ASCII are encoded as '?' before hashing, so such strings hash as if they
    ''' held '?'. The hex output has the same format as getHash.
    ''' </summary>
    Public Function hashOfString(ByVal stringToHash As String) As String Implements IHash.hashOfString
        Dim SHA As New SHA1CryptoServiceProvider

        Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(stringToHash)

        bytes = SHA.ComputeHash(bytes)

        Dim stringHash As String = String.Empty

        For Each b As Byte In bytes
            stringHash += b.ToString("x2")
        Next
        Return stringHash

    End Function

    ''' <summary>
    ''' Each byte becomes two hex digits, so a capacity of twice the byte count fits exactly: 20
    ''' SHA-1 bytes give 40 characters.
    ''' </summary>
    Private Function getHash(ByVal bytes() As Byte) As String
        Dim builder As New StringBuilder(bytes.Length * 2)

        For i As Integer = 0 To bytes.Length - 1
            builder.Append(bytes(i).ToString("x2"))
        Next i

        Return builder.ToString().ToLower
    End Function

#End Region

    Private Interface IHash
        Function hashOfString(ByVal stringToHash As String) As String
        Function hashOfFile(ByVal filetoHash As String) As String

    End Interface
End Class
