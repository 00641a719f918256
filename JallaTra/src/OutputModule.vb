' Formats an access event into one comma-separated line and sends it by UDP, appends it to a file,
' or both. The constructor loads the settings once per communication server: the output targets
' for that server and the used columns from the database. Send then takes the value named by each
' column, in Position order, quotes any value that needs it, and writes the same line to each
' configured target. The UDP send and the file write are tried separately, so a failure in one is
' logged and does not stop the other.
Imports Valvivio.Enums
Imports System.Net
Imports System.Net.Sockets
Imports System.IO

Public Class OutputModule

    Private _columns As List(Of OutputModuleColumn)
    Private _outputFilePath As String
    Private _udpRemoteHost As String
    ''' <summary>
    ''' -1 marks an unset port. UDPOutput treats -1 as missing, so a server with no stored port
    ''' sends no UDP.
    ''' </summary>
    Private _udpRemotePort As Integer = -1
    Private _udpLocalIPAddress As String
    Private _udpLocalPort As Integer = -1

    Sub New(ByVal commsID As Guid)
        GetSettings(commsID)
    End Sub

    ReadOnly Property Columns As List(Of OutputModuleColumn)
        Get
            ' Created on first use so that GetSettings can add to the list and Send can loop over
            ' it even when no columns are used.
            If _columns Is Nothing Then _columns = New List(Of OutputModuleColumn)
            Return _columns
        End Get
    End Property

    ReadOnly Property OutputFilePath As String
        Get
            Return _outputFilePath
        End Get
    End Property

    ReadOnly Property UDPOutput As Boolean
        Get
            ' UDP is active only when all four settings are present. A host with no local port,
            ' for example, turns UDP off, though file output may still run.
            Return (
                Not String.IsNullOrWhiteSpace(UDPRemoteHost) AndAlso
                UDPRemotePort <> -1 AndAlso
                Not String.IsNullOrWhiteSpace(UDPLocalIPAddress) AndAlso
                UDPLocalPort <> -1
            )
        End Get
    End Property

    ''' <summary>
    ''' The panel events (comms error 99, connection lost 98, restored 97) go out whenever an
    ''' output is configured, as every other event does.
    ''' </summary>
    ReadOnly Property PanelCommError As Boolean
        Get
            Return UDPOutput OrElse Not String.IsNullOrWhiteSpace(OutputFilePath)
        End Get
    End Property

    ReadOnly Property PanelConnectionLost As Boolean
        Get
            Return PanelCommError
        End Get
    End Property

    ReadOnly Property PanelConnectionRestored As Boolean
        Get
            Return PanelCommError
        End Get
    End Property

    ReadOnly Property UDPRemoteHost As String
        Get
            Return _udpRemoteHost
        End Get
    End Property

    ReadOnly Property UDPRemotePort As Integer
        Get
            Return _udpRemotePort
        End Get
    End Property

    ReadOnly Property UDPLocalIPAddress As String
        Get
            Return _udpLocalIPAddress
        End Get
    End Property

    ReadOnly Property UDPLocalPort As Integer
        Get
            Return _udpLocalPort
        End Get
    End Property

    Private Sub GetSettings(ByVal commsID As Guid)
        ' The first query loads this server's targets. If no row matches, every field keeps its
        ' default, so neither output is active.
        Using conn2 As System.Data.Common.DbConnection = DAL.Common.GetNewConnection
            Using comm2 As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(
                "SELECT OutputFilePath, UDPRemoteHost, UDPRemotePort, UDPLocalHost, UDPLocalPort " &
                "FROM CommunicationServers " &
                "WHERE ID = @ID",
                conn2
            )
                comm2.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, commsID))

                conn2.Open()
                Using rdr As System.Data.Common.DbDataReader = comm2.ExecuteReader()
                    If rdr.HasRows Then
                        rdr.Read()
                        ' ToString turns a DBNull into an empty string, which the whitespace
                        ' checks treat as not configured.
                        _outputFilePath = rdr("OutputFilePath").ToString()
                        _udpRemoteHost = rdr("UDPRemoteHost").ToString
                        ' The DBNull and IsNumeric checks leave the -1 default in place when the
                        ' column is empty or not numeric.
                        If Not IsDBNull(rdr("UDPRemotePort")) AndAlso IsNumeric(rdr("UDPRemotePort")) Then
                            Integer.TryParse(rdr("UDPRemotePort"), _udpRemotePort)
                        End If
                        _udpLocalIPAddress = rdr("UDPLocalHost").ToString
                        If Not IsDBNull(rdr("UDPLocalPort")) AndAlso IsNumeric(rdr("UDPLocalPort")) Then
                            Integer.TryParse(rdr("UDPLocalPort"), _udpLocalPort)
                        End If
                    End If
                End Using
                conn2.Close()
            End Using
        End Using

        ' Columns come from the whole OutputModuleColumn table, not from this server's row. Only
        ' rows flagged Used are read.
        Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection
            Using cmd As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(
                "SELECT * " &
                "FROM [OutputModuleColumn] " &
                "WHERE [Used] = 1",
                conn
            )
                conn.Open()
                Using readOutputModuleColumns As System.Data.Common.DbDataReader = cmd.ExecuteReader()

                    If readOutputModuleColumns.HasRows Then
                        Do While readOutputModuleColumns.Read()
                            ' Only the first row read for each Type is kept, so a field can't
                            ' appear twice in a line. The Position of any later duplicate row is
                            ' ignored.
                            Dim column As OutputModuleColumn = Columns.FirstOrDefault(Function(x) x.OutputModuleType = readOutputModuleColumns("Type"))
                            If column Is Nothing Then
                                Columns.Add(New OutputModuleColumn() With {
                                    .OutputModuleType = readOutputModuleColumns("Type"),
                                    .Used = readOutputModuleColumns("Used"),
                                    .Position = readOutputModuleColumns("Position")
                                })
                            End If
                        Loop
                    End If
                End Using
                conn.Close()
            End Using
        End Using
    End Sub

    Public Sub Send(ByVal transType As Integer, ByVal timeStamp As Date, ByVal deviceNumber As Integer, ByVal deviceName As String, ByVal devieID As Guid, ByVal panelID As Guid, ByVal panelName As String, ByVal siteID As Guid, ByVal siteCustomID As String, ByVal siteName As String, ByVal credentialID As Guid, ByVal credentialNumber As String, ByVal personID As Guid, ByVal personCustomID As String, ByVal givenName As String, ByVal surname As String, ByVal email As String)
        ' The line is built only when at least one target exists. This is the same condition
        ' PanelCommError reports.
        If UDPOutput OrElse Not String.IsNullOrWhiteSpace(OutputFilePath) Then
            Dim message As New List(Of String)

            ' Rows with equal Position keep their read order because OrderBy is stable. A Type not
            ' listed in the Select adds nothing, so the line just has fewer fields.
            For Each col In Columns.OrderBy(Function(o) o.Position)
                Select Case col.OutputModuleType
                    Case OutputModuleTypes.TransactionType : message.Add(transType)
                    ' Milliseconds follow the seconds after a colon, not a dot.
                    Case OutputModuleTypes.TimeStamp : message.Add(Format(timeStamp, "yyyy-MM-dd HH:mm:ss:fff"))
                    Case OutputModuleTypes.DeviceID : message.Add(devieID.ToString)
                    Case OutputModuleTypes.DeviceNumber : message.Add(deviceNumber)
                    Case OutputModuleTypes.DeviceName : message.Add(deviceName)
                    Case OutputModuleTypes.PanelID : message.Add(panelID.ToString)
                    Case OutputModuleTypes.PanelName : message.Add(panelName)
                    Case OutputModuleTypes.SiteID : message.Add(siteID.ToString)
                    Case OutputModuleTypes.SiteCustomID : message.Add(siteCustomID)
                    Case OutputModuleTypes.SiteName : message.Add(siteName)
                    Case OutputModuleTypes.CredentialID : message.Add(credentialID.ToString)
                    Case OutputModuleTypes.CredentialNumber : message.Add(credentialNumber)
                    Case OutputModuleTypes.PersonID : message.Add(personID.ToString)
                    Case OutputModuleTypes.PersonCustomID : message.Add(personCustomID)
                    Case OutputModuleTypes.GivenName : message.Add(givenName)
                    Case OutputModuleTypes.Surname : message.Add(surname)
                    Case OutputModuleTypes.Email : message.Add(email)
                End Select
            Next

            Try
                If UDPOutput Then
                    ' Parse throws on a malformed local address. The Catch logs the error, and the
                    ' file write below still runs.
                    Dim localEndpoint As New IPEndPoint(IPAddress.Parse(UDPLocalIPAddress), UDPLocalPort)
                    ' Each call binds a new client to the fixed local port. If another socket
                    ' holds that port, the bind fails and the Catch handles it.
                    Using udpClient As New UdpClient(localEndpoint)
                        ' ASCII encoding turns any non-ASCII character in the datagram into a
                        ' question mark.
                        Dim udpBytes = System.Text.Encoding.ASCII.GetBytes(String.Join(",", message.Select(Function(m) QuoteField(m))))
                        udpClient.Send(udpBytes, udpBytes.Length, UDPRemoteHost, UDPRemotePort)
                    End Using
                End If
            Catch ex As Exception
                ' The logged text is the header, a blank line, the exception text and then the
                ' stack trace, each ending in a newline.
                ErrorManagement.LogError(
                    String.Format(
                        "{3}{0}{0}{1}{0}{2}{0}",
                        Environment.NewLine,
                        ex.ToString,
                        ex.StackTrace,
                        "UDP Error"
                    )
                )
            End Try

            Try
                If Not String.IsNullOrWhiteSpace(OutputFilePath) Then
                    ' True opens the file for appending and creates it if it is absent, so each
                    ' call adds one line.
                    Using outfile = My.Computer.FileSystem.OpenTextFileWriter(OutputFilePath, True)
                        outfile.WriteLine(
                            String.Join(",", message.Select(Function(m) QuoteField(m)))
                        )
                    End Using
                End If
            Catch ex As Exception
                ErrorManagement.LogError(
                    String.Format(
                        "{3}{0}{0}{1}{0}{2}{0}",
                        Environment.NewLine,
                        ex.ToString,
                        ex.StackTrace,
                        "Output File Path Error"
                    )
                )
            End Try

        End If
    End Sub

    Private Shared Function QuoteField(ByVal value As String) As String
        ' Values with no comma, quote, CR or LF pass through unchanged, and so does Nothing. For
        ' a"b,c the comma forces quoting: the inner quote is doubled and the result is "a""b,c".
        If value Is Nothing OrElse value.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
        Return """" & value.Replace("""", """""") & """"
    End Function

End Class
