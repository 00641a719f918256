' Loads panel polling data and transaction-setting lookups from the SQL database for the service.
' LoadACUList fills an array of panel records for one comms master on a site. UpdateIPAddress
' writes an IP address to that master and its slave panels. PanelStatusNotCommunicating sends the
' master IDs in the shared IPList, together with CommsID, to a stored procedure and forwards the
' rows it returns to the output module. GetTransactionSettings finds the active transaction
' settings for a device and transaction type, and GetTransSettingsLoggingFileter turns those
' settings into logging settings, choosing on or off by schedule. Each method opens its own
' connection through DAL.Common.
Imports System
Imports Chilkat
Imports System.Data.Common
Imports System.Data.SqlClient

Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Besides being a public constant, its value of 50 is used as the NVarChar size of the IP
    ''' parameter in UpdateIPAddress.
    ''' </summary>
    Public Const DOORALARM_STATUS As Integer = 50


    ''' <summary>
    ''' Each thread has its own copy of this flag, False by default. It widens the status filter in
    ''' LoadACUList: when True, any panel whose DeviceStatus.Status is not 1 is loaded; when False,
    ''' only panels with status 0 or 3.
    ''' </summary>
    <ThreadStatic> Private Shared CheckInactive As Boolean

    ''' <summary>
    ''' Returns the number of panels written into ACUList, indexed from 0. The panels are those on
    ''' pSiteID that are Master_ID itself or use it as comms master, whose CommsLocation equals
    ''' CommsID, with comms type 2 and a listed panel type, not deleted, on a site whose polling is
    ''' not suspended.
    ''' </summary>
    Function LoadACUList(ByVal Master_ID As Guid, ByVal pSiteID As Guid, ByRef ACUList() As ACUListType) As Integer
        On Error GoTo LoadACUList_Error
        Dim SQL As String = Nothing
        Dim DR As DbDataReader
        Dim PanelList As Integer

        ' Stays -1 when no row is read. An error jumps to the label at the end, which logs it
        ' and returns -1.
        LoadACUList = -1

        ' ACUList always keeps at least one element. With no rows it holds only this default
        ' entry, and the first row read overwrites it.
        ReDim ACUList(0)
        ACUList(0).Id = Guid.Empty
        ACUList(0).Serial = Space(7)
        ACUList(0).Password = Space(8)
        ACUList(0).OldPass = ""
        ACUList(0).ACUType = 0
        ACUList(0).ACUConnectionType = 0
        ACUList(0).ACUPort = 1
        ACUList(0).ACUIP = ""
        ACUList(0).ACUPortSpeed = 5
        ACUList(0).ACUStatus = -1
        ACUList(0).CommsErrorCount = 0
        If Not Master_ID.Equals(Guid.Empty) Then

            SQL = String.Format("SELECT Panel.ID, " &
          "Panel.Type, " &
          "Panel.SerialNumber, " &
          "Panel.Password, " &
          "Panel.OldPassword, " &
          "Panel.CommsReceiverIPAddress, " &
          "Panel.CommsType, " &
          "Panel.CommsPort, " &
          "Panel.CommsBaudRate, " &
          "DeviceStatus.Status, " &
          "DeviceStatus.CommsErrorCount, " &
          "Panel.RegionalTimeZone, " &
          "Panel.Number, " &
          "Panel.Name, " &
          "Site.Name AS SiteName, " &
          "Site.ID AS Site_ID, " &
          "Site.CustomID " &
          "FROM Panel WITH (NOLOCK) " &
          "INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID " &
          "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
          "WHERE Panel.Site_ID = @Site_ID " &
          "AND Panel.Deleted = 0 " &
          "AND Panel.CommsType = 2 " &
          "AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) " &
          "AND {0} " &
          "AND (Panel.ID = @Master_ID OR Panel.CommsMasterPanel_ID = @Master_ID) " &
          "AND Panel.CommsLocation = @ID " &
          "AND Site.PollingSuspended = 0 ",
        If(CheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"))

        End If

        ' Each call opens a fresh connection. The explicit Close is followed by disposal at End
        ' Using.
        Using DBCon As DbConnection = DAL.Common.GetNewConnection,
        DBCmd As DbCommand = DAL.Common.GetNewCommand(SQL, DBCon)
            DBCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
            DBCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, pSiteID))
            DBCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Master_ID", DbDataType.UniqueIdentifier, 16, Master_ID))
            DBCon.Open()
            Using rdr As DbDataReader = DBCmd.ExecuteReader
                If rdr.HasRows Then
                    DR = rdr
                    While DR.Read
                        ' Keeps a running count, and PanelList is the zero-based slot. For
                        ' example, on the third row the count goes from 2 to 3 and the array is
                        ' grown to indices 0 to 2.
                        LoadACUList = IIf(LoadACUList = -1, 1, LoadACUList + 1)
                        PanelList = LoadACUList - 1
                        ReDim Preserve ACUList(PanelList)
                        ' The record length depends on In17ByteMode.
                        ACUList(PanelList).TransactionLength = If(In17ByteMode, SETPANEL_AUTOCOLLECTACTIVITIES, SETPANEL_SETREADERACCESSMODES)
                        ACUList(PanelList).Name = DR("Name")
                        ACUList(PanelList).SiteName = DR("SiteName")
                        ACUList(PanelList).Site_ID = CType(DR("Site_ID"), Guid)
                        If Not IsDBNull(DR("CustomID")) Then
                            ACUList(PanelList).SiteCustomID = DR("CustomID")
                        End If
                        ACUList(PanelList).Number = DR("Number")
                        ACUList(PanelList).ACUType = DR("Type")
                        ACUList(PanelList).RegionalTimeZone = DR("RegionalTimeZone")
                        ACUList(PanelList).Serial = DR("SerialNumber")
                        ACUList(PanelList).ACUStatus = DR("Status")

                        ' The query only returns types 0 to 5, 10 and 12, so each of these maps to
                        ' itself; Case Else would set 0 for any other type.
                        Select Case DR("Type")
                            Case 0
                                ACUList(PanelList).ACUType = 0
                            Case 1
                                ACUList(PanelList).ACUType = 1
                            Case 2
                                ACUList(PanelList).ACUType = 2
                            Case 3
                                ACUList(PanelList).ACUType = 3
                            Case 4
                                ACUList(PanelList).ACUType = 4
                            Case 5
                                ACUList(PanelList).ACUType = 5
                            Case 10
                                ACUList(PanelList).ACUType = 10
                            Case 12
                                ACUList(PanelList).ACUType = 12
                            Case Else
                                ACUList(PanelList).ACUType = 0
                        End Select

                        ACUList(PanelList).Id = CType(DR("ID"), Guid)
                        ACUList(PanelList).Password = DR("Password")
                        ' When no old password is stored, the current password is used as OldPass.
                        If Not IsDBNull(DR("OldPassword")) Then
                            ACUList(PanelList).OldPass = CType(DR("OldPassword"), String)
                        Else
                            ACUList(PanelList).OldPass = DR("Password")
                        End If

                        If Not IsDBNull(DR("CommsErrorCount")) Then
                            ACUList(PanelList).CommsErrorCount = DR("CommsErrorCount")
                        Else
                            ACUList(PanelList).CommsErrorCount = 0
                        End If

                        ' A null baud code sets 0, while codes other than 0 and 1 leave
                        ' ACUPortSpeed as it already was.
                        If Not IsDBNull(DR("CommsBaudRate")) Then
                            Select Case DR("CommsBaudRate")
                                Case 0
                                    ACUList(PanelList).ACUPortSpeed = 0
                                Case 1
                                    ACUList(PanelList).ACUPortSpeed = 1
                            End Select
                        Else
                            ACUList(PanelList).ACUPortSpeed = 0
                        End If

                        ' The WHERE clause admits only CommsType 2, so this branch runs for every
                        ' row read. It sets the port and the receiver IP, using an empty string
                        ' for a null IP.
                        Select Case DR("CommsType")
                            Case 2
                                ACUList(PanelList).ACUConnectionType = 2
                                ACUList(PanelList).ACUPort = DR("CommsPort")
                                If Not IsDBNull(DR("CommsReceiverIPAddress")) Then
                                    ACUList(PanelList).ACUIP = DR("CommsReceiverIPAddress")
                                Else
                                    ACUList(PanelList).ACUIP = ""
                                End If
                        End Select
                    End While
                End If
            End Using
            DBCon.Close()
        End Using
        Exit Function

' Rows read before the failure stay in ACUList.
LoadACUList_Error:
        EventLog1.WriteEntry(String.Format("Failed to load ACU list ({0})", Err.Description))
        LoadACUList = -1
    End Function

    ''' <summary>
    ''' Writes IP to the master panel and to every panel whose CommsMasterPanel_ID is Master_ID.
    ''' </summary>
    Private Sub UpdateIPAddress(ByVal Master_ID As Guid, ByVal IP As String)
        Try
            Dim SQL As String = "UPDATE Panel " &
                                 "SET CommsIPAddress = @IP " &
                                 "WHERE ID = @Master_ID OR CommsMasterPanel_ID = @Master_ID "


                Using DBCon As DbConnection = DAL.Common.GetNewConnection,
                DBCmd As DbCommand = DAL.Common.GetNewCommand(SQL, DBCon)
                    DBCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@IP", DbDataType.NVarChar, DOORALARM_STATUS, IP))
                    DBCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Master_ID", DbDataType.UniqueIdentifier, 16, Master_ID))
                    DBCon.Open()
                    DBCmd.ExecuteNonQuery()
                    DBCon.Close()
                End Using

        Catch ex As Exception
            ' Errors are logged with the IP and are not rethrown.
            EventLog1.WriteEntry(String.Format("Failed to update IP address ({0})", IP))
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing unless IPList exists and CommsID is set.
    ''' </summary>
    Private Sub PanelStatusNotCommunicating()
        If IPList IsNot Nothing AndAlso Not CommsID.Equals(Guid.Empty) Then

            Dim SQL As New Text.StringBuilder
            SQL.Append("DECLARE @PanelIDs IDsTable;")
            ' IPList is locked only while its IDs are copied into the batch text, so the database
            ' call runs without holding the lock.
            SyncLock IPList
                For Each Row As IPListType In IPList
                    ' Each master ID becomes one INSERT into the table variable. An empty IPList
                    ' sends an empty table to the procedure.
                    SQL.Append(String.Format("INSERT INTO @PanelIDs (ID) VALUES ('{0}');", Row.Master_ID))
                Next
            End SyncLock

            Dim dt As New DataTable
            SQL.Append("EXEC [sp_UpdateReversePanelsNotCommunicatingErrorCount] @PanelIDs = @PanelIDs, @CommsID = @CommsID;")
            Using DBCon As DbConnection = DAL.Common.GetNewConnection,
                    DBCmd As DbCommand = DAL.Common.GetNewCommand(SQL.ToString, DBCon)
                DBCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@CommsID", DbDataType.UniqueIdentifier, 16, CommsID))
                DBCon.Open()
                ' Rows returned by the stored procedure are buffered in dt before the connection
                ' closes.
                dt.Load(DBCmd.ExecuteReader())
                DBCon.Close()
            End Using

            ' Each returned row goes to OutputModuleSettings.Send only when UDP output is on or an
            ' output file path is set. The panel name fills both name positions, and the remaining
            ' arguments get empty values.
            If OutputModuleSettings.UDPOutput OrElse Not String.IsNullOrWhiteSpace(OutputModuleSettings.OutputFilePath) Then
                For Each dr As DataRow In dt.Rows
                    OutputModuleSettings.Send(dr("TransType"), dr("DateTime"), dr("Device_Number"), dr("PanelName"), Guid.Empty, dr("Panel_ID"), dr("PanelName"), dr("Site_ID"), dr("SiteCustomID"), dr("SiteName"), Guid.Empty, String.Empty, Guid.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns the TransactionSettings_ID from the first matching row with active settings, or
    ''' Guid.Empty when there is none.
    ''' </summary>
    Public Shared Function GetTransactionSettings(ByVal Device_ID As Guid, ByVal TransType As Integer) As Guid
        Using DBCon As DbConnection = DAL.Common.GetNewConnection
            Dim SQL As String = Nothing
            Select Case TransType
                ' For these transaction types, Device_ID is treated as a reader, and the setting
                ' is looked up on the door that DoorReaders links to it.
                Case 1, 2, 24 To 30, 39, 61, 79, 80 To 83, 158
                    SQL = "SELECT DeviceTransaction.TransactionSettings_ID " & _
                               "FROM DeviceTransaction WITH (NOLOCK) " & _
                               "INNER JOIN TransactionSettings WITH (NOLOCK) ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID " & _
                               "WHERE DeviceTransaction.Device_ID = (SELECT Door.ID " & _
                                                             "FROM Door WITH (NOLOCK) " & _
                                                             "INNER JOIN DoorReaders WITH (NOLOCK) ON DoorReaders.Door_ID = Door.ID " & _
                                                             "WHERE DoorReaders.Reader_ID = @Device_ID ) " & _
                                 "AND DeviceTransaction.TransactionType = @TransType " & _
                                 "AND TransactionSettings.Active = 1 "
                Case Else
                    SQL = "SELECT DeviceTransaction.TransactionSettings_ID " &
                                "FROM DeviceTransaction WITH (NOLOCK) " &
                                "INNER JOIN TransactionSettings WITH (NOLOCK) ON TransactionSettings.ID = DeviceTransaction.TransactionSettings_ID " &
                                "WHERE DeviceTransaction.Device_ID = @Device_ID " &
                                  "AND DeviceTransaction.TransactionType = @TransType " &
                                  "AND TransactionSettings.Active = 1 "
            End Select
            Using DBCmd As DbCommand = DAL.Common.GetNewCommand(SQL, DBCon)
                DBCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Device_ID))
                DBCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransType", DbDataType.Int, 4, TransType))
                DBCon.Open()
                Using dbr As DbDataReader = DBCmd.ExecuteReader
                    If dbr.HasRows Then
                        dbr.Read()
                        ' Returning here passes through the Using blocks, which dispose the
                        ' reader, command and connection.
                        Return dbr("TransactionSettings_ID")
                    End If
                End Using
                DBCon.Close()
            End Using
        End Using
        Return Guid.Empty
    End Function


    ''' <summary>
    ''' Returns the string "N" when the settings have no logging filter. Otherwise it returns what
    ''' GetLoggingSettings gives for the on or off settings ID.
    ''' </summary>
    Function GetTransSettingsLoggingFileter(ByVal TransSetting_ID As Guid, ByVal TransDate As Date, ByVal Site_ID As Guid, ByVal Panel_ID As Guid) As Object
        Dim TimeZone_ID As Guid = Guid.Empty
        Dim LoggingSettingsOn_ID As Guid = Guid.Empty
        Dim LoggingSettingsOff_ID As Guid = Guid.Empty
        Using DBCon As DbConnection = DAL.Common.GetNewConnection,
        DBCmd As DbCommand = DAL.Common.GetNewCommand("SELECT LoggingFilter.TimeZone_ID, " &
                                                    "LoggingFilter.LoggingSettingsOn_ID, " &
                                                    "LoggingFilter.LoggingSettingsOff_ID " &
                                               "FROM LoggingFilter WITH (NOLOCK) " &
                                               "WHERE LoggingFilter.TransactionSettings_ID = @TransSetting_ID ", DBCon)
            DBCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransSetting_ID", DbDataType.UniqueIdentifier, 16, TransSetting_ID))
            DBCon.Open()
            Using dbr As DbDataReader = DBCmd.ExecuteReader
                If dbr.HasRows Then
                    ' When several filter rows exist, the last one read wins.
                    While dbr.Read
                        TimeZone_ID = dbr("TimeZone_ID")
                        LoggingSettingsOn_ID = dbr("LoggingSettingsOn_ID")
                        LoggingSettingsOff_ID = dbr("LoggingSettingsOff_ID")
                    End While
                End If
            End Using
            DBCon.Close()
        End Using

        If Not TimeZone_ID.Equals(Guid.Empty) Then
            ' This fixed time zone ID selects the on settings without checking the schedule.
            If TimeZone_ID = New Guid("846E966E-2400-2400-2400-2400846E966E") Then
                Return GetLoggingSettings(LoggingSettingsOn_ID)
            Else
                ' For any other time zone, ScheduleOn decides from the transaction date, site and
                ' panel whether the on or off settings apply.
                If ScheduleOn(TimeZone_ID, TransDate, Site_ID, Panel_ID) Then
                    Return GetLoggingSettings(LoggingSettingsOn_ID)
                Else
                    Return GetLoggingSettings(LoggingSettingsOff_ID)
                End If
            End If
        Else
            Return "N"
        End If
    End Function

End Class
