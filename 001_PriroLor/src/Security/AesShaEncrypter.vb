Imports System.Security.Cryptography
Imports PriroLor.Util.Data

Namespace Security
''' <summary>
''' The three GUIDs match ClassId, InterfaceId and EventsId below; ComClass uses them to expose the
''' class to COM, so a change to one must be made in both places.
''' </summary>
<Global.Microsoft.VisualBasic.ComClass("72721bab-262a-43e0-ab05-2c7caffdb81b", "844f60f2-1759-45e9-9bbf-6c106ef96438", "8a4d99cf-76b0-4f3f-a7e6-fa53e597d1c2")> _
Public Class AesShaEncrypter
    Public Const ClassId As String = "72721bab-262a-43e0-ab05-2c7caffdb81b"
    Public Const InterfaceId As String = "844f60f2-1759-45e9-9bbf-6c106ef96438"
    Public Const EventsId As String = "8a4d99cf-76b0-4f3f-a7e6-fa53e597d1c2"

    ''' <summary>
    ''' Passphrase handed to Rfc2898DeriveBytes in GetAlgorithm; the AES key and IV both come from
    ''' it.
    ''' </summary>
    Private aesSecretKey As String
    ''' <summary>
    ''' Base64 SHA-1 of the key, recomputed by the SecretKey setter so key and salt never drift
    ''' apart; Nothing while the key is Nothing.
    ''' </summary>
    Private aesSalt As String
    ''' <summary>
    ''' Bits, so GetAlgorithm draws 256 / 8 = 32 key bytes.
    ''' </summary>
    Private Const keySize As Integer = 256
    'construction (create instance)
    Public Sub New()
        ' The key starts as Nothing, so every encrypt or decrypt call returns Nothing until
        ' SecretKey is set: GetAlgorithm throws and the caller's Catch returns the Nothing
        ' default.
        Me.New(Nothing)
    End Sub
    Public Sub New(ByVal secretKey As String)
        Advance.Authentication.PrireLia.IsAuthorized(AesShaEncrypter.ClassId)
        Me.SecretKey = secretKey
    End Sub

    'Property
    Public Property SecretKey As String
        Set(ByVal key As String)
            aesSecretKey = key
            ' The salt comes from the String overload, which hashes ASCII bytes, so any non-ASCII
            ' character is hashed as '?'.
            If Not (aesSecretKey Is Nothing) Then
                aesSalt = GetSha1Base64String(Me.SecretKey)
            Else
                aesSalt = Nothing
            End If
        End Set
        Get
            Return aesSecretKey
        End Get
    End Property

    'Method
    Public Function DecryptToBin(ByVal encryptedBin As Byte()) As Byte()
        Dim plainBin As Byte() = Nothing
        Try
            Using memoryStream As New System.IO.MemoryStream(encryptedBin)
                Dim rijndaelManaged As RijndaelManaged = GetAlgorithm()
                Using cryptoStream As New CryptoStream(memoryStream, rijndaelManaged.CreateDecryptor(), CryptoStreamMode.Read)
                    ' The buffer is sized to the ciphertext because PKCS7 plaintext is never
                    ' longer; len is the count actually decrypted, e.g. 32 ciphertext bytes from
                    ' 20 plaintext bytes give len 20.
                    Dim tmpBin(memoryStream.Length - 1) As Byte
                    Dim len As Integer = cryptoStream.Read(tmpBin, 0, memoryStream.Length)
                    plainBin = New TypeConverter().GetBytes(tmpBin, 0, len)
                End Using
            End Using
        Catch ex As Exception

        End Try
        Return plainBin
    End Function
    Public Function DecryptToBin(ByVal encryptedText As String) As Byte()
        Dim plainBin As Byte() = Nothing
        Try
            ' Text that is not valid Base64 throws FormatException here and the method returns
            ' Nothing.
            plainBin = DecryptToBin(Convert.FromBase64String(encryptedText))
        Catch ex As Exception

        End Try
        Return plainBin
    End Function
    Public Function Decrypt(ByVal encryptedBin As Byte()) As String
        Dim plainText As String = Nothing
        Try
            ' Decodes as UTF-16LE, the encoding EncryptToBin(String) used; a Nothing from
            ' DecryptToBin makes GetString throw, so the result is Nothing.
            plainText = System.Text.UnicodeEncoding.Unicode.GetString(DecryptToBin(encryptedBin))
        Catch ex As Exception

        End Try
        Return plainText
    End Function
    Public Function Decrypt(ByVal encryptedText As String) As String
        Dim plainText As String = Nothing
        Try
            plainText = System.Text.UnicodeEncoding.Unicode.GetString(DecryptToBin(encryptedText))
        Catch ex As Exception

        End Try
        Return plainText
    End Function
    Public Function EncryptToBin(ByVal plainBin As Byte()) As Byte()
        Dim encryptedBin As Byte() = Nothing

        Try
            Using memoryStream As New System.IO.MemoryStream()
                Dim rijndaelManaged As RijndaelManaged = GetAlgorithm()
                Using cryptoStream As New CryptoStream(memoryStream, rijndaelManaged.CreateEncryptor(), CryptoStreamMode.Write)
                    cryptoStream.Write(plainBin, 0, plainBin.Length)
                    ' Writes the last padded block; without it the final block would be missing
                    ' from the stream, and ToArray is read before the streams are disposed.
                    cryptoStream.FlushFinalBlock()
                    encryptedBin = memoryStream.ToArray()
                End Using
            End Using
        Catch ex As Exception

        End Try
        Return encryptedBin
    End Function
    Public Function EncryptToBin(ByVal plainText As String) As Byte()
        Dim encryptedBin As Byte() = Nothing
        Try
            ' UTF-16LE doubles the bytes: "abc" becomes 6 bytes, padded to one 16-byte block.
            encryptedBin = EncryptToBin(System.Text.UnicodeEncoding.Unicode.GetBytes(plainText))
        Catch ex As Exception

        End Try
        Return encryptedBin
    End Function
    Public Function Encrypt(ByVal plainBin As Byte()) As String
        Dim encryptedText As String = Nothing
        Try
            encryptedText = Convert.ToBase64String(EncryptToBin(plainBin))
        Catch ex As Exception

        End Try
        Return encryptedText
    End Function
    Public Function Encrypt(ByVal plainText As String) As String
        Dim encryptedText As String = Nothing
        Try
            ' The 16-byte ciphertext of "abc" becomes 24 Base64 characters.
            encryptedText = Convert.ToBase64String(EncryptToBin(plainText))
        Catch ex As Exception

        End Try
        Return encryptedText
    End Function
    Private Function GetAlgorithm() As RijndaelManaged
        ' No random input: the same key always yields the same salt, key and IV, which lets
        ' another instance with that key decrypt. The IV is drawn before the key, and reversing
        ' that order would change both and make existing ciphertext unreadable.
        Dim rfc As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(aesSecretKey, System.Text.UnicodeEncoding.Unicode.GetBytes(aesSalt))
        Dim rijndaelManaged As New RijndaelManaged()
        rijndaelManaged.KeySize = keySize
        ' BlockSize is 128, so 16 IV bytes; KeySize is set first so the key draw is 32 bytes.
        rijndaelManaged.IV = rfc.GetBytes(CInt(rijndaelManaged.BlockSize / 8))
        rijndaelManaged.Key = rfc.GetBytes(CInt(rijndaelManaged.KeySize / 8))
        rijndaelManaged.Padding = PaddingMode.PKCS7
        Return rijndaelManaged
    End Function
    Public Function GetSha1Hash(input As Byte()) As Byte()
        Try
            Dim hasher As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
            Return hasher.ComputeHash(input)
        Catch ex As Exception
            ' A null input throws, so the result is an empty array rather than the 20-byte digest.
            Return New Byte() {}
        End Try
    End Function
    Public Function GetSha1String(input As Byte()) As String
        Try
            Dim hasher As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
            ' Hyphen-separated uppercase hex: 20 bytes give 40 digits plus 19 hyphens, 59
            ' characters.
            Return BitConverter.ToString(hasher.ComputeHash(input))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function GetSha1String(input As String) As String
        Try
            Dim hasher As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
            Return BitConverter.ToString(hasher.ComputeHash(System.Text.Encoding.ASCII.GetBytes(input)))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function GetSha1Base64String(input As Byte()) As String
        Try
            Dim hasher As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
            ' A 20-byte digest encodes to 28 Base64 characters.
            Return Convert.ToBase64String(hasher.ComputeHash(input))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Kept out of COM because of the jagged ParamArray; it hashes what TypeConverter.ArraysCombine
    ''' returns for the arrays.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Function GetSha1Base64String(ByVal ParamArray input As Byte()()) As String
        Try
            Dim hasher As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
            Return Convert.ToBase64String(hasher.ComputeHash(New TypeConverter().ArraysCombine(input)))
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function GetSha1Base64String(input As String) As String
        Try
            Dim hasher As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
            Return Convert.ToBase64String(hasher.ComputeHash(System.Text.Encoding.ASCII.GetBytes(input)))
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
End Namespace
