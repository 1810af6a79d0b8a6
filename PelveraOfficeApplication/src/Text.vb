
Namespace Text

    Public NotInheritable Class StringFormat
        Private Sub New()
        End Sub

        ''' <summary>Wraps a value in single quotes for SQL text, doubling the quotes inside: it's becomes 'it''s'.</summary>
        Public Shared Function Quotes(ByVal value As Object) As String
            ' Convert.ToString turns Nothing into an empty string, so Nothing gives '' instead of
            ' failing.
            Return "'" & Convert.ToString(value).Replace("'", "''") & "'"
        End Function
    End Class

    ''' <summary>
    ''' Rijndael (AES block size, CBC) encryption of text with a key derived from a pass phrase and
    ''' salt (Rfc2898DeriveBytes, the given iterations and key size in bits). The cipher text is
    ''' Base64.
    ''' </summary>
    Public NotInheritable Class Cryptographer
        Private Sub New()
        End Sub

        Public Shared Function RijndaelEncrypt(ByVal plainText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal iterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
            Using algorithm As RijndaelManaged = CreateAlgorithm(passPhrase, saltValue, iterations, initVector, keySize)
                Using encryptor As ICryptoTransform = algorithm.CreateEncryptor()
                    Dim plainBytes As Byte() = Encoding.UTF8.GetBytes(plainText)
                    ' TransformFinalBlock adds PKCS7 padding up to the 16-byte block, so 5 UTF-8
                    ' bytes become 16 cipher bytes and 24 Base64 characters, and 16 bytes become
                    ' 32.
                    Return Convert.ToBase64String(encryptor.TransformFinalBlock(plainBytes, 0, plainBytes.Length))
                End Using
            End Using
        End Function

        Public Shared Function RijndaelDecrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal iterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
            Using algorithm As RijndaelManaged = CreateAlgorithm(passPhrase, saltValue, iterations, initVector, keySize)
                Using decryptor As ICryptoTransform = algorithm.CreateDecryptor()
                    Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
                    ' Only the same pass phrase, salt, iterations, IV and key size given to
                    ' RijndaelEncrypt undo the cipher; other values usually fail the padding check
                    ' with a CryptographicException.
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length))
                End Using
            End Using
        End Function

        Private Shared Function CreateAlgorithm(ByVal passPhrase As String, ByVal saltValue As String, ByVal iterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As RijndaelManaged
            Dim algorithm As New RijndaelManaged()
            algorithm.Mode = CipherMode.CBC
            algorithm.Padding = PaddingMode.PKCS7
            ' Rfc2898DeriveBytes requires a salt of at least 8 bytes, so saltValue needs 8 or more
            ' ASCII characters.
            Using key As New Rfc2898DeriveBytes(passPhrase, Encoding.ASCII.GetBytes(saltValue), iterations)
                ' keySize is in bits: 256 gives 32 key bytes; Rijndael accepts 128, 192 or 256.
                algorithm.Key = key.GetBytes(keySize \ 8)
            End Using
            ' The IV must match the 16-byte block, so initVector needs exactly 16 ASCII
            ' characters.
            algorithm.IV = Encoding.ASCII.GetBytes(initVector)
            Return algorithm
        End Function
    End Class

End Namespace
