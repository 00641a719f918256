' Rebuilds time-zone assignments in the database from what a panel holds in memory: IOCB input and
' output schedules, floor schedules, and per-group access levels for doors and elevator floors.
' Each routine reads panel memory through a PanelPoll, defaulting to PollEprom, then runs one
' UPDATE per byte over a connection it opens and closes itself. Every byte becomes a time-zone ID
' the same way: 0 and 255 map to two fixed IDs, and any other value is looked up by number among
' the site's time zones, falling back to the caller's default. The routines share only the
' constants and can be called in any order.
Imports GalriVex.DAL
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.Data.Common
Imports GalriVex.FileOperations
Imports System.Drawing.Printing

Imports System.Data.OleDb
Imports GalriVex.CommsFactory
Imports GalriVex.Util
Partial Friend Class DisasterRecovery

#Region "BankBoard WorkStation Commands"
    ' The protocol numbers these methods use, as the communication services name them.
    Private Const SETPANEL_MASTERPIN As Integer = 11, SETPANEL_DOORNAMES As Integer = 12, SETPANEL_DOORTIMER2 As Integer = 20,
                  SETPANEL_TZ As Integer = 40, READERDIAG_ENTRY As Integer = 64

    ''' <summary>
    ''' A read of panel memory on the caller's link: the communication services pass their own
    ''' PollEpromStatus or PollPanelTypeStatus; this library's callers pass none and read over its
    ''' port (PollEprom, Commands.PollPanelType).
    ''' </summary>
    Friend Delegate Function PanelPoll(ByVal SerialNumber As String, ByVal Package As String, ByVal Location As Long, ByVal Amount As Long, ByVal Bank As Integer, ByVal Connection As Integer, ByRef Answer As String) As Boolean

    ''' <summary>
    ''' Connection is accepted to fit PanelPoll but is not forwarded; Status.PollEpromStatus
    ''' receives only the serial number, package, location, amount and bank.
    ''' </summary>
    Private Shared Function PollEprom(ByVal SerialNumber As String, ByVal Package As String, ByVal Location As Long, ByVal Amount As Long, ByVal Bank As Integer, ByVal Connection As Integer, ByRef Answer As String) As Boolean
        Return Status.PollEpromStatus(SerialNumber, Package, Location, Amount, Bank, Answer)
    End Function
#End Region

#Region "Disaster Recovery Methods"

    ''' <summary>
    ''' The input and output sections run independently, so the output section still runs when the
    ''' input read fails, and each writes only the rows its own read covers.
    ''' </summary>
    Friend Shared Sub DRScheduleAssignmentIOCBs(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Default_TimeZone_ID As Guid, Optional ByVal PollEpromStatus As PanelPoll = Nothing)
      ' With no poller given, reads go through PollEprom; a caller on its own link passes its own
      ' poller and the same decoding runs on its answer.
      If PollEpromStatus Is Nothing Then PollEpromStatus = AddressOf PollEprom

      Dim IOCBValues As String = Nothing
      Dim CleanValue As String = Nothing

      ' Each section logs code 12 before polling, then 20 once its updates finish, or 11 if the
      ' poll returns False, in which case the IOCB table is left untouched.
      WriteSystemLog(Site_ID, SETPANEL_DOORNAMES, "Disaster Recovery: Retrieve IOCB Input Schedule Assignment")

      ' CleanValue is never assigned, so the package argument is always Nothing. This reads 64
      ' bytes from location 9488, bank 0, into IOCBValues by reference, one byte per input IOCB
      ' number.
      If (PollEpromStatus(SerialNumber, CleanValue, 9488, READERDIAG_ENTRY, 0, 0, IOCBValues)) Then
        Dim cn2 As DbConnection = DAL.Common.GetNewConnection()
        cn2.Open()
        For i As Integer = 1 To READERDIAG_ENTRY
          ' Byte i sets the input IOCB with Number i (Type = 1). For example, if byte 3 is 5, IOCB
          ' 3 gets the site's time zone numbered 5, or Default_TimeZone_ID when the site has none
          ' with that number. The COUNT wrapper is what makes the default apply, because an
          ' aggregate without GROUP BY still returns one row when nothing matches, whereas the
          ' inner SELECT alone would give NULL.
          DAL.Common.GetNewCommand(String.Format("UPDATE IOCB SET TimeZone_ID = " & If(AscB(Mid(IOCBValues, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", If(AscB(Mid(IOCBValues, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{4}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                              "WHERE Panel_ID = '{0}' AND Number = {2} AND Type = 1", Panel_ID, Site_ID, i, AscB(Mid(IOCBValues, i, 1)), Default_TimeZone_ID.ToString()), cn2).ExecuteNonQuery()
        Next
        cn2.Close()
        WriteSystemLog(Site_ID, SETPANEL_DOORTIMER2, "Disaster Recovery: Retrieve IOCB Input Schedule Assignment")
      Else
        WriteSystemLog(Site_ID, SETPANEL_MASTERPIN, "Disaster Recovery: Retrieve IOCB Input Schedule Assignment")
      End If
      WriteSystemLog(Site_ID, SETPANEL_DOORNAMES, "Disaster Recovery: Retrieve IOCB Output Schedule Assignment")

      ' The same 64-byte read, this time from location 9728, overwrites IOCBValues, and its bytes
      ' go to the output IOCBs (Type = 0) through the same mapping.
      If (PollEpromStatus(SerialNumber, CleanValue, 9728, READERDIAG_ENTRY, 0, 0, IOCBValues)) Then
        Dim cn2 As DbConnection = DAL.Common.GetNewConnection()
        cn2.Open()
        For i As Integer = 1 To READERDIAG_ENTRY
          DAL.Common.GetNewCommand(String.Format("UPDATE IOCB SET TimeZone_ID = " & If(AscB(Mid(IOCBValues, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", If(AscB(Mid(IOCBValues, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{4}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                              "WHERE Panel_ID = '{0}' AND Number = {2} AND Type = 0", Panel_ID, Site_ID, i, AscB(Mid(IOCBValues, i, 1)), Default_TimeZone_ID.ToString()), cn2).ExecuteNonQuery()
        Next
        cn2.Close()
        WriteSystemLog(Site_ID, SETPANEL_DOORTIMER2, "Disaster Recovery: Retrieve IOCB Output Schedule Assignment")
      Else
        WriteSystemLog(Site_ID, SETPANEL_MASTERPIN, "Disaster Recovery: Retrieve IOCB Output Schedule Assignment")
      End If

    End Sub

    Friend Shared Sub DRScheduleAssignmentFloors(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Floors As Integer, ByVal Default_TimeZone_ID As Guid, Optional ByVal PollEpromStatus As PanelPoll = Nothing)
      If PollEpromStatus Is Nothing Then PollEpromStatus = AddressOf PollEprom

      Dim FloorValues As String = Nothing
      Dim CleanValue As String = Nothing

      WriteSystemLog(Site_ID, SETPANEL_DOORNAMES, "Disaster Recovery: Retrieve Floor Schedule Assignment")

      ' Floor schedules are 40 bytes from location 924, bank 0, with byte i belonging to floor
      ' number i, so only floors 1 to 40 have a byte requested for them.
      If (PollEpromStatus(SerialNumber, CleanValue, 924, SETPANEL_TZ, 0, 0, FloorValues)) Then
        Dim cn2 As DbConnection = DAL.Common.GetNewConnection()
        cn2.Open()
        For i As Integer = 1 To Floors
          ' The UPDATE ... FROM join reaches floors through BankFloors and this panel's ECU rows,
          ' so every floor with number i in any bank linked to the panel's ECUs gets the same
          ' value.
          DAL.Common.GetNewCommand(String.Format("UPDATE Floor SET TimeZone_ID = " & If(AscB(Mid(FloorValues, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", If(AscB(Mid(FloorValues, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{4}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                   "FROM Floor INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID WHERE ECU.Panel_ID = '{0}' AND Floor.Number = {2} ", Panel_ID, Site_ID, i, AscB(Mid(FloorValues, i, 1)), Default_TimeZone_ID.ToString()), cn2).ExecuteNonQuery()
        Next
        cn2.Close()
        ' Both outcomes log code 12, the same code as the start entry.
        WriteSystemLog(Site_ID, SETPANEL_DOORNAMES, "Disaster Recovery: Retrieve Floor Schedule Assignment")
      Else
        WriteSystemLog(Site_ID, SETPANEL_DOORNAMES, "Disaster Recovery: Retrieve Floor Schedule Assignment")
      End If
    End Sub

    ''' <summary>
    ''' Readers sets how many bytes of each group's block are applied.
    ''' </summary>
    Friend Shared Sub DRDoorGroupAccess(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Readers As Integer, ByVal Default_TimeZone_ID As Guid, Optional ByVal PollEpromStatus As PanelPoll = Nothing)
      If PollEpromStatus Is Nothing Then PollEpromStatus = AddressOf PollEprom
      ' A single connection serves all 511 groups; it is opened once before the loop and closed
      ' after it.
      Dim cn2 As DbConnection = DAL.Common.GetNewConnection()

      Dim AccessLevelBytes As String
      Dim CleanValue As String = Nothing

      WriteSystemLog(Site_ID, SETPANEL_DOORNAMES, "Disaster Recovery: Retrieve Door Group Access Levels")

      cn2.Open()

      'loop through the 511 groups
      For l As Integer = 1 To 511

        AccessLevelBytes = Nothing

        'poll the reader in the correct memory location for access versus number of readers
        If (PollEpromStatus(SerialNumber, CleanValue, &H2000 + ((l - 1) * 8), 8, 3, 0, AccessLevelBytes)) Then

          For i As Integer = 1 To Readers
            ' Byte i is the level of reader number i for group l. The reader is found by panel and
            ' number, and the group by site membership and number. If either subquery finds no
            ' row, the comparison is with NULL and nothing is updated. Placeholder {5} holds the
            ' default here because {4} is the reader number. Only 8 bytes are read per group, so
            ' reader numbers above 8 have no byte requested.
            DAL.Common.GetNewCommand(String.Format("UPDATE DoorGroupAccessLevel SET TimeZone_ID = " & If(AscB(Mid(AccessLevelBytes, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", If(AscB(Mid(AccessLevelBytes, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{5}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                         "WHERE Reader_ID = (SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = '{0}' AND Number = {4}) AND Group_ID = (SELECT [Group].ID From [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE SiteGroups.Site_ID = '{1}' AND [Group].Number = {2}) ", Panel_ID, Site_ID, l, AscB(Mid(AccessLevelBytes, i, 1)), i, Default_TimeZone_ID.ToString()), cn2).ExecuteNonQuery()
          Next

        End If
      Next

      cn2.Close()
      ' Code 20 is logged once after the loop, even when some group reads failed.
      WriteSystemLog(Site_ID, SETPANEL_DOORTIMER2, "Disaster Recovery: Retrieve Door Group Access Levels")
    End Sub

    Friend Shared Sub DRElevatorGroupAccess(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Floors As Integer, ByVal Default_TimeZone_ID As Guid, Optional ByVal PollEpromStatus As PanelPoll = Nothing)
      If PollEpromStatus Is Nothing Then PollEpromStatus = AddressOf PollEprom
      Dim cn2 As DbConnection = DAL.Common.GetNewConnection()

      Dim AccessLevelBytes As String
      Dim CleanValue As String = Nothing

      WriteSystemLog(Site_ID, SETPANEL_DOORNAMES, "Disaster Recovery: Retrieve Elevator Group Access Levels")

      cn2.Open()

      'loop through the 511 groups
      For l As Integer = 1 To 511

        AccessLevelBytes = Nothing

        'poll the reader in the correct memory location for access versus number of readers
        If (PollEpromStatus(SerialNumber, CleanValue, &H2000 + ((l - 1) * SETPANEL_TZ), SETPANEL_TZ, 3, 0, AccessLevelBytes)) Then

          For i As Integer = 1 To Floors
            ' This uses the same mapping as the door routine. The floor is found through this
            ' panel's ECUs and BankFloors by number i, and the group through SiteGroups. Floor
            ' numbers above 40 have no byte requested.
            DAL.Common.GetNewCommand(String.Format("UPDATE ElevatorGroupAccessLevel SET TimeZone_ID = " & If(AscB(Mid(AccessLevelBytes, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ", If(AscB(Mid(AccessLevelBytes, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ", "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0  THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ELSE  '{5}' END FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = '{1}' AND TimeZoneNumber = {3}) ")) & _
                                         "WHERE Floor_ID = (SELECT Floor.ID FROM Floor WITH (NOLOCK) INNER JOIN BankFloors WITH (NOLOCK) ON BankFloors.Floor_ID = Floor.ID INNER JOIN ECU WITH (NOLOCK) ON ECU.Bank_ID = BankFloors.Bank_ID WHERE ECU.Panel_ID = '{0}' AND Floor.Number = {4}) AND Group_ID = (SELECT [Group].ID From [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE SiteGroups.Site_ID = '{1}' AND [Group].Number = {2}) ", Panel_ID, Site_ID, l, AscB(Mid(AccessLevelBytes, i, 1)), i, Default_TimeZone_ID.ToString()), cn2).ExecuteNonQuery()
          Next

        End If
      Next

      cn2.Close()
      ' As with doors, success is logged regardless of individual group poll failures.
      WriteSystemLog(Site_ID, SETPANEL_DOORTIMER2, "Disaster Recovery: Retrieve Elevator Group Access Levels")
    End Sub

#End Region

End Class
