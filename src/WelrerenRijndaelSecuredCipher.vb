Imports System.Security.Cryptography
Imports System.IO
Imports System.Text


''' <summary> This class uses a symmetric key algorithm (Rijndael/AES) to encrypt and 
''' decrypt data. As long as encryption and decryption routines use the same parameters
''' to generate the keys, the keys are guaranteed to be the same. The class uses static 
''' functions with duplicate code to make it easier to demonstrate encryption and 
''' decryption logic. In a real-life application, this may not be the most efficient way of
''' handling encryption, so - as soon as you feel comfortable with it - you may want to redesign
''' this class. </summary>
Public Class Rijndael256

#Region "Intermediary Functions - Set Defaults and respective encrypt/decrypt"
    ' add a keySize.value such as 256, 192, 128 barely use more that 128
    Public Function iEncryptString256Bit(ByVal plainText As String, ByVal passPhrase As String, Optional ByVal saltValue As String = "DSFdsjdrgse6345Z6Rdfsgb534Z6TafsdgSDF5534ESERT4G6fgfhRYXGB", Optional ByVal keySize As Integer = 256, Optional ByVal passwordIterations As Integer = 7321, Optional ByVal initVector As String = "NMH2DKI8780832O3", Optional ByVal hashAlgorithm As String = "SHA1") As String
        ' Forwards every argument unchanged to the shared EncryptString256Bit. Its defaults match
        ' the shared ones, so either entry point with the same passphrase gives the same
        ' ciphertext.
        Return EncryptString256Bit(plainText, passPhrase, saltValue, keySize, passwordIterations, initVector, hashAlgorithm)
    End Function

    ''' <summary>
    ''' Inverse of iEncryptString256Bit. It needs the same passphrase, salt, key size, iteration
    ''' count and IV that produced the text, or the derived key differs and decryption throws or
    ''' yields garbage.
    ''' </summary>
    Public Function iDecryptString256Bit(ByVal cipherText As String, ByVal passPhrase As String, Optional ByVal saltValue As String = "DSFdsjdrgse6345Z6Rdfsgb534Z6TafsdgSDF5534ESERT4G6fgfhRYXGB", Optional ByVal keySize As Integer = 256, Optional ByVal passwordIterations As Integer = 7321, Optional ByVal initVector As String = "NMH2DKI8780832O3", Optional ByVal hashAlgorithm As String = "SHA1") As String
        Return DecryptString256Bit(cipherText, passPhrase, saltValue, keySize, passwordIterations, initVector, hashAlgorithm)
    End Function
    ''' <summary>
    ''' Returns Object: a Base64 String when ReturnBase64String is True, otherwise the raw Byte
    ''' array, so callers must cast to the form they asked for.
    ''' </summary>
    Public Function iEncryptBytes256Bit(ByVal plainBytes() As Byte, ByVal passPhrase As String, Optional ByVal saltValue As String = "DSFdsjdrgse6345Z6Rdfsgb534Z6TafsdgSDF5534ESERT4G6fgfhRYXGB", Optional ByVal keySize As Integer = 256, Optional ByVal passwordIterations As Integer = 7321, Optional ByVal initVector As String = "NMH2DKI8780832O3", Optional ByVal hashAlgorithm As String = "SHA1", Optional ByVal ReturnBase64String As Boolean = True) As Object
        Return EncryptBytes256Bit(plainBytes, passPhrase, saltValue, keySize, passwordIterations, initVector, hashAlgorithm, ReturnBase64String)
    End Function
    ''' <summary>
    ''' Takes the Base64 String form, as produced with ReturnBase64String set to True.
    ''' </summary>
    Public Function iDecryptBytes256Bit(ByVal cipherText As String, ByVal passPhrase As String, Optional ByVal saltValue As String = "DSFdsjdrgse6345Z6Rdfsgb534Z6TafsdgSDF5534ESERT4G6fgfhRYXGB", Optional ByVal keySize As Integer = 256, Optional ByVal passwordIterations As Integer = 7321, Optional ByVal initVector As String = "NMH2DKI8780832O3", Optional ByVal hashAlgorithm As String = "SHA1") As Byte()
        Return DecryptBytes256Bit(cipherText, passPhrase, saltValue, keySize, passwordIterations, initVector, hashAlgorithm)
    End Function
    ''' <summary>
    ''' Takes the raw Byte array form, as produced with ReturnBase64String set to False. Which
    ''' overload runs depends on the type of the first argument.
    ''' </summary>
    Public Function iDecryptBytes256Bit(ByVal cipherBytes() As Byte, ByVal passPhrase As String, Optional ByVal saltValue As String = "DSFdsjdrgse6345Z6Rdfsgb534Z6TafsdgSDF5534ESERT4G6fgfhRYXGB", Optional ByVal keySize As Integer = 256, Optional ByVal passwordIterations As Integer = 7321, Optional ByVal initVector As String = "NMH2DKI8780832O3", Optional ByVal hashAlgorithm As String = "SHA1") As Byte()
        Return DecryptBytes256Bit(cipherBytes, passPhrase, saltValue, keySize, passwordIterations, initVector, hashAlgorithm)
    End Function
#End Region ' Sub / Functions

#Region "Shared EncryptString - DecryptString - Defaults"
    ''' <summary>
    ''' Turns the ASCII IV and salt into bytes, derives the key from the passphrase, encrypts the
    ''' UTF-8 text through a write-mode CryptoStream into memory, and returns the result as Base64.
    ''' </summary>
    Public Shared Function EncryptString256Bit(ByVal plainText As String, ByVal passPhrase As String, Optional ByVal saltValue As String = "DSFdsjdrgse6345Z6Rdfsgb534Z6TafsdgSDF5534ESERT4G6fgfhRYXGB", Optional ByVal keySize As Integer = 256, Optional ByVal passwordIterations As Integer = 7321, Optional ByVal initVector As String = "NMH2DKI8780832O3", Optional ByVal hashAlgorithm As String = "SHA1") As String

        ' Convert our plaintext into a byte array.
        ' Let us assume that plaintext contains UTF8-encoded characters.
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim Derivedpassword As Security.Cryptography.Rfc2898DeriveBytes
        Dim password As Byte()
        Dim plainTextBytes As Byte()

        Dim saltValueBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(saltValue)

        ' UTF-8 encoding lets any Unicode text round-trip, since DecryptString256Bit decodes with
        ' UTF-8 as well.
        plainTextBytes = Encoding.UTF8.GetBytes(plainText)

        ' PBKDF2 is deterministic: the same passphrase, salt bytes and iteration count always
        ' yield the same key bytes, which is what lets the decrypt methods rebuild the key. The
        ' constructor throws if the salt is shorter than 8 bytes.
        Derivedpassword = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)

        ' keySize is in bits. VB's / gives a Double that is converted to the Integer byte count:
        ' 256 / 8 gives 32 key bytes, 192 gives 24 and 128 gives 16, the sizes Rijndael accepts.
        password = Derivedpassword.GetBytes(keySize / 8)

        Dim symmetricKey As New RijndaelManaged
        ' CBC chains each block to the one before it, starting from the IV. The default PKCS7
        ' padding is kept, so the ciphertext is always a multiple of 16 bytes.
        symmetricKey.Mode = CipherMode.CBC

        ' The IV must match the 128-bit block size, so initVector must be 16 ASCII characters, as
        ' the default is. Decryption must use the same IV.
        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(password, initVectorBytes)

        Dim memoryStream As New MemoryStream
        Dim cryptoStream As New CryptoStream(memoryStream,
    encryptor,
    CryptoStreamMode.Write)

        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)

        ' Finish encrypting.
        cryptoStream.FlushFinalBlock()


        ' FlushFinalBlock pads and writes the last block, so reading the buffer before that call
        ' would lose it. For example, 20 plaintext bytes pad to 32 cipher bytes, which become 44
        ' Base64 characters; empty text still yields one 16-byte block.
        Dim cipherTextBytes As Byte() = memoryStream.ToArray()

        memoryStream.Close()
        cryptoStream.Close()

        Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)


        Return cipherText

    End Function

    ''' <summary>
    ''' Reverses EncryptString256Bit: decodes the Base64, rebuilds the key the same way, decrypts
    ''' through a read-mode CryptoStream, then decodes UTF-8 from only the bytes actually produced.
    ''' </summary>
    Public Shared Function DecryptString256Bit(ByVal cipherText As String, ByVal passPhrase As String, Optional ByVal saltValue As String = "DSFdsjdrgse6345Z6Rdfsgb534Z6TafsdgSDF5534ESERT4G6fgfhRYXGB", Optional ByVal keySize As Integer = 256, Optional ByVal passwordIterations As Integer = 7321, Optional ByVal initVector As String = "NMH2DKI8780832O3", Optional ByVal hashAlgorithm As String = "SHA1") As String

        ' Spaces are turned back into '+', which is how a '+' arrives after URL form decoding.
        ' Base64 output never contains spaces, so nothing else changes.
        cipherText = cipherText.Replace(" "c, "+"c)


        Dim initVectorBytes() As Byte
        initVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes As Byte()


        Dim cipherTextBytes() As Byte
        ' Throws FormatException if the text is not valid Base64.
        cipherTextBytes = System.Convert.FromBase64String(cipherText)


        Dim Derivedpassword As Security.Cryptography.Rfc2898DeriveBytes
        Dim password As Byte()

        saltValueBytes = System.Text.Encoding.ASCII.GetBytes(saltValue)


        Derivedpassword = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)

        password = Derivedpassword.GetBytes(keySize / 8)

        Dim symmetricKey As New RijndaelManaged
        symmetricKey.Mode = CipherMode.CBC

        ' A wrong passphrase, salt, iteration count or IV gives a different key. The padding check
        ' on the last block then usually throws CryptographicException during the read, not here.
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(password, initVectorBytes)

        Dim memoryStream As New MemoryStream(cipherTextBytes)

        Dim cryptoStream As New CryptoStream(memoryStream,
        decryptor,
        CryptoStreamMode.Read)


        ' Since at this point we don't know what the size of decrypted data
        ' will be, allocate the buffer long enough to hold ciphertext;
        ' plaintext is never longer than ciphertext.

        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length) {}



        ' The buffer's upper bound is cipherTextBytes.Length, one byte more than the ciphertext,
        ' so it holds all the plaintext. ReadFully returns how many bytes were written: 32 cipher
        ' bytes give a 33-byte buffer and, for example, a count of 20.
        Dim decryptedByteCount = ReadFully(cryptoStream, plainTextBytes)


        memoryStream.Close()
        cryptoStream.Close()

        ' Only the first decryptedByteCount bytes are decoded; the rest of the buffer stays zero.
        Dim plainText As String = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)


        Return plainText
    End Function

    ''' <summary>
    ''' Same steps as EncryptString256Bit, but for raw bytes with no text encoding. A zero-length
    ''' array still yields one padding block.
    ''' </summary>
    Public Shared Function EncryptBytes256Bit(ByVal plainBytes() As Byte,
        ByVal passPhrase As String,
        Optional ByVal saltValue As String = "DSFdsjdrgse6345Z6Rdfsgb534Z6TafsdgSDF5534ESERT4G6fgfhRYXGB",
        Optional ByVal keySize As Integer = 256,
        Optional ByVal passwordIterations As Integer = 7321,
        Optional ByVal initVector As String = "NMH2DKI8780832O3",
        Optional ByVal hashAlgorithm As String = "SHA1",
        Optional ByVal ReturnBase64String As Boolean = True) As Object


        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)


        Dim Derivedpassword As Security.Cryptography.Rfc2898DeriveBytes
        Dim password As Byte()

        Dim saltValueBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(saltValue)


        Derivedpassword = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)

        password = Derivedpassword.GetBytes(keySize / 8)

        Dim symmetricKey As New RijndaelManaged
        symmetricKey.Mode = CipherMode.CBC

        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(password, initVectorBytes)

        Dim memoryStream As New MemoryStream
        Dim cryptoStream As New CryptoStream(memoryStream,
            encryptor,
            CryptoStreamMode.Write)

        cryptoStream.Write(plainBytes, 0, plainBytes.Length)

        cryptoStream.FlushFinalBlock()

        Dim cipherTextBytes As Byte() = memoryStream.ToArray()


        memoryStream.Close()
        cryptoStream.Close()

        Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)


        ' Both forms carry the same ciphertext: the String suits the String overload of
        ' DecryptBytes256Bit, and the Byte array suits its Byte overload.
        If ReturnBase64String Then
            Return cipherText
        Else
            Return cipherTextBytes
        End If
    End Function

    ''' <summary>
    ''' Decodes Base64 ciphertext from EncryptBytes256Bit and returns exactly the original bytes,
    ''' with no text decoding.
    ''' </summary>
    Public Shared Function DecryptBytes256Bit(ByVal cipherText As String,
        ByVal passPhrase As String,
        Optional ByVal saltValue As String = "DSFdsjdrgse6345Z6Rdfsgb534Z6TafsdgSDF5534ESERT4G6fgfhRYXGB",
        Optional ByVal keySize As Integer = 256,
        Optional ByVal passwordIterations As Integer = 7321,
        Optional ByVal initVector As String = "NMH2DKI8780832O3",
        Optional ByVal hashAlgorithm As String = "SHA1") As Byte()

        ' Restores '+' from spaces, as DecryptString256Bit does.
        cipherText = cipherText.Replace(" "c, "+"c)


        Dim initVectorBytes() As Byte
        initVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)

        Dim cipherTextBytes() As Byte
        cipherTextBytes = System.Convert.FromBase64String(cipherText)

        Dim saltValueBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(saltValue)


        Dim Derivedpassword As Security.Cryptography.Rfc2898DeriveBytes
        Dim password As Byte()

        Derivedpassword = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)

        password = Derivedpassword.GetBytes(keySize / 8)


        Dim symmetricKey As New RijndaelManaged
        symmetricKey.Mode = CipherMode.CBC

        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(password, initVectorBytes)

        Dim memoryStream As New MemoryStream(cipherTextBytes)

        Dim cryptoStream As New CryptoStream(memoryStream,
        decryptor,
        CryptoStreamMode.Read)


        ' One byte longer than the ciphertext; PKCS7 padding makes the plaintext 1 to 16 bytes
        ' shorter than the ciphertext, so it always fits.
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length) {}


        Dim decryptedByteCount = ReadFully(cryptoStream, plainTextBytes)


        memoryStream.Close()
        cryptoStream.Close()


        ' Trims the buffer to the decrypted length. An upper bound of -1 gives an empty array when
        ' the count is 0, as for encrypted empty input.
        ReDim Preserve plainTextBytes(decryptedByteCount - 1)


        Return plainTextBytes


    End Function

    ''' <summary>
    ''' Same as the String overload, but takes the ciphertext bytes directly, so there is no Base64
    ''' step and no space replacement.
    ''' </summary>
    Public Shared Function DecryptBytes256Bit(ByVal cipherBytes() As Byte,
        ByVal passPhrase As String,
         Optional ByVal saltValue As String = "DSFdsjdrgse6345Z6Rdfsgb534Z6TafsdgSDF5534ESERT4G6fgfhRYXGB",
        Optional ByVal keySize As Integer = 256,
        Optional ByVal passwordIterations As Integer = 7321,
        Optional ByVal initVector As String = "NMH2DKI8780832O3",
        Optional ByVal hashAlgorithm As String = "SHA1") As Byte()

        Dim initVectorBytes As Byte()
        initVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)

        Dim cipherTextBytes() As Byte
        ' Only the reference is assigned, so the caller's array is what the MemoryStream reads
        ' from.
        cipherTextBytes = cipherBytes


        Dim Derivedpassword As Security.Cryptography.Rfc2898DeriveBytes
        Dim password As Byte()

        Dim saltValueBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(saltValue)

        Derivedpassword = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)

        password = Derivedpassword.GetBytes(keySize / 8)


        Dim symmetricKey As New RijndaelManaged
        symmetricKey.Mode = CipherMode.CBC

        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(password, initVectorBytes)

        Dim memoryStream As New MemoryStream(cipherTextBytes)

        Dim cryptoStream As New CryptoStream(memoryStream,
        decryptor,
        CryptoStreamMode.Read)

        ' Sized one byte above the ciphertext and later trimmed, the same way as in the String
        ' overload.
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length) {}

        Dim decryptedByteCount = ReadFully(cryptoStream, plainTextBytes)


        memoryStream.Close()
        cryptoStream.Close()

        ReDim Preserve plainTextBytes(decryptedByteCount - 1)

        Return plainTextBytes


    End Function

    ' A single Read may return only part of the data: read until the stream ends.
    Private Shared Function ReadFully(ByVal cryptoStream As CryptoStream, ByVal buffer As Byte()) As Integer
        ' total is both the count so far and the write offset, so each Read appends after the
        ' previous one. The loop ends when Read returns 0: at end of stream, or once the buffer is
        ' full because the requested count has reached 0.
        Dim total As Integer = 0
        Dim count As Integer
        Do
            count = cryptoStream.Read(buffer, total, buffer.Length - total)
            total += count
        Loop While count > 0
        ' Never exceeds buffer.Length; callers use it to decode or trim only the filled part.
        Return total
    End Function

#End Region ' shared Functions

End Class
