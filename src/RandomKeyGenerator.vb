Imports System.Text
Imports System.Security.Cryptography

Public Class RandomKeyGenerator
    Private Key_letters, Key_numbers As String
    Private numchars As Integer
    Private arrLetters() As Char
    Private arrNumbers() As Char

    Protected Friend WriteOnly Property KeyLetters() As String
        Set(ByVal Value As String)
            Key_letters = Value
        End Set
    End Property

    Protected Friend WriteOnly Property KeyNumbers() As String
        Set(ByVal Value As String)
            Key_numbers = Value
        End Set
    End Property

    Protected Friend WriteOnly Property KeyChars() As Integer
        Set(ByVal value As Integer)
            numchars = value
        End Set
    End Property

    Public Function Generate() As String
        'first convert the string of letters and numbers
        'into character arrays
        Dim builder As New StringBuilder 'holds generated key.
        Dim index As Short
        ' Get a Character array of all letters
        ' & numbers that can be used in the key
        arrLetters = Key_letters.ToCharArray
        arrNumbers = Key_numbers.ToCharArray

        Dim i As Integer
        Dim rng As RandomNumberGenerator = RandomNumberGenerator.Create
        Dim randomBytes(3) As Byte

        For i = 1 To numchars
            Dim randomValue As Single
            Dim key_char As String

            'get a random number for determining
            'if key character is a letter or number
            rng.GetBytes(randomBytes)
            randomValue = (BitConverter.ToUInt32(randomBytes, 0) >> 8) / 16777216
            index = -1
            If CInt(111 * randomValue) Mod 2 = 0 Then 'char is a letter
                Do While index < 0
                    index = Convert.ToInt16(arrLetters.GetUpperBound(0) * randomValue)
                Loop

                key_char = arrLetters(index)

                'determine if char should be uppercase
                If CInt(index * randomValue * 99) Mod 2 <> 0 Then
                    key_char = (arrLetters(index)).ToString
                    key_char = key_char.ToUpper
                End If

                builder.Append(key_char)
            Else 'char is a number
                Do While index < 0
                    index = Convert.ToInt16((arrNumbers.GetUpperBound(0)) * randomValue)
                Loop
                builder.Append(arrNumbers(index))
            End If
        Next
        Generate = builder.ToString
    End Function

End Class
