Imports System.Text
Imports System.Security.Cryptography
Module StringCipher
    Private des As New TripleDESCryptoServiceProvider

    ''' <summary>
    ''' Rotates each letter 13 places within its case and copies everything else unchanged. For
    ''' example, 'z' is index 25, and (25+13) Mod 26 = 12 gives 'm'; applying the function twice
    ''' restores the input.
    ''' </summary>
    Function Rot13(ByVal Input As String) As String
        Dim Result As New StringBuilder()
        For i = 0 To Input.Length - 1
            Dim CurrentChar As Char = Input.Chars(i)
            If Not Char.IsLetter(CurrentChar) Then
                Result.Append(CurrentChar) : Continue For
            End If
            Dim StartIndex As Integer = IIf(Char.IsUpper(CurrentChar), Asc("A"), Asc("a"))
            Dim Index As Integer = (Asc(CurrentChar) - StartIndex + 13) Mod 26
            Result.Append(Chr(Index + StartIndex))
        Next
        Return Result.ToString()
    End Function

    ''' <summary>
    ''' XORs each character code with the key, repeating the key cyclically, so calling it again
    ''' with the same key restores the input. An empty key makes the Mod divide by zero and throw.
    ''' </summary>
    Public Function encryptDecrypt(ByVal input As String, ByVal key_ As String) As String
        Dim cipher As Char() = key_.ToCharArray()
        Dim output As Char() = New Char(input.Length - 1) {}
        For i As Integer = 0 To input.Length - 1
            output(i) = ChrW(AscW(input(i)) Xor AscW(cipher(i Mod cipher.Length)))
        Next
        Return New String(output)
    End Function

    ''' <summary>
    ''' Unlike encryptDecrypt, the key does not cycle: once pass is used up, every later character
    ''' is XORed with its last character. A Nothing input returns an empty string.
    ''' </summary>
    Function XorString(ByVal s As String, Optional ByVal pass As String = "XOR_KEY_PLACEHOLDER", Optional ByVal G4apostHack As Boolean = False) As String
        Dim result As String = ""
        Dim i As Integer
        If s Is Nothing Then
            Return result
        End If
        For i = 0 To s.Length - 1
            If i <= (pass.Length - 1) Then
                result &= Chr(Asc(s.Chars(i)) Xor Asc(pass.Chars(i)))
            Else
                result &= Chr(Asc(s.Chars(i)) Xor Asc(pass(pass.Length - 1)))
            End If
            ' With G4apostHack set, any position where the input or the XOR result is an
            ' apostrophe keeps the original character, and the result is cut to 16 characters.
            If G4apostHack Then
                If result(i) = "'" Or s(i) = "'" Then
                    result = result.Substring(0, result.Length - 1) & s(i)
                End If
            End If
        Next
        If G4apostHack Then
            result = Left(result, 16)
        End If
        Return result
    End Function
End Module
