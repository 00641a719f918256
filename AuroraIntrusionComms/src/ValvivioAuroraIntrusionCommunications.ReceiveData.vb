' Reads device data from the shared Socket and passes it, split on line feeds, to a parser picked
' by the Type of the first ICUL entry. Types below 10 are read passively in up to five chunks and
' go to ProcessDataDSC. Other types are polled with text commands, and the reply goes to
' ProcessDataDMP. A flush call only resets Socket.ReceivedCount, and for type 9 it also asks for a
' heartbeat. DMPGetResponse is a separate helper that waits, then reads once and returns the raw
' reply.
Imports System.IO.Ports
Imports Chilkat
Imports System.Math
Imports System.Threading
Imports System.Threading.Thread
Imports System.Timers
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates, System.IO

Partial Class ValvivioAuroraIntrusionCommunications
    Inherits System.ServiceProcess.ServiceBase

#Region "Class Scope Declarations"

#End Region

#Region "Receiving Socket Data"

    Public Sub GetData(FlushData As Boolean)

        Dim Data As String = Nothing
        Dim RecString As String()
        Dim Buffer As Byte() = Nothing

        Try

            If ICUL(0).Type < 10 Then

                If FlushData Then

                    Socket.ReceivedCount = 0
                    Data = Nothing

                    If ICUL(0).Type = 9 AndAlso Socket.IsConnected() Then
                        'Change for Maxsys
                        CreatePackageToGetHeartBeatForMaxsys(ICUL(0).ID, ICUL(0).Site_ID)
                    End If
                Else

                    Dim SocketData As Byte() = Nothing

                    Data = Nothing

                    ' Five reads are made per call, and each non-empty chunk is appended by
                    ' growing SocketData; chunks of 3 and 4 bytes give a 7-byte array, with the
                    ' second chunk copied at offset 3.
                    For x = 1 To 5

                        Buffer = Socket.ReceiveBytes()

                        Socket.ReceivedCount = 0

                        If Buffer.Length() > 0 Then

                            Dim Starting As Integer = If(SocketData Is Nothing, 0, SocketData.Length())

                            Array.Resize(SocketData, Starting + Buffer.Length())
                            Array.Copy(Buffer, 0, SocketData, Starting, Buffer.Length())


                        End If

                    Next

                    If Not SocketData Is Nothing Then

                        For Each C In SocketData

                            ' Each byte becomes the char with the same code, so bytes map one to
                            ' one to chars with no encoding step.
                            Data &= ChrW(C)

                        Next

                    End If

                    ' In VB a string compared to Nothing also matches an empty string, so an empty
                    ' read is not parsed.
                    If Data = Nothing Then
                        Exit Sub
                    End If

                    RecString = Data.Split(vbLf)

                    ProcessDataDSC(RecString)

                End If

            Else

                If FlushData Then

                    Socket.ReceivedCount = 0
                    Data = Nothing

                Else

                    ' For a transaction number from 0 to 12000, an EMS command is sent and its
                    ' reply is discarded, then EI requests the next number padded to five digits:
                    ' 41 becomes 00042. Outside that range only EMS is sent.
                    If DMPNextTransNumber > -1 AndAlso DMPNextTransNumber <= 12000 Then

                        Socket.SendString($"@{ICUL(0).AccountNumber}?EMS6553500000" & vbCr)
                        Buffer = Socket.ReceiveBytes()

                        For Each C In Buffer

                            Data &= ChrW(C)

                        Next

                        Socket.ReceivedCount = 0
                        ' Clearing Data here keeps the discarded reply out of the one parsed
                        ' below.
                        Data = Nothing

                        Socket.SendString($"@{ICUL(0).AccountNumber}?EI{(DMPNextTransNumber + 1).ToString().PadLeft(5, "0")}" & vbCr)

                    Else

                        Socket.SendString($"@{ICUL(0).AccountNumber}?EMS6553500000" & vbCr)

                    End If

                    Buffer = Socket.ReceiveBytes()

                    For Each C In Buffer

                        Data &= ChrW(C)

                    Next

                    If Data = Nothing Then
                        Exit Sub
                    End If

                    RecString = Data.Split(vbLf)

                    ProcessDataDMP(RecString)

                End If

            End If

        Catch ex As Exception

            ' Failures are logged and swallowed, so callers never see the exception.
            EventLog1.WriteEntry("GetData failed: " & ex.ToString(), EventLogEntryType.Error)

        End Try


    End Sub


    Public Function DMPGetResponse()

        Dim Data As String = Nothing

        ' Waits LongSleep, then reads once; with no bytes received, Data stays Nothing and is
        ' returned as is.
        System.Threading.Thread.Sleep(LongSleep)

        Dim Buffer = Socket.ReceiveBytes()

        For Each C In Buffer

            Data &= ChrW(C)

        Next

        Return Data

    End Function

#End Region

End Class
