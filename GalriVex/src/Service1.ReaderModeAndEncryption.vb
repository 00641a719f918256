Imports System.Data.Common
Imports System.Security.Cryptography

Partial Class Service1
    Inherits System.ServiceProcess.ServiceBase

    Public Const SETPANEL_ACUNAME = &HA     '10
    Public Const SETPANEL_DOORNAMES = &HC   '12
    Public Const SETPANEL_READERNAMES = &HF    '15
    Public Const SETPANEL_ASSIGNOUTPUTREADERKEYPAD = &H20  '32

    Public encryptionkey128 As String
    Public encryptionkey192 As String
    Public encryptionkey256 As String

    Public Sub UpdateReaderMode(ByVal Panel_ID As Guid, ByVal Answer As String)

        'a panel can have a mixture of reader modes,
        'but we need to know for sure which readers on the panel
        'have changed their mode, so seek confirmation before updating

        Answer = Answer.Trim
        command = DAL.Common.GetNewCommand("SELECT Reader.ID, Reader.Number FROM Reader WHERE Reader.Panel_ID = @Panel_ID ORDER BY Reader.Number", DAL.Common.GetNewConnection())
        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        adapter.SelectCommand = command
        Dim table As New DataTable()
        adapter.Fill(table)

        Dim j As Integer = 1
        Using thiscon As DbConnection = DAL.Common.GetNewConnection()
            Using thiscom As DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET Status = @Status, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Reader_ID ", thiscon)
                thiscom.Parameters.Add(DAL.Common.CreateParameter("@Reader_ID", DbDataType.UniqueIdentifier, 16))
                thiscom.Parameters.Add(DAL.Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                thiscom.Parameters.Add(DAL.Common.CreateParameter("@Status", DbDataType.Int, 4))
                thiscon.Open()

                For Each myrow As DataRow In table.Rows

                    If Mid(Answer, j, 1) <> "" Then
                        thiscom.Parameters.Item("@Reader_ID").Value = myrow("ID")
                        thiscom.Parameters.Item("@ArmedStatusUpdateOn").Value = DateTime.UtcNow
                        thiscom.Parameters.Item("@Status").Value = Mid(Answer, j, 1)
                        thiscom.ExecuteNonQuery()
                    End If

                    j = j + 1

                Next
                thiscon.Close()
            End Using
        End Using
    End Sub

    Public Sub GetAllDeviceStatus(ByVal thissiteid As Guid, ByVal thisunitid As Guid, ByVal ACUType As Integer)

        Dim LogKey As String = ""
        Dim laststatustext As String = Nothing

        If ACUType <= 3 Then

            Dim concheck As DbConnection = DAL.Common.GetNewConnection()
            concheck.Open()

            command = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus " & _
                                               "INNER JOIN Door ON Door.ID = DeviceStatus.Device_ID " & _
                                               "WHERE Door.Panel_ID = @Panel_ID ", concheck)
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, thisunitid))
            command.ExecuteNonQuery()

            command = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus " & _
                                               "INNER JOIN Input ON Input.ID = DeviceStatus.Device_ID " & _
                                               "WHERE Input.Panel_ID = @Panel_ID ", concheck)
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, thisunitid))
            command.ExecuteNonQuery()

            command = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus " & _
                                               "INNER JOIN AuxiliaryOutput ON AuxiliaryOutput.ID = DeviceStatus.Device_ID " & _
                                               "WHERE AuxiliaryOutput.Panel_ID = @Panel_ID ", concheck)
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, thisunitid))
            command.ExecuteNonQuery()

            concheck.Close()

            CreatePackage(DOOR_STATUS, 769, 0, 8, LogKey, laststatustext, thisunitid, thissiteid)
            CreatePackage(READERACCESS_STATUS, 4624, 0, 8, LogKey, laststatustext, thisunitid, thissiteid)
            CreatePackage(AI_STATUS, 160, 0, 4, LogKey, laststatustext, thisunitid, thissiteid)

            CreatePackage(AUXOUTPUT_STATUS, 1712, 0, 2, LogKey, laststatustext, thisunitid, thissiteid)

            If ACUType <= 1 Then
                command = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus " & _
                                                   "INNER JOIN IOCB ON IOCB.ID = DeviceStatus.Device_ID " & _
                                                   "WHERE IOCB.Panel_ID = @Panel_ID ", DAL.Common.GetNewConnection)
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, thisunitid))
                command.Connection.Open()
                command.ExecuteNonQuery()
                command.Connection.Close()

                CreatePackage(IOCBOUTPUT_STATUS, 9632, 0, 64, LogKey, laststatustext, thisunitid, thissiteid)
                CreatePackage(IOCBINPUT_STATUS, 6848, 0, 8, LogKey, laststatustext, thisunitid, thissiteid)
            End If

        ElseIf ACUType = 4 Or ACUType = 5 Then
            command = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus " & _
                                               "INNER JOIN Floor ON Floor.ID = DeviceStatus.Device_ID " & _
                                               "INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID " & _
                                               "INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID " & _
                                               "WHERE ECU.Panel_ID = @Panel_ID", DAL.Common.GetNewConnection)
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, thisunitid))
            command.Connection.Open()
            command.ExecuteNonQuery()
            command.Connection.Close()

            CreatePackage(AUXOUTPUT_STATUS, 918, 0, 5, LogKey, laststatustext, thisunitid, thissiteid)
        ElseIf ACUType = SETPANEL_ACUNAME OrElse ACUType = SETPANEL_DOORNAMES Then
            Dim concheck As DbConnection = DAL.Common.GetNewConnection()
            concheck.Open()

            command = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatusReason = 5 FROM DeviceStatus " & _
                                               "INNER JOIN Door ON Door.ID = DeviceStatus.Device_ID " & _
                                               "WHERE Door.Panel_ID = @Panel_ID ", concheck)
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, thisunitid))
            command.ExecuteNonQuery()
            concheck.Close()

            CreatePackage(DOOR_STATUS, 769, 0, 8, LogKey, laststatustext, thisunitid, thissiteid)
        End If
        If ACUType <= 5 OrElse ACUType = SETPANEL_ACUNAME OrElse ACUType = SETPANEL_DOORNAMES Then
            CreatePackage(TZ_STATUS, 512, 2, 32, LogKey, laststatustext, thisunitid, thissiteid)
        End If
    End Sub

    Private Function NetCipher(ByVal TempData As String, ByRef netciphermode As Integer)

        On Error Resume Next

        Dim Cipher As String
        Dim TempStr2 As String
        Dim loopc As Integer

        If netciphermode = 0 Then

            Cipher = "'" & Chr(&H8B) & "1O;""b""9/o" & Chr(&H86) & Chr(&H8B) & "]'CN-U""'J" & Chr(&H86) & Chr(&H8F) & "|]cYN" & Chr(&HB8) & "z" & Chr(&H8E) & "z" & Chr(&H8B) & "/"

        ElseIf netciphermode = 1 Then    'Ver 7 ACU

            Cipher = "'" & Chr(&H8B) & "1O;""b""9/o" & Chr(&H86) & Chr(&H8B) & "]'CN-U""'J" & Chr(&H86) & Chr(&H8F) & _
                    "|]cYN" & Chr(&HB8) & "z" & Chr(&H8E) & "z" & Chr(&H8B) & "/'" & Chr(&H8B) & "1O;""b""9/o" & _
                    Chr(&H86) & Chr(&H8B) & "]'CN-U""'J" & Chr(&H86) & Chr(&H8F) & "|]cYN" & Chr(&HB8) & "z" & _
                    Chr(&H8E) & "z" & Chr(&H8B) & "/'" & Chr(&H8B) & "1O;""b""9/o" & Chr(&H86) & Chr(&H8B) & _
                    "]'CN-U""'J" & Chr(&H86) & Chr(&H8F) & "|]cYN" & Chr(&HB8) & "z" & Chr(&H8E) & "z" & _
                    Chr(&H8B) & "/"


        ElseIf netciphermode = 2 Then

            Cipher = "'" & Chr(&H8B) & "1O;""b""9/o" & Chr(&H86) & Chr(&H8B) & "]'CN-U""'J" & Chr(&H86) & Chr(&H8F) & _
            "|]cYN" & Chr(&HB8) & "z" & Chr(&H8E) & "z" & Chr(&H8B) & "/'" & Chr(&H8B) & "1O;""b""9/o" & Chr(&H86) & _
            Chr(&H8B) & "]'CN-U""'J" & Chr(&H86) & Chr(&H8F) & "|]cYN" & Chr(&HB8) & "z" & Chr(&H8E) & "z" & _
            Chr(&H8B) & "/'" & Chr(&H8B) & "1O;""b""9/o" & Chr(&H86) & Chr(&H8B) & "]'CN-U""'J" & Chr(&H86) & _
            Chr(&H8F) & "|]cYN" & Chr(&HB8) & "z" & Chr(&H8E) & "z" & Chr(&H8B) & "/"

        Else

            Cipher = "'" & Chr(&H8B) & "1O;""b""9/o" & Chr(&H86) & Chr(&H8B) & "]'CN-U""'J" & Chr(&H86) & Chr(&H8F) & _
            "|]cYN" & Chr(&HB8) & "z" & Chr(&H8E) & "z" & Chr(&H8B) & "/"
        End If

        TempStr2 = Nothing
        For loopc = 1 To Len(TempData)
            TempStr2 = TempStr2 & Chr(Asc(Mid(TempData, loopc, 1)) Xor Asc(Mid(Cipher, loopc, 1)))
        Next loopc

        Return TempStr2

    End Function

    Private Function InitEncryption(ByRef eVector() As Byte, ByRef EncrypKey As String,
                                ByRef EncrypLength As Integer)
        Dim loopc As Integer
        Dim KeyStr128 As String
        Dim KeyStr192 As String
        Dim KeyStr256 As String
        Dim result As Object

        'Encrypt & Decrypt Vectors have already been defined.

        ReDim ThreadEncryptVector(15)
        ReDim ThreadDecryptVector(15)
        ReDim Pstate(255)
        ReDim Pstatd(255)

        Select Case EncrypLength

            Case 128
                KeyStr128 = EncrypKey

                If Trim(KeyStr128) <> "" And Len(Trim(KeyStr128)) = SETPANEL_ASSIGNOUTPUTREADERKEYPAD Then

                    encryptionkey128 = KeyStr128
                    encryptionkey192 = ""
                    encryptionkey256 = ""
                Else
                    encryptionkey128 = ""
                End If

            Case 192

                KeyStr192 = EncrypKey

                If Trim(KeyStr192) <> "" And Len(Trim(KeyStr192)) = SETPANEL_UPLOADALLCARDS Then

                    encryptionkey192 = KeyStr192
                    encryptionkey128 = ""
                    encryptionkey256 = ""

                Else

                    encryptionkey192 = ""

                End If

            Case 256
                KeyStr256 = EncrypKey

                If Trim(KeyStr256) <> "" And Len(Trim(KeyStr256)) = READERDIAG_ENTRY Then

                    encryptionkey256 = KeyStr256
                    encryptionkey128 = ""
                    encryptionkey192 = ""
                Else

                    encryptionkey256 = ""
                End If

        End Select

        Pstate(0) = 0
        Pstatd(0) = 0

        Dim randomVector(15) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(randomVector)
        End Using

        For loopc = 0 To 15

            ThreadEncryptVector(loopc) = randomVector(loopc)
            ThreadDecryptVector(loopc) = ThreadEncryptVector(loopc)

        Next loopc


        Select Case EncrypLength

            Case 128
                result = VB_Init(3, ThreadEncryptVector(0), encryptionkey128, EncrypLength, 2, encHandle)
            Case 192
                result = VB_Init(3, ThreadEncryptVector(0), encryptionkey192, EncrypLength, 2, encHandle)
            Case 256
                result = VB_Init(3, ThreadEncryptVector(0), encryptionkey256, EncrypLength, 2, encHandle)

        End Select

        Return result

    End Function

    <ThreadStatic()>
    Private Shared Databytes As Integer

    <ThreadStatic()>
    Private Shared encHandle As Integer
    <ThreadStatic()>
    Private Shared ThreadEncryptVector() As Byte
    <ThreadStatic()>
    Private Shared ThreadDecryptVector() As Byte
    <ThreadStatic()>
    Private Shared Pstate() As Short
    <ThreadStatic()>
    Private Shared Pstatd() As Short

    Private Sub SendText(ByVal OutString As String)

        Dim numbytes As Short
        numbytes = Len(OutString)

        ReDim ThreadDecryptVector((numbytes - 1))

        Dim loopc As Object
        For loopc = 0 To numbytes - 1
            ThreadDecryptVector(loopc) = AscB(CChar((Mid(OutString, loopc + 1, 1))))

        Next loopc

        Databytes = numbytes
        'Send string to KeyPad - First off, encrypt the damned thing
        VB_Encrypt(encHandle, ThreadEncryptVector(0), ThreadDecryptVector(0), ThreadDecryptVector(0), Databytes)
        Dim sendloop As Integer
        For sendloop = 0 To Databytes - 1
            Commprint(CStr(ThreadDecryptVector(sendloop)))
        Next sendloop

    End Sub

End Class
