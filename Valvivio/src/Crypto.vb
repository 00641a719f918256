Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

''' <summary>
''' Gathers the application's cryptographic helpers as shared functions: random salts and PINs,
''' salted SHA-512 hashing, AES encryption and decryption, and RSA key generation and decryption.
''' The three AES methods that take only an IV share one built-in key from AESKey, so bytes from
''' EncryptStringToBytes_Aes can be read back only with the IV used to encrypt them. AESDecrypt
''' takes its key from the caller instead. RSADecrypt reads its key blob from application settings,
''' and PIN length depends on the ExtendedPin setting.
''' </summary>
Friend Class Crypto

#Region "Enums"

    ''' <summary>
    ''' Each member's value is an RSA key size in bits, which GenerateRSAPrivateKey passes straight
    ''' to the provider constructor.
    ''' </summary>
    Public Enum RSASecurityStrength As Integer
        ComparableTo80Bits = 1024
        ComparableTo112Bits = 2048
        ComparableTo128Bits = 3072
        ComparableTo192Bits = 7680
        ComparableTo256Bits = 15360
    End Enum

#End Region

#Region "Private Fields"

    ''' <summary>
    ''' Every call builds a new byte array from the same ASCII string. Its byte count sets the AES
    ''' key size, and AES accepts only 16, 24 or 32 bytes.
    ''' </summary>
    Private Shared ReadOnly Property AESKey() As Byte()
        Get
            Return System.Text.Encoding.ASCII.GetBytes("AES_KEY_PLACEHOLDER_32_CHARS_XXX")
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Draws saltSize cryptographic random bytes and returns them as Base64. For example, 16 bytes
    ''' give a 24-character string.
    ''' </summary>
    Public Shared Function GenerateSalt(ByVal saltSize As Integer) As String
        Dim _rand As New RNGCryptoServiceProvider()
        Dim salt(saltSize - 1) As Byte
        _rand.GetBytes(salt)
        Return Convert.ToBase64String(salt)
    End Function
    Public Shared Function HashString(ByVal clearData As String) As String
        ' Hashes the UTF-8 bytes of the input, so the result is always the 88-character Base64
        ' form of a 64-byte digest.
        Dim _hashEngine As New SHA512Cng
        Dim _data As Byte() = Text.Encoding.UTF8.GetBytes(clearData)
        Return Convert.ToBase64String(_hashEngine.ComputeHash(_data))
    End Function
    Public Shared Function HashPassword(ByVal clearData As String, ByVal salt As String) As String
        ' The salt is put before the password, so checking a password needs the same salt string
        ' and the same order.
        Return HashString(salt & clearData)
    End Function

    Public Shared Function EncryptStringToBytes_Aes(ByVal plainText As String, ByVal IV As Byte()) As Byte()
        ' Check arguments.
        If (plainText Is Nothing) OrElse (plainText.Length <= 0) Then
            Throw New ArgumentNullException("plainText")
        End If
        If (IV Is Nothing) OrElse (IV.Length <= 0) Then
            Throw New ArgumentNullException("IV")
        End If
        Dim encrypted() As Byte
        ' Create a new AesCryptoServiceProvider object
        ' with the specified key and IV.
        Using aesAlg As New AesCryptoServiceProvider()
            aesAlg.Key = AESKey
            aesAlg.IV = IV
            ' Create an encryptor to perform the stream transform.
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for encryption.
            Dim msEncrypt As New MemoryStream()
            Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                ' Disposing the writer flushes it and closes the CryptoStream, which writes the
                ' final padded block. The array must therefore be read after this block ends.
                Using swEncrypt As New StreamWriter(csEncrypt)

                    'Write all data to the stream.
                    swEncrypt.Write(plainText)
                End Using
                ' ToArray still works after the MemoryStream has been closed by the CryptoStream.
                encrypted = msEncrypt.ToArray()
            End Using
        End Using

        ' Return the encrypted bytes from the memory stream.
        Return encrypted
    End Function

    Public Shared Function DecryptStringFromBytes_Aes(ByVal cipherText() As Byte, ByVal IV As Byte()) As String
        ' Check arguments.
        If (cipherText Is Nothing) OrElse (cipherText.Length <= 0) Then
            Throw New ArgumentNullException("cipherText")
        End If
        If (IV Is Nothing) OrElse (IV.Length <= 0) Then
            Throw New ArgumentNullException("Key")
        End If
        ' Declare the string used to hold
        ' the decrypted text.
        Dim plaintext As String = Nothing

        ' Create an AesCryptoServiceProvider
        Using aesAlg As New AesCryptoServiceProvider()
            aesAlg.Key = AESKey
            aesAlg.IV = IV
            ' Create a decryptor to perform the stream transform.
            Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for decryption.
            Using msDecrypt As New MemoryStream(cipherText)
                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                    ' Expects text written by EncryptStringToBytes_Aes with the same IV. The
                    ' reader decodes it as UTF-8, matching the writer's default encoding.
                    Using srDecrypt As New StreamReader(csDecrypt)

                        ' Read the decrypted bytes from the decrypting stream
                        ' And place them in a string.
                        plaintext = srDecrypt.ReadToEnd()
                    End Using

                End Using
            End Using
        End Using

        Return plaintext
    End Function
    ''' <summary>
    ''' Returns the raw decrypted bytes without converting them to text, so binary data such as
    ''' image files survives unchanged.
    ''' </summary>
    Public Shared Function DecryptImageFromBytes_Aes(ByVal cipherText() As Byte, ByVal IV As Byte()) As Byte()
        ' Check arguments.
        If (cipherText Is Nothing) OrElse (cipherText.Length <= 0) Then
            Throw New ArgumentNullException("cipherText")
        End If
        If (IV Is Nothing) OrElse (IV.Length <= 0) Then
            Throw New ArgumentNullException("Key")
        End If
        ' Create an AesCryptoServiceProvider
        Dim b() As Byte
        Using aesAlg As New AesCryptoServiceProvider()
            aesAlg.Key = AESKey
            aesAlg.IV = IV
            ' Create a decryptor to perform the stream transform.
            Dim decryptor As ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for decryption.
            Using msDecrypt As New MemoryStream(cipherText)
                Dim csDecrypt As New CryptoStream(msDecrypt, decryptor, _
                    CryptoStreamMode.Read)

                Dim buffer() As Byte

                Using msPlain As New MemoryStream()
                    ' Reading through the CryptoStream removes the padding from the last block, so
                    ' buffer holds only the original bytes.
                    csDecrypt.CopyTo(msPlain)
                    buffer = msPlain.ToArray()
                End Using

                csDecrypt.Close()
                msDecrypt.Close()

                'Return the decrypted image bytes
                b = buffer
            End Using
        End Using

        Return b
    End Function

    Public Shared Function GeneratePIN() As Integer
        Dim myRNG As RandomNumberGenerator = RandomNumberGenerator.Create()
        ' In VB the bound is the highest index, so this allocates 4 bytes for extended PINs and 2
        ' bytes otherwise.
        Dim randomNumber(If(ApplicationSettings.AppSettings.ExtendedPin = True, 3, 1)) As Byte
        myRNG.GetBytes(randomNumber)
        myRNG.Dispose()
        If BitConverter.IsLittleEndian = True Then
            ' Reversing on little-endian machines makes the first byte the most significant, so
            ' the same bytes give the same number on any platform.
            Array.Reverse(randomNumber)
        End If
        If ApplicationSettings.AppSettings.ExtendedPin = True Then
            ' The bitwise mask keeps the value between 0 and 9999999 and clears the sign bit.
            Return (BitConverter.ToInt32(randomNumber, 0) And 9999999)
        Else
            ' The Short is widened to Integer before the mask is applied. Bytes FF FF give -1, and
            ' -1 And 65535 gives 65535, so results range from 0 to 65535.
            Return (BitConverter.ToInt16(randomNumber, 0) And 65535)
        End If
    End Function

    Public Shared Function GenerateShortPIN() As Short
        Dim myRNG As RandomNumberGenerator = RandomNumberGenerator.Create()
        Dim randomNumber(1) As Byte
        myRNG.GetBytes(randomNumber)
        myRNG.Dispose()
        If BitConverter.IsLittleEndian = True Then
            Array.Reverse(randomNumber)
        End If
        ' Masking with 9999 keeps the result between 0 and 9999.
        Return (BitConverter.ToInt16(randomNumber, 0) And 9999)
    End Function

    Public Shared Function GenerateRSAPrivateKey(ByVal strength As RSASecurityStrength) As Byte()
        Using rsaCsp As New RSACryptoServiceProvider(strength)
            ' Passing True includes the private parameters, so the returned blob holds the full
            ' key pair.
            Return rsaCsp.ExportCspBlob(True)
        End Using
    End Function

    Public Shared Function GenerateRSAPublicKey(ByVal privateKeyData() As Byte) As Byte()
        Using rsaCsp As New RSACryptoServiceProvider()
            rsaCsp.ImportCspBlob(privateKeyData)
            ' Re-exports the imported key with False, which removes the private parameters and
            ' leaves only the public key.
            Return rsaCsp.ExportCspBlob(False)
        End Using
    End Function

    Public Shared Function RSADecrypt(ByVal cipherData() As Byte) As Byte()
        Using rsaCsp As New RSACryptoServiceProvider()
            rsaCsp.ImportCspBlob(ApplicationSettings.AppSettings.RSAKeyData)
            ' True selects OAEP padding, so data must have been encrypted with OAEP against the
            ' public half of the key stored in settings.
            Return rsaCsp.Decrypt(cipherData, True)
        End Using
    End Function
    ''' <summary>
    ''' Works like DecryptStringFromBytes_Aes, but the caller supplies both the key and the IV.
    ''' </summary>
    Public Shared Function AESDecrypt(ByVal keyBytes As Byte(), ByVal ivBytes As Byte(), ByVal cipherData() As Byte) As String
        Dim strValue As String
        Using aesCsp As New AesCryptoServiceProvider()
            aesCsp.Key = keyBytes
            aesCsp.IV = ivBytes

            Dim decryptor As ICryptoTransform = aesCsp.CreateDecryptor(aesCsp.Key, aesCsp.IV)

            ' Create the streams used for decryption.
            Using msDecrypt As New MemoryStream(cipherData)
                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                    Using srDecrypt As New StreamReader(csDecrypt)

                        ' Read the decrypted bytes from the decrypting stream
                        ' And place them in a string.
                        strValue = srDecrypt.ReadToEnd()
                    End Using

                End Using
            End Using
        End Using
        Return strValue
    End Function
#End Region

End Class
