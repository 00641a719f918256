Imports System.Security.Cryptography
''' <summary>
''' Groups a private character-XOR routine with a shared setup routine that checks the key and puts
''' fresh key, IV and state buffers into SharedValues before calling SharedValues.VB_Init.
''' </summary>
Friend Class Encryption

    ''' <summary>
    ''' XORs each character of TempData with the character at the same position of a fixed key
    ''' string picked by netciphermode. Modes 1 and 2 use that key string written out twice, so
    ''' longer input can be processed. Running the result through again with the same mode gives
    ''' back the input.
    ''' </summary>
    Private Function NetCipher(ByVal TempData As String, ByRef netciphermode As Integer)
        On Error Resume Next
        Dim NCipherString As String
        If netciphermode = 0 Then
            NCipherString = "'" + Chr(139) + "1O;" + """" + "b" + """" + "9/o" + Chr(134) + Chr(139) + "]'CN-U" + """" + "'J" + Chr(134) + Chr(143) + "|]cYN" + Chr(184) + "z" + Chr(142) + "z" + Chr(139) + "/"
        ElseIf netciphermode = 1 Then
            NCipherString = "'" + Chr(139) + "1O;" + """" + "b" + """" + "9/o" + Chr(134) + Chr(139) + "]'CN-U" + """" + "'J" + Chr(134) + Chr(143) + "|]cYN" + Chr(184) + "z" + Chr(142) + "z" + Chr(139) + "/'" + Chr(139) + "1O;" + """" + "b" + """" + "9/o" + Chr(134) + Chr(139) + "]'CN-U" + """" + "'J" + Chr(134) + Chr(143) + "|]cYN" + Chr(184) + "z" + Chr(142) + "z" + Chr(139) + "/"
        ElseIf netciphermode = 2 Then
            NCipherString = "'" + Chr(139) + "1O;" + """" + "b" + """" + "9/o" + Chr(134) + Chr(139) + "]'CN-U" + """" + "'J" + Chr(134) + Chr(143) + "|]cYN" + Chr(184) + "z" + Chr(142) + "z" + Chr(139) + "/'" + Chr(139) + "1O;" + """" + "b" + """" + "9/o" + Chr(134) + Chr(139) + "]'CN-U" + """" + "'J" + Chr(134) + Chr(143) + "|]cYN" + Chr(184) + "z" + Chr(142) + "z" + Chr(139) + "/"
        Else
            NCipherString = "'" + Chr(139) + "1O;" + """" + "b" + """" + "9/o" + Chr(134) + Chr(139) + "]'CN-U" + """" + "'J" + Chr(134) + Chr(143) + "|]cYN" + Chr(184) + "z" + Chr(142) + "z" + Chr(139) + "/"
        End If
        ' Concatenating onto Nothing acts like concatenating onto an empty string, so the result
        ' is built up one character at a time.
        NetCipher = Nothing
        For K = 1 To Len(TempData)
            ' Mid is 1-based, so character K of the data is paired with character K of the key.
            NetCipher = NetCipher + Chr(Asc(Mid(TempData, K, 1)) Xor Asc(Mid(NCipherString, K, 1)))
        Next
    End Function

    ''' <summary>
    ''' Returns what VB_Init returns. When EncrypLength is not 128, 192 or 256, it returns Nothing
    ''' and leaves the key fields unchanged.
    ''' </summary>
    Public Shared Function InitEncryption(ByRef eVector() As Byte, ByRef EncrypKey As String, ByRef EncrypLength As Integer)
        ' ReDim without Preserve makes new zero-filled arrays on every call, so earlier IVs and
        ' state are dropped.
        ReDim SharedValues.ThreadEncryptVector(15)
        ReDim SharedValues.ThreadDecryptVector(15)
        ReDim SharedValues.Pstate(255)
        ReDim SharedValues.Pstatd(255)
        InitEncryption = Nothing
        Dim xkey As String
        Dim ykey As String
        Dim zkey As String
        Select Case EncrypLength
            Case 128
                xkey = EncrypKey
                ' The required trimmed key length is EncrypLength / 4, for example 128 / 4 = 32,
                ' 192 / 4 = 48 and 256 / 4 = 64 characters.
                If Trim(xkey) <> "" And Len(Trim(xkey)) = 32 Then
                    SharedValues.encryptionkey128 = xkey
                    SharedValues.encryptionkey192 = ""
                    SharedValues.encryptionkey256 = ""
                Else
                    ' Only the slot for the requested size is cleared, so the other two slots keep
                    ' their previous values.
                    SharedValues.encryptionkey128 = ""
                End If
            Case 192
                ykey = EncrypKey
                If Trim(ykey) <> "" And Len(Trim(ykey)) = 48 Then
                    SharedValues.encryptionkey192 = ykey
                    SharedValues.encryptionkey128 = ""
                    SharedValues.encryptionkey256 = ""
                Else
                    SharedValues.encryptionkey192 = ""
                End If
            Case 256
                zkey = EncrypKey
                If Trim(zkey) <> "" And Len(Trim(zkey)) = 64 Then
                    SharedValues.encryptionkey256 = zkey
                    SharedValues.encryptionkey128 = ""
                    SharedValues.encryptionkey192 = ""
                Else
                    SharedValues.encryptionkey256 = ""
                End If
        End Select
        SharedValues.Pstate(0) = 0
        SharedValues.Pstatd(0) = 0
        ' The 16 random bytes from the system cryptographic generator become a new IV on each
        ' call.
        Dim ivBytes(15) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(ivBytes)
        End Using
        For I = 0 To 15
            SharedValues.ThreadEncryptVector(I) = ivBytes(I)
            ' Both directions start from the same IV bytes.
            SharedValues.ThreadDecryptVector(I) = SharedValues.ThreadEncryptVector(I)
        Next
        Select Case EncrypLength
            Case 128
                InitEncryption = SharedValues.VB_Init(3, SharedValues.ThreadEncryptVector(0), SharedValues.encryptionkey128, EncrypLength, 2, SharedValues.encHandle)
            Case 192
                InitEncryption = SharedValues.VB_Init(3, SharedValues.ThreadEncryptVector(0), SharedValues.encryptionkey192, EncrypLength, 2, SharedValues.encHandle)
            Case 256
                InitEncryption = SharedValues.VB_Init(3, SharedValues.ThreadEncryptVector(0), SharedValues.encryptionkey256, EncrypLength, 2, SharedValues.encHandle)
        End Select
    End Function

End Class
