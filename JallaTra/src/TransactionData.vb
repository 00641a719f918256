''' <summary>
''' Turns one device transaction record into typed fields: device type, transaction type, device
''' number, card number text, site number, timestamp and credential GUID. The string constructor
''' reads each character as one byte and picks field positions by record length, calling
''' ConstructDate and ConstructID for the time and ID bytes. The byte-array constructor marshals
''' records of other lengths into OldTransactionStruct through DeSerializeOldTransaction,
''' DeSerialize and MapToAttributs. AscB is the common step that pulls a byte out of a character,
''' and the date and ID helpers log failures to the console and return fallback values instead of
''' throwing.
''' </summary>
Friend Class TransactionData

    Private _deviceType As Byte
    Public Property DeviceType As Byte
        Get
            Return _deviceType
        End Get
        Set(value As Byte)
            _deviceType = value
        End Set
    End Property

    Private _transactionType As Byte
    Public Property TransactionType As Byte
        Get
            Return _transactionType
        End Get
        Set(value As Byte)
            _transactionType = value
        End Set
    End Property

    Private _deviceNumber As Byte
    Public Property DeviceNumber As Byte
        Get
            Return _deviceNumber
        End Get
        Set(value As Byte)
            _deviceNumber = value
        End Set
    End Property

    Private _timeStamp As DateTime
    Public Property TimeStamp As DateTime
        Get
            Return _timeStamp
        End Get
        Set(value As DateTime)
            _timeStamp = value
        End Set
    End Property

    Private _cardNumber As String
    Public Property CardNumber As String
        Get
            Return _cardNumber
        End Get
        Set(value As String)
            _cardNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Backs CredentialID and stays Guid.Empty when the record carries no ID, an all-space ID or
    ''' one that cannot be parsed.
    ''' </summary>
    Private _cardID As Guid
    Public Property CredentialID As Guid
        Get
            Return _cardID
        End Get
        Set(value As Guid)
            _cardID = value
        End Set
    End Property

    ''' <summary>
    ''' Only the 29-character string layout sets this, so every other constructor path leaves it 0.
    ''' </summary>
    Private _settingsSiteNumber As Int32
    Public ReadOnly Property SettingSiteNumber As Int32
        Get
            Return _settingsSiteNumber
        End Get
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each character of data carries one byte in its low eight bits, read through AscB, and Mid
    ''' positions are 1-based. The first three characters are always device type, transaction type
    ''' and device number, and the length then decides where card number, site number, timestamp and
    ''' credential ID sit.
    ''' </summary>
    Public Sub New(ByVal data As String)
        _deviceType = Me.AscB(Mid(data, 1, 1))
        _transactionType = Me.AscB(Mid(data, 2, 1))
        _deviceNumber = Me.AscB(Mid(data, 3, 1))

        Select Case data.Length
            Case 29
                If _transactionType = 7 Then
                    ' Transaction type 7 keeps only three card bytes and turns them into a decimal
                    ' number: bytes 01, 02, 03 give "&H010203", CInt yields 66051, and the String
                    ' field stores "66051".
                    _cardNumber = CInt("&H" & Hex(Me.AscB(Mid(data, 18, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 19, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 20, 1))).PadLeft(2, "0"))
                Else
                    ' Other types keep the 17 bytes at positions 4 to 20 as 34 hex digits. PadLeft
                    ' holds each byte to two digits, so byte 5 appears as 05 and the digits stay
                    ' aligned.
                    _cardNumber = Hex(Me.AscB(Mid(data, 4, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 5, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 6, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 7, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 8, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 9, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 10, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 11, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 12, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 13, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 14, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 15, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 16, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 17, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 18, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 19, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 20, 1))).PadLeft(2, "0")
                End If
                ' Positions 21 to 23 form a 24-bit big-endian site number, with the first byte
                ' most significant.
                _settingsSiteNumber = CInt("&H" & Hex(Me.AscB(Mid(data, 21, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 22, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 23, 1))).PadLeft(2, "0"))
                ' Six characters at positions 24 to 29 carry hours through year with no
                ' milliseconds byte.
                _timeStamp = ConstructDate(Mid(data, 24, 6))
            ' This layout is 3 header bytes, 8 card bytes, 7 time bytes including milliseconds and
            ' a 16-byte ID, the same order as MSTransactionStruct.
            Case 34
                If _transactionType = 7 Then
                    _cardNumber = CInt("&H" & Hex(Me.AscB(Mid(data, 9, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 10, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 11, 1))).PadLeft(2, "0"))
                Else
                    ' The 8 card bytes at positions 4 to 11 give a 16-digit hex card number.
                    _cardNumber = Hex(Me.AscB(Mid(data, 4, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 5, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 6, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 7, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 8, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 9, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 10, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 11, 1))).PadLeft(2, "0")
                End If
                _timeStamp = ConstructDate(Mid(data, 12, 7))
                _cardID = ConstructID(Mid(data, 19, 16))
            ' Any other length is read in the 33-byte order of OldTransactionStruct: card at 4 to
            ' 11, six time characters at 12 to 17 without milliseconds, and the ID at 18 to 33.
            Case Else
                If _transactionType = 7 Then
                    _cardNumber = CInt("&H" & Hex(Me.AscB(Mid(data, 9, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 10, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 11, 1))).PadLeft(2, "0"))
                Else
                    _cardNumber = Hex(Me.AscB(Mid(data, 4, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 5, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 6, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 7, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 8, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 9, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 10, 1))).PadLeft(2, "0") & Hex(Me.AscB(Mid(data, 11, 1))).PadLeft(2, "0")
                End If
                _timeStamp = ConstructDate(Mid(data, 12, 6))
                _cardID = ConstructID(Mid(data, 18, 16))
        End Select
    End Sub

    ''' <summary>
    ''' Only lengths other than 29 and 34 are parsed, so for those two lengths the object keeps
    ''' default values. The result of DeSerializeOldTransaction is not checked, so a short or
    ''' failing array also leaves defaults.
    ''' </summary>
    Public Sub New(ByVal data() As Byte)
        Select Case data.Length
            Case 29

            Case 34

            Case Else
                ' Looks like an old format
                DeSerializeOldTransaction(data)
        End Select
    End Sub

    ''' <summary>
    ''' Copies exactly the structure's marshalled size from the front of data, which under Pack 1 is
    ''' 3 + 8 + 6 + 16 = 33 bytes, marshals it and maps it onto the fields, ignoring any extra
    ''' bytes. Returns False without touching the fields when data is shorter, and logs any
    ''' exception and returns False.
    ''' </summary>
    Private Function DeSerializeOldTransaction(ByVal data() As Byte) As Boolean
        Try
            Dim MyByteOldTransaction As OldTransactionStruct = Nothing
            Dim structSize As Integer = Runtime.InteropServices.Marshal.SizeOf(MyByteOldTransaction)

            If data.Length < structSize Then
                Return False
            End If
            Dim newByteData(structSize - 1) As Byte
            For i As Integer = 0 To structSize - 1 Step 1
                newByteData(i) = data(i)
            Next

            ' The structure variable is passed to a ByRef Object parameter, so Visual Basic copies
            ' the boxed result back into MyByteOldTransaction after the call; without that
            ' copy-back, MapToAttributs would see an empty structure.
            DeSerialize(newByteData,
            newByteData.Length,
            MyByteOldTransaction.GetType(),
            MyByteOldTransaction)

            MapToAttributs(MyByteOldTransaction)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Packing of 1 removes padding, so the marshalled size is 3 + 8 + 7 + 16 = 34 bytes, matching
    ''' the 34-character string layout field for field.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Private Structure MSTransactionStruct
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public DeviceType As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public TransactionType As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public DeviceNumber As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)>
        Public CardNumber() As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Hours As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Minutes As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Seconds As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Day As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Month As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Year As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Milliseconds As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)>
        Public CredentialID As Byte()
    End Structure

    ''' <summary>
    ''' Matches MSTransactionStruct except that the card number is an 8-byte fixed string and there
    ''' is no milliseconds byte, 33 bytes in all.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Private Structure OldTransactionStruct
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public DeviceType As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public TransactionType As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public DeviceNumber As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=8)>
        Public CardNumber As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Hours As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Minutes As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Seconds As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Day As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Month As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U1)>
        Public Year As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)>
        Public CredentialID As Byte()
    End Structure


    ''' <summary>
    ''' Copies structLen bytes into memory from AllocHGlobal and has the marshaller build a
    ''' structType instance from them, honouring the MarshalAs attributes. The array must hold at
    ''' least structLen bytes or Marshal.Copy throws.
    ''' </summary>
    Private Sub DeSerialize(ByRef MyByteArray() As Byte,
                    ByVal structLen As Integer,
                    ByVal structType As Type,
                    ByRef DestObj As Object)

        Try
            Dim dataPtr As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(structLen)
            Runtime.InteropServices.Marshal.Copy(MyByteArray,
                                                      0, dataPtr, structLen)
            DestObj = Runtime.InteropServices.Marshal.PtrToStructure(dataPtr, structType)

            'Free the allocated memory.
            Runtime.InteropServices.Marshal.FreeHGlobal(dataPtr)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' The old record's own time bytes and credential ID are not used: the timestamp becomes the
    ''' local time of parsing, the ID becomes Guid.Empty and the site number stays 0.
    ''' </summary>
    Private Sub MapToAttributs(oldTransStruct As OldTransactionStruct)
        _deviceType = oldTransStruct.DeviceType
        _transactionType = oldTransStruct.TransactionType
        _deviceNumber = oldTransStruct.DeviceNumber
        _timeStamp = DateTime.Now
        _cardNumber = oldTransStruct.CardNumber
        _cardID = Guid.Empty
    End Sub

    ''' <summary>
    ''' Encoding.Unicode writes UTF-16 little-endian, so the first of the two bytes is the
    ''' character's low byte: code 0x0141 gives 0x41 and the high byte is dropped. Mid's
    ''' one-character String result becomes a Char by taking its first character.
    ''' </summary>
    Private Function AscB(value As Char) As Byte
        Return Text.Encoding.Unicode.GetBytes(value).First()
    End Function

    Private Function ConstructDate(ByVal dateData As String) As DateTime
        Dim dtDate As DateTime

        Try
            ' Each byte is printed as hex and that text is then converted to Byte as a decimal
            ' number, so each byte holds two decimal digits: 0x14 reads as 14 hours. A byte whose
            ' hex form contains a letter, such as 0x1A, fails conversion and the fixed fallback
            ' date is returned.
            Dim hours As Byte = Hex(Me.AscB(Mid(dateData, 1, 1)))
            Dim minutes As Byte = Hex(Me.AscB(Mid(dateData, 2, 1)))
            Dim seconds As Byte = Hex(Me.AscB(Mid(dateData, 3, 1)))
            Dim day As Byte = Hex(Me.AscB(Mid(dateData, 4, 1)))
            Dim month As Byte = Hex(Me.AscB(Mid(dateData, 5, 1)))
            ' The year byte is an offset from 2000, so years span 2000 to 2099.
            Dim year As Byte = Hex(Me.AscB(Mid(dateData, 6, 1)))
            Dim milliseconds As Byte = 0
            If dateData.Length >= 7 Then
                ' Milliseconds are read as a raw binary value from 0 to 255, not in the
                ' hex-as-decimal form used by the other fields.
                milliseconds = Me.AscB(Mid(dateData, 7, 1))
            End If

            ' The DateTime constructor throws on out-of-range parts such as day 0 or month 13, and
            ' the handler below turns that into the fallback date.
            dtDate = New DateTime(2000 + year, month, day, hours, minutes, seconds, milliseconds)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            dtDate = New DateTime(1990, 1, 1)
        End Try

        Return dtDate
    End Function

    ''' <summary>
    ''' Each of the 16 characters becomes two hex digits, giving the 32-digit form the Guid string
    ''' constructor accepts, read in display order. Sixteen space characters (0x20 each) mean no
    ''' credential and map to Guid.Empty, as does any input whose digits do not form a valid GUID.
    ''' </summary>
    Private Function ConstructID(ByVal guidData As String) As Guid
        Dim credentialID As Guid
        Try
            Dim stringGuid As String = String.Empty
            For Each c In guidData
                stringGuid += Hex(Me.AscB(c)).PadLeft(2, "0")
            Next
            If Guid.Equals(New Guid(stringGuid),
                       New Guid("20202020-2020-2020-2020-202020202020")) Then
                credentialID = Guid.Empty
            Else
                credentialID = New Guid(stringGuid)
            End If

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            credentialID = Guid.Empty
        End Try
        Return credentialID
    End Function
End Class
