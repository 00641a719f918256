' Copies schedule and access-level assignments read back from a panel into the database, one table
' per kind of item. Each method calls PollEpromStatus to fill sTempString, then treats each
' character as a one-byte time zone number for one input, output, floor or reader. Byte 0 and byte
' 255 each map to a fixed literal ID. Any other byte maps to the site's SiteTimeZones row with
' that number, or to Default_TimeZone_ID when the site has none. Every write is a separate UPDATE
' built with String.Format on a connection opened for that block and closed in a Finally.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.Win32
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Partial Class ValvivioBrivoNo
  Inherits System.ServiceProcess.ServiceBase

  'Communications Constants

  '#########################################################################


  '############################################################################################


#Region " Schedule Assignment Restore "
  ''' <summary>
  ''' Retrieve the Schedule Assignments for IOCBs.
  ''' </summary>
  Public Sub DRScheduleAssignmentIOCBs(Panel_ID As Guid, Site_ID As Guid, SerialNumber As String, Default_TimeZone_ID As Guid)
    Dim iCount As Integer
    Dim sTempString As String
    Dim sReplyString As String

    ' The same reply buffer is passed to both PollEpromStatus calls below; it is cleared once
    ' here, not between them.
    sReplyString = vbNullString

    '################################  IOCB Input Schedule Assignments ##############################
    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Input Schedule Assignment")

    ' The Attempt entry above is always followed by exactly one Finished or Failed entry. The
    ' outputs block below runs whatever happens here.
    If PollEpromStatus(SerialNumber, sReplyString, 9488, 64, 0, 0, sTempString) Then

      Dim objCmd As DbCommand
      Dim objConn As DbConnection
      ' The connection is opened only after a successful poll, so a failed read never touches the
      ' database.
      objConn = DAL.Common.GetNewConnection
      objConn.Open()
      Try


      ' Character n of sTempString belongs to the input whose Number is n, and Mid counts from 1.
      For iCount = 1 To 64
        ' Placeholders are {0} Panel_ID, {1} Site_ID, {2} input number, {3} byte value and {4}
        ' default ID. The CASE over COUNT always returns one row, so a byte with no matching time
        ' zone still gets a value. Example: byte 7 becomes that site's TimeZoneNumber 7 ID if it
        ' exists, otherwise the default. Type = 1 limits the update to inputs.
        objCmd = DAL.Common.GetNewCommand(String.Format("UPDATE IOCB SET TimeZone_ID = " & _
                                           If(AscB(Mid(sTempString, iCount, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", _
                                           If(AscB(Mid(sTempString, iCount, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", _
                                           "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " & _
                                           " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3})" & _
                                           " ELSE  '{4}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                  "WHERE Panel_ID = '{0}' AND Number = {2}" & _
                                  " AND Type = 1", Panel_ID, Site_ID, iCount, AscB(Mid(sTempString, iCount, 1)), Default_TimeZone_ID.ToString), objConn)

        ' No transaction wraps the loop. If one update throws, earlier rows stay changed, the
        ' Finally closes the connection and the Finished entry is not written.
        objCmd.ExecuteNonQuery()

      Next

      Finally
      objConn.Close()
      End Try

      WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Input Schedule Assignment")

    Else
      ' Nothing in the database is changed when the read fails.
      WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Input Schedule Assignment")
    End If

    '################################  IOCB Output Schedule Assignments ##############################
    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Output Schedule Assignment")

    ' Same steps for outputs, but reading from 9728 instead of 9488.
    If PollEpromStatus(SerialNumber, sReplyString, 9728, 64, 0, 0, sTempString) Then

      Dim objCmd As DbCommand
      Dim objConn As DbConnection
      objConn = DAL.Common.GetNewConnection
      objConn.Open()
      Try


      For iCount = 1 To 64
        ' Identical to the inputs update except Type = 0.
        objCmd = DAL.Common.GetNewCommand(String.Format("UPDATE IOCB SET TimeZone_ID = " & _
                                           If(AscB(Mid(sTempString, iCount, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", _
                                                  If(AscB(Mid(sTempString, iCount, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", _
                                           "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " & _
                                           " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3})" & _
                                           " ELSE  '{4}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                  "WHERE Panel_ID = '{0}' AND Number = {2}" & _
                                  " AND Type = 0", Panel_ID, Site_ID, iCount, AscB(Mid(sTempString, iCount, 1)), Default_TimeZone_ID.ToString), objConn)

        objCmd.ExecuteNonQuery()


      Next

      Finally
      objConn.Close()
      End Try

      WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Output Schedule Assignment")

    Else
      WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Output Schedule Assignment")
    End If

  End Sub

  ''' <summary>
  ''' Restores the floor time zone assignments for one panel, reading one block and writing up to
  ''' Floors rows.
  ''' </summary>
  Public Sub DRScheduleAssignmentFloors(Panel_ID As Guid, Site_ID As Guid, SerialNumber As String, Floors As Integer, Default_TimeZone_ID As Guid)
    Dim iCount As Integer
    Dim sTempString As String
    Dim sReplyString As String
    Dim objCmd As DbCommand
    Dim objConn As DbConnection

    sReplyString = vbNullString

    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Floor Schedule Assignment")

    ' The block requested is 40 long, and the loop below reads the first Floors characters of it.
    If PollEpromStatus(SerialNumber, sReplyString, 924, 40, 0, 0, sTempString) Then

      ' Unlike the group methods, the connection is created only when the read succeeds.
      objConn = DAL.Common.GetNewConnection
      objConn.Open()
      Try

      For iCount = 1 To Floors
        ' Floor has no Panel_ID column, so the UPDATE...FROM join reaches the panel through
        ' BankFloors and ECU. Every floor with this Number in any bank served by an ECU on the
        ' panel gets the same value.
        objCmd = DAL.Common.GetNewCommand(String.Format("UPDATE Floor SET TimeZone_ID = " & _
                                           If(AscB(Mid(sTempString, iCount, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", _
                                                  If(AscB(Mid(sTempString, iCount, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", _
                                           "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " & _
                                           " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3})" & _
                                           " ELSE  '{4}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                  "FROM Floor " & _
                                  "INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID " & _
                                  "INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID " & _
                                  "WHERE ECU.Panel_ID = '{0}'" & _
                                  " AND Floor.Number = {2} ", Panel_ID, Site_ID, iCount, AscB(Mid(sTempString, iCount, 1)), Default_TimeZone_ID.ToString), objConn)

        objCmd.ExecuteNonQuery()

      Next

      Finally
      objConn.Close()
      End Try


      WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Floor Schedule Assignment")
    Else
      WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Floor Schedule Assignment")
    End If

  End Sub

  ''' <summary>
  ''' Restores door group access time zones, making one panel read per group and one update per
  ''' reader.
  ''' </summary>
  Public Sub DRDoorGroupAccess(Panel_ID As Guid, Site_ID As Guid, SerialNumber As String, Readers As Integer, Default_TimeZone_ID As Guid)
    Dim iCount As Integer
    Dim sTempString As String
    Dim sReplyString As String

    sReplyString = vbNullString

    Dim objCmd As DbCommand
    Dim objConn As DbConnection
    ' One connection serves all 511 group reads and their updates. It is opened before the loop
    ' and closed in the Finally.
    objConn = DAL.Common.GetNewConnection()

    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Group Access Levels")

    objConn.Open()
    Try

    For Group_Number As Integer = 1 To 511

      ' Each poll starts with an empty buffer rather than the previous group's bytes.
      sTempString = Nothing
      ' Each group has its own 8-wide slot. Group 1 starts at 8192, group 2 at 8200, and group 511
      ' at 8192 + 510 * 8 = 12272. A failed read skips only that group and leaves no log entry.
      If PollEpromStatus(SerialNumber, sReplyString, 8192 + ((Group_Number - 1) * 8), 8, 3, 0, sTempString) Then

        For iCount = 1 To Readers

          ' Here {4} is the reader number and {5} is the default ID. The scalar subqueries select
          ' the reader by panel and number and the group by site and number. When either finds no
          ' row, the comparison is against NULL and no row is updated.
          objCmd = DAL.Common.GetNewCommand(String.Format("UPDATE DoorGroupAccessLevel SET TimeZone_ID = " & _
                                            If(AscB(Mid(sTempString, iCount, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", _
                                                  If(AscB(Mid(sTempString, iCount, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", _
                                           "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " & _
                                           " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3})" & _
                                           " ELSE  '{5}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                  "WHERE Reader_ID = (SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = '{0}' AND Number = {4}) " & _
                                  "AND Group_ID = (SELECT [Group].ID From [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " & _
                                                        "WHERE SiteGroups.Site_ID = '{1}' AND [Group].Number = {2}) ", Panel_ID, Site_ID, Group_Number, AscB(Mid(sTempString, iCount, 1)), iCount, Default_TimeZone_ID.ToString), objConn)

          objCmd.ExecuteNonQuery()

        Next


      End If
    Next

    Finally
    objConn.Close()
    End Try

    ' Logged as Finished even if some group reads failed. This method never writes a Failed entry.
    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Group Access Levels")

  End Sub

  ''' <summary>
  ''' Restores elevator group access time zones, making one panel read per group and one update per
  ''' floor.
  ''' </summary>
  Public Sub DRElevatorGroupAccess(Panel_ID As Guid, Site_ID As Guid, SerialNumber As String, Floors As Integer, Default_TimeZone_ID As Guid)
    Dim iCount As Integer
    Dim sTempString As String
    Dim sReplyString As String

    sReplyString = vbNullString

    Dim objCmd As DbCommand
    Dim objConn As DbConnection
    objConn = DAL.Common.GetNewConnection()

    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Elevator Group Access Levels")

    objConn.Open()
    Try

    For Group_Number As Integer = 1 To 511

      sTempString = Nothing
      ' Slots here are 40 wide, starting at the same base as door groups. Group 2 starts at 8192 +
      ' 40 = 8232, and group 511 at 8192 + 510 * 40 = 28592.
      If PollEpromStatus(SerialNumber, sReplyString, 8192 + ((Group_Number - 1) * 40), 40, 3, 0, sTempString) Then

        For iCount = 1 To Floors

          ' The floor is found by number among the floors of banks whose ECU is on this panel, and
          ' the group by number within the site. Both lookups are scalar subqueries, so a missing
          ' match updates nothing.
          objCmd = DAL.Common.GetNewCommand(String.Format("UPDATE ElevatorGroupAccessLevel SET TimeZone_ID = " & _
                                          If(AscB(Mid(sTempString, iCount, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", _
                                                  If(AscB(Mid(sTempString, iCount, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", _
                                           "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " & _
                                           " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3})" & _
                                           " ELSE  '{5}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                  "WHERE Floor_ID = (SELECT Floor.ID " & _
                                                    "FROM Floor WITH (NOLOCK) " & _
                                                    "INNER JOIN BankFloors WITH (NOLOCK) " & _
                                                    "ON BankFloors.Floor_ID = Floor.ID " & _
                                                    "INNER JOIN ECU WITH (NOLOCK) ON ECU.Bank_ID = BankFloors.Bank_ID " & _
                                                    "WHERE ECU.Panel_ID = '{0}' AND Floor.Number = {4}) " & _
                                  "AND Group_ID = (SELECT [Group].ID From [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " & _
                                                        "WHERE SiteGroups.Site_ID = '{1}' AND [Group].Number = {2}) ", Panel_ID, Site_ID, Group_Number, AscB(Mid(sTempString, iCount, 1)), iCount, Default_TimeZone_ID.ToString), objConn)

          objCmd.ExecuteNonQuery()

        Next

      End If
    Next

    Finally
    objConn.Close()
    End Try

    ' As with door groups, failed group reads are skipped silently and this entry is always
    ' written.
    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Elevator Group Access Levels")

  End Sub

#End Region

End Class
