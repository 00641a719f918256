' Reads an encrypted credential order from a file or a byte array and exposes the credentials it
' lists. The byte overload parses a length-prefixed layout holding an RSA-encrypted AES key, an
' AES IV and AES ciphertext. It RSA-decrypts the key, uses it with the IV to AES-decrypt the text
' into JSON, and DataContractJsonSerializer maps that JSON onto Order and Credential. Instances
' come only from the shared decrypt functions, which set the single Order field that Credentials
' reads through.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports Valvivio.Enums

Public Class MobileBLECredentialFile

    <DataContract>
    Public Class Order
        <DataMember>
        Public Property Credentials As Collection(Of Credential)
    End Class

    <DataContract>
    Public Class Credential
        <DataMember>
        Public Property OemInfo As String
        <DataMember>
        Public Property RegistrationKey As String

        Public ReadOnly Property Exists As Boolean
            Get
                ' Calls Valvivio.Credential.Exists with the MobileBLE type and this credential's
                ' OemInfo on every read; the result is not cached.
                Return Valvivio.Credential.Exists(CredentialType.MobileBLE, OemInfo)
            End Get
        End Property
    End Class

#Region "Private Fields"

    Private _order As Order

#End Region 'Private Fields

#Region "Public Properties"

    Public ReadOnly Property Credentials As Collection(Of Credential)
        Get
            Return _order.Credentials
        End Get
    End Property

#End Region 'Public Properties

#Region "Public Constructors"

    ''' <summary>
    ''' Private so that the shared decrypt functions, which assign _order, are the only way to
    ''' obtain an instance.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region 'Public Constructors

#Region "Public Methods"

    Public Shared Function DecryptMobileBLECredentialFile(filename As String) As MobileBLECredentialFile
        'load the file from disk 
        Dim content As Byte()
        Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' ReDim takes an upper bound, hence Length - 1, so the array holds exactly the file's
            ' bytes.
            ReDim content(fs.Length - 1)
            fs.Read(content, 0, fs.Length)
        End Using
        Return DecryptMobileBLECredentialFile(content)
    End Function

    ''' <summary>
    ''' Throws InvalidOperationException before reading anything when no RSA key is configured in
    ''' the application settings.
    ''' </summary>
    Public Shared Function DecryptMobileBLECredentialFile(contents As Byte()) As MobileBLECredentialFile
        If Not ApplicationSettings.AppSettings.RSAKeyExists Then
            Throw New InvalidOperationException(Utils.GetDataValidationResource("NoMobileBLEConfiguration"))
        End If

        Dim msMain As New IO.MemoryStream(contents)
        Dim encryptedAESKey As Byte()
        Dim encryptedAESIV As Byte()
        Dim encryptedText As Byte()
        Try
            ' Layout is a 4-byte key length, a 4-byte IV length, the key bytes, the IV bytes, a
            ' 4-byte text length and the text bytes; lengths are read in the platform's byte
            ' order.
            Dim eKeyLenByte(3) As Byte
            msMain.Read(eKeyLenByte, 0, 4)
            Dim eKeyLen As Integer = BitConverter.ToInt32(eKeyLenByte, 0)
            'protect against potential Denial-of-Service attack
            If eKeyLen >= 1000000 OrElse eKeyLen < 0 Then
                Throw New IO.InvalidDataException($"The file content is not the expected format. ")
            End If
            ' A zero length gives an empty array, because ReDim to -1 makes no elements.
            ReDim encryptedAESKey(eKeyLen - 1)

            Dim eIVLenByte(3) As Byte
            msMain.Read(eIVLenByte, 0, 4)
            Dim eIVLen As Integer = BitConverter.ToInt32(eIVLenByte, 0)
            ' The IV length must fit in the bytes left after both headers; for example, a 20-byte
            ' input leaves 12 bytes, so an IV length of 13 is rejected.
            If eIVLen < 0 OrElse eIVLen > msMain.Length - msMain.Position Then
                Throw New IO.InvalidDataException($"The file content is not the expected format. ")
            End If
            ReDim encryptedAESIV(eIVLen - 1)

            msMain.Read(encryptedAESKey, 0, eKeyLen)
            msMain.Read(encryptedAESIV, 0, eIVLen)

            Dim ETextLenByte(3) As Byte
            msMain.Read(ETextLenByte, 0, 4)
            Dim eTextLen As Integer = BitConverter.ToInt32(ETextLenByte, 0)
            If eTextLen < 0 OrElse eTextLen > msMain.Length - msMain.Position Then
                Throw New IO.InvalidDataException($"The file content is not the expected format. ")
            End If
            ReDim encryptedText(eTextLen - 1)
            Dim amountRead As Integer = msMain.Read(encryptedText, 0, eTextLen)
            If amountRead < eTextLen Then
                Throw New IO.InvalidDataException($"The amount of bytes read does not match the expected length.{Environment.NewLine}Expected: {eTextLen}{Environment.NewLine}Read: {amountRead}")
            End If
        Finally
            If msMain IsNot Nothing Then
                CType(msMain, IDisposable).Dispose()
            End If
        End Try

        Dim payload As String = Crypto.AESDecrypt(Crypto.RSADecrypt(encryptedAESKey), encryptedAESIV, encryptedText)
        ' The JSON is encoded as UTF-8 before parsing.
        Dim orderBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(payload)

        Dim credentialOrder As Order
        Using stream As New MemoryStream(orderBytes)
            Dim serializer As New DataContractJsonSerializer(GetType(Order))
            ' JSON member names must match the property names Credentials, OemInfo and
            ' RegistrationKey to be filled.
            credentialOrder = CType(serializer.ReadObject(stream), Order)
        End Using

        Return New MobileBLECredentialFile With {._order = credentialOrder}
    End Function

#End Region 'Public Methods

End Class
