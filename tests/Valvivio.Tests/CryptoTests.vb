Imports System.Security.Cryptography

''' <summary>The application's hashing, AES, RSA and PIN helpers.</summary>
Public Class CryptoTests

    <Fact>
    Public Sub AesTextRoundTripsUnderTheSameIV()
        Dim iv(15) As Byte
        iv(0) = 7
        Dim cipher As Byte() = Crypto.EncryptStringToBytes_Aes("PIN 1234", iv)

        Assert.NotEqual(Text.Encoding.UTF8.GetBytes("PIN 1234"), cipher)
        Assert.Equal("PIN 1234", Crypto.DecryptStringFromBytes_Aes(cipher, iv))
    End Sub

    <Fact>
    Public Sub DecryptedImageHoldsExactlyThePlainBytes()
        Dim iv(15) As Byte
        Dim cipher As Byte() = Crypto.EncryptStringToBytes_Aes("logo bytes", iv)

        Assert.Equal(Text.Encoding.UTF8.GetBytes("logo bytes"), Crypto.DecryptImageFromBytes_Aes(cipher, iv))
    End Sub

    <Fact>
    Public Sub AesRejectsEmptyTextAndAMissingIV()
        Assert.Throws(Of ArgumentNullException)(Function() Crypto.EncryptStringToBytes_Aes("", New Byte(15) {}))
        Assert.Throws(Of ArgumentNullException)(Function() Crypto.EncryptStringToBytes_Aes("x", Nothing))
        Assert.Throws(Of ArgumentNullException)(Function() Crypto.DecryptStringFromBytes_Aes(New Byte() {}, New Byte(15) {}))
    End Sub

    <Fact>
    Public Sub PasswordHashIsTheHashOfSaltAndPassword()
        Assert.Equal(Crypto.HashString("s1pw"), Crypto.HashPassword("pw", "s1"))
        Assert.NotEqual(Crypto.HashPassword("pw", "s1"), Crypto.HashPassword("pw", "s2"))
        Assert.Equal(16, Convert.FromBase64String(Crypto.GenerateSalt(16)).Length)
    End Sub

    <Fact>
    Public Sub PublicKeyFromThePrivateKeyEncryptsForIt()
        Dim privateKey As Byte() = Crypto.GenerateRSAPrivateKey(Crypto.RSASecurityStrength.ComparableTo80Bits)
        Dim cipher As Byte()
        Using rsa As New RSACryptoServiceProvider()
            rsa.ImportCspBlob(Crypto.GenerateRSAPublicKey(privateKey))
            Assert.True(rsa.PublicOnly)
            cipher = rsa.Encrypt(New Byte() {1, 2, 3}, True)
        End Using
        Using rsa As New RSACryptoServiceProvider()
            rsa.ImportCspBlob(privateKey)
            Assert.Equal(New Byte() {1, 2, 3}, rsa.Decrypt(cipher, True))
        End Using
    End Sub

    <Fact>
    Public Sub ShortPinStaysWithinFourDigits()
        For i = 1 To 200
            Assert.InRange(Crypto.GenerateShortPIN(), 0S, 9999S)
        Next
    End Sub

End Class
