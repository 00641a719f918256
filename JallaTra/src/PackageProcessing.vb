' Drains pending outgoing packages for one comms channel. It selects up to five ServerPackage rows
' in status 1 or 30, with the SQL chosen by the channel type, and handles them one at a time
' against the matching Panel from the caller's list. For each row the panel's serial or network
' port is opened and the panel is unlocked. A Select on RequestedAction then frames and sends
' memory uploads through PackagesComm, polls panel memory through Status and writes the results to
' the database, or queues elevator messages. The Boolean TmpByte carries the outcome to the end of
' the row, where the package is set to 10, 1 or 20 and the panel is locked again, and many locals
' are reused between actions as scratch counters, buffers and addresses. An exception ends the
' whole batch: the current panel is relocked, a database error pauses the thread for a minute, and
' any other error marks the current package 20.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports JallaTra.Enums
Imports JallaTra.DAL
Imports JallaTra.DAL.Common

Partial Friend Class PackageProcessing
#Region "Outgoing communications"

#Region "Send Packages Through NIC Port"
    ' Returns: No value returned
    ' Purpose: Searches for a new outgoing package and subsequently send it to selected panel
    Public Shared Sub ProcessPackage(ByRef CommsObj As Comms, ByRef Panels As List(Of Panel), Optional IP As String = Nothing, Optional Site_ID As Guid = Nothing, Optional ipItem As IPInfo = Nothing)
        ' SQL is reused throughout the method: first for the package query, then for the holiday,
        ' schedule, first-person-in and jumper statements that individual actions build.
        Dim SQL As String
        Dim DBData As DataTable
        Dim PackageID As Guid
        ' Despite its name, TmpByte is the Boolean outcome of the most recent send or poll, and
        ' the status written at the end of each row is decided from it.
        Dim TmpByte As Boolean

        ' Assigning Nothing to a Long gives 0. lngMemoryBank and lngMemoryAmount are loaded from
        ' each row and then handed to the package builders, which fill them in again. In action 49
        ' the row's MemoryBank also serves as a retry counter that is written back to the row.
        Dim lngActionID As Long = Nothing
        Dim dtmActionCreated As DateTime
        Dim strInfo As String
        ' strMemoryLocation holds the row's MemoryLocation text. Most actions convert it to a
        ' numeric panel address with CLng or CDbl, actions 49 and 310 treat it as a GUID, and the
        ' schedule upload reuses it as a running address that grows by 672 per block.
        Dim strMemoryLocation As String = Nothing
        Dim lngMemoryBank As Long = Nothing
        Dim lngMemoryAmount As Long = Nothing
        ' intOriginalBankAmount and intOriginalAmount are filled by the card package builders, and
        ' the schedule actions reuse them for the stop hour and stop minute of the window being
        ' tested.
        Dim intOriginalBankAmount As Integer
        Dim intOriginalAmount As Integer
        Dim strPackage As String

        ' i, j and k are shared loop counters. Several actions reuse j and k as retry counters or
        ' row counters, and the schedule actions reuse them for the panel's current hour and
        ' minute.
        Dim i, j, k As Integer
        ' intLastGroupStart and intLastMemoryLocation are scratch values. They hold BCD hour and
        ' minute bytes while schedule rows are packed, and the start hour and minute while the
        ' active windows are tested.
        Dim intLastGroupStart As Integer
        Dim intLastMemoryLocation As Integer

        Dim strFullStr As String
        Dim intActionNotExecuted As Boolean

        Dim blnAlarmsPendingUpload As Boolean
        Dim blnPanelUnlocked As Boolean

        Dim strSearch As String
        Dim objPanel As Panel
        ' dtmPanelTime is declared outside the row loop. If the clock read in action 88 fails, it
        ' keeps whatever an earlier row set, or the default DateTime.
        Dim dtmPanelTime As DateTime
        ' intModelType is set only when action 88 recognises the board ID. Otherwise it is written
        ' to the database with whatever value it already holds.
        Dim intModelType As Integer

#Region "Reverse Connection"
        ' A reverse channel needs ipItem, whose Master_ID and Site_ID both go into the query and
        ' are bound as parameters below. The statement is built only when both IDs are non-empty.
        If CommsObj.Type = CommsType.Reverse Then
            If Not Guid.Equals(ipItem.Master_ID, Guid.Empty) And Not Guid.Equals(ipItem.Site_ID, Guid.Empty) Then
                ' Up to five rows in status 1 or 30 are read for this channel. READPAST skips rows
                ' that another session has locked, and the joins read with NOLOCK. The panel must
                ' be the given master or be slaved to it, its site must not have polling
                ' suspended, and it must not be deleted. DeviceStatus 3 admits only action 62, and
                ' every other action needs status 0. Rows come back by Priority, then oldest
                ' DateCreated first.
                SQL = "SELECT Top 5 ServerPackage.* " &
                "FROM ServerPackage WITH (READPAST) " &
                "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ServerPackage.Panel_ID " &
                "INNER JOIN DeviceStatus WITH (NOLOCK) ON Device_ID = Panel.ID " &
                "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                "WHERE Site.PollingSuspended = 0 AND Panel.Deleted = 0 AND (ServerPackage.Status = 1 OR ServerPackage.Status = 30) AND Panel.Site_ID = @Site_ID AND Panel.CommsLocation = @ID AND (Panel.ID = @Master_ID OR Panel.CommsMasterPanel_ID = @Master_ID) AND Panel.CommsType = 2  AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type Between 12 AND 14) " &
                "AND (DeviceStatus.Status = 0 OR (DeviceStatus.Status = 3 AND ServerPackage.RequestedAction = 62)) ORDER BY ServerPackage.[Priority], ServerPackage.DateCreated "
            End If
#End Region
#Region "Virtual Elevator"
        ElseIf CommsObj.Type = CommsType.VirtualElevator Then
            ' The default filter admits both elevator panel types, 13 and 14. That default is also
            ' kept when both integration flags are set or when neither is, so only one flag on its
            ' own narrows the query to a single type.
            Dim strFilter = "(Panel.Type = 13 OR Panel.Type = 14)"
            If SharedValues.isKONEIntegration AndAlso SharedValues.isTKEIntegration Then
                strFilter = "(Panel.Type = 13 OR Panel.Type = 14)"
            ElseIf SharedValues.isKONEIntegration Then
                strFilter = "Panel.Type = 13"
            ElseIf SharedValues.isTKEIntegration Then
                strFilter = "Panel.Type = 14"
            End If
            ' Placeholder {0} picks network panels (CommsType 1) with the given IP when one is
            ' passed, or CommsType 0 panels otherwise, and {1} is the type filter built above. The
            ' status, DeviceStatus, CommsLocation and ordering rules are the same as in the other
            ' queries.
            SQL = String.Format("SELECT Top 5 ServerPackage.* FROM ServerPackage WITH (READPAST) " &
                "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ServerPackage.Panel_ID " &
                "INNER JOIN DeviceStatus WITH (NOLOCK) ON Device_ID = Panel.ID " &
                "WHERE (ServerPackage.Status = 1 OR ServerPackage.Status = 30) AND {0} AND {1} AND (DeviceStatus.Status = 0 OR (DeviceStatus.Status = 3 AND ServerPackage.RequestedAction = 62)) AND Panel.CommsLocation = @ID ORDER BY  ServerPackage.[Priority], ServerPackage.DateCreated ",
                                 If(Not IP Is Nothing, "Panel.CommsType = 1 AND Panel.CommsIPAddress = @IP ", "Panel.CommsType = 0"), strFilter)

        Else
#End Region
#Region "Standard Comms Type"
            ' Here the network branch needs both an IP and a non-empty Site_ID, and with either
            ' one missing only CommsType 0 panels are read. Panel types 0 to 5, 10 and 12 are
            ' accepted, so the elevator types 13 and 14 go through the virtual elevator query
            ' instead.
            SQL = String.Format("SELECT Top 5 ServerPackage.* FROM ServerPackage WITH (READPAST) " &
                "INNER JOIN Panel WITH (NOLOCK) ON Panel.ID = ServerPackage.Panel_ID " &
                "INNER JOIN DeviceStatus WITH (NOLOCK) ON Device_ID = Panel.ID " &
                "WHERE (ServerPackage.Status = 1 OR ServerPackage.Status = 30) AND {0} AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12)" &
                " AND (DeviceStatus.Status = 0 OR (DeviceStatus.Status = 3 AND ServerPackage.RequestedAction = 62))" &
                " AND Panel.CommsLocation = @ID ORDER BY  ServerPackage.[Priority], ServerPackage.DateCreated ",
                                 If(Not IP Is Nothing And Not Guid.Equals(Site_ID, Guid.Empty), "Panel.CommsType = 1 AND Panel.CommsIPAddress = @IP ", "Panel.CommsType = 0"))
        End If
#End Region

        ' --- Set initial values ---
        DBData = New DataTable

        ' Everything from the query onward runs inside one Try, so an exception at any step ends
        ' the whole batch at that point. The rows not yet handled stay pending for a later call.
        Try

            ' GetNewCommand is given no connection here, and FillDataTable is left to run the
            ' query and load DBData. The batch is therefore fixed before any panel is contacted.
            Using SQLCommand = GetNewCommand(SQL)
                ' Every variant filters Panel.CommsLocation on the channel's ID. @IP is bound
                ' whenever an IP is passed, even where the chosen SQL text does not use it.
                SQLCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsObj.ID))
                If IP IsNot Nothing Then
                    SQLCommand.Parameters.Add(CreateParameterWithValue("@IP", DbDataType.NVarChar, 50, IP))
                End If
                If CommsObj.Type = CommsType.Reverse Then
                    SQLCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, ipItem.Site_ID))
                    SQLCommand.Parameters.Add(CreateParameterWithValue("@Master_ID", DbDataType.UniqueIdentifier, 16, ipItem.Master_ID))
                End If
                ' FillDataTable loads every selected row before the loop starts, so rows added or
                ' changed while the batch runs are not seen until the next call.
                FillDataTable(SQLCommand, DBData)
            End Using

            ' --- Process all requests ---
            '   For each ServerPackage record
            For Each dRow As DataRow In DBData.Rows
                ' Only strFullStr, blnAlarmsPendingUpload and blnPanelUnlocked are reset per row.
                ' TmpByte is declared outside the loop, so an action that does not assign it
                ' leaves the previous row's value for the status decision at the end.
                strFullStr = Nothing
                blnAlarmsPendingUpload = False
                blnPanelUnlocked = False
                ' PackageID is declared outside the loop so that the Catch block can mark the row
                ' that was in progress when an exception occurred.
                PackageID = dRow.Item("ID")
                lngActionID = CLng(dRow("RequestedAction"))
                Dim foundPanel_ID = dRow("Panel_ID")
                ' The panel is taken from the caller's list, not from the database. A row whose
                ' Panel_ID is not in the list is skipped with no status change, no unlock and no
                ' lock, so it stays pending for a later call.
                objPanel = Panels.FirstOrDefault(Function(x) x.ID = foundPanel_ID)

                If objPanel IsNot Nothing Then

                    ' Only serial and network panels get a port opened here. Any other connection
                    ' type goes straight on to Unlock.
                    Select Case objPanel.ConnectionType
                        Case ConnectionType.Serial : Commands.OpenComPort(objPanel.Port, objPanel.PortSpeed, objPanel.Site_ID)
                        Case ConnectionType.Network : Commands.OpenNICPort(objPanel.IP, objPanel.Site_ID, objPanel.Port)
                    End Select

                    ' --- See how many people need to be extracted ---
                    ' --- Peel off the appropriate params ---

                    If Not IsDBNull(dRow("Package")) Then
                        ' A NULL Package or Answer becomes an empty string, so the text tests and
                        ' Len checks in the actions below need no null handling.
                        strPackage = dRow("Package")
                    Else
                        strPackage = ""
                    End If

                    If Not IsDBNull(dRow("Answer")) Then
                        strFullStr = dRow("Answer")
                    Else
                        strFullStr = ""
                    End If

                    ' DateCreated is stored in UTC and converted to local time here. The freshness
                    ' checks of actions 0 to 4, 7, 73, 84 and 85 compare it with Now.
                    dtmActionCreated = Valvivio.Utils.ConvertDateFromUTCDate(dRow("DateCreated"))
                    ' A NULL MemoryLocation gives Nothing, while NULL MemoryBank and MemoryAmount
                    ' give 0.
                    strMemoryLocation = If(IsDBNull(dRow("MemoryLocation")), Nothing, dRow("MemoryLocation"))
                    lngMemoryBank = CLng(If(IsDBNull(dRow("MemoryBank")), 0, dRow("MemoryBank")))
                    lngMemoryAmount = CLng(If(IsDBNull(dRow("MemoryAmount")), 0, dRow("MemoryAmount")))

                    ' The flag is raised before Unlock is called. An exception thrown from Unlock
                    ' or from any action therefore still makes the Catch block relock this panel.
                    blnPanelUnlocked = True
                    ' If Unlock returns False, no action runs, but the status update and the
                    ' LockUnit call below still take place for this row.
                    If objPanel.Unlock() Then
                    ' --- process the action requested ---
                    Select Case lngActionID

#Region "Clear Count"
                        ' Action 86 triggers the card count on the panel. On success it rebuilds
                        ' two counts from the serial characters and stores them as the text
                        ' "first,second".
                        Case 86
                            TmpByte = Commands.TriggerCardCount(objPanel.Serial, objPanel.Password)
                            strFullStr = ""
                            If TmpByte Then
                                ' Bytes are taken in reverse order and joined as hex, most
                                ' significant first. With extended memory, characters 3,2,1 and
                                ' 6,5,4 give two 24-bit counts, and otherwise characters 2,1 and
                                ' 4,3 give two 16-bit counts. Characters with codes &H34 and &H12
                                ' in positions 1 and 2 produce the text 1234 for Utils.HexToDec.
                                ' Each byte is padded to two hex digits, so &H05 stays 05 instead
                                ' of collapsing to 5.
                                If objPanel.ExtendedMemory Then
                                    strFullStr = Utils.HexToDec(Hex(Utils.AscB(Mid(objPanel.Serial, 3, 1))).PadLeft(2, "0") & Hex(Utils.AscB(Mid(objPanel.Serial, 2, 1))).PadLeft(2, "0") & Hex(Utils.AscB(Mid(objPanel.Serial, 1, 1))).PadLeft(2, "0")) & "," & Utils.HexToDec(Hex(Utils.AscB(Mid(objPanel.Serial, 6, 1))).PadLeft(2, "0") & Hex(Utils.AscB(Mid(objPanel.Serial, 5, 1))).PadLeft(2, "0") & Hex(Utils.AscB(Mid(objPanel.Serial, 4, 1))).PadLeft(2, "0"))
                                Else
                                    strFullStr = Utils.HexToDec(Hex(Utils.AscB(Mid(objPanel.Serial, 2, 1))).PadLeft(2, "0") & Hex(Utils.AscB(Mid(objPanel.Serial, 1, 1))).PadLeft(2, "0")) & "," & Utils.HexToDec(Hex(Utils.AscB(Mid(objPanel.Serial, 4, 1))).PadLeft(2, "0") & Hex(Utils.AscB(Mid(objPanel.Serial, 3, 1))).PadLeft(2, "0"))
                                End If
                                ' The count is written only when the trigger succeeded. On failure
                                ' strFullStr stays empty and nothing is stored.
                                Status.UpdatePanelCardCount(objPanel.ID, strFullStr)
                            End If
#End Region
#Region "Unlock Credentials"
                        ' Action 49 sends one credential change. Package text D selects delete
                        ' packages and U or N selects update packages; any other text sends
                        ' nothing and leaves TmpByte as it was. MemoryLocation carries the
                        ' credential ID, which is used both to build the card list and, when the
                        ' list is empty, to look up its Deleted flag.
                        Case 49
                            If strPackage = "D" Or strPackage = "U" Or strPackage = "N" Then
                                Dim CreateDelCard = True
                                If strPackage = "D" Then
                                    CreateDelCard = True
                                Else
                                    CreateDelCard = False
                                End If
                                ' The card list decides the path. If it has entries, one package
                                ' per index is sent; if it is empty, the Deleted check and the
                                ' retry counter below take over.
                                Dim arrCards = Credential.CreateUpdateCardArray(objPanel, CreateDelCard, CommsObj, strMemoryLocation)
                                If arrCards.Count > 0 Then
                                    ' Each pass clears the builder outputs first, so a pass that
                                    ' builds nothing leaves strPackage empty and is skipped by the
                                    ' length test. A failed send stops the loop with TmpByte
                                    ' False.
                                    For k = 0 To arrCards.Count
                                        ' --- Create the packagex ---
                                        strPackage = Nothing
                                        lngMemoryBank = 0
                                        lngMemoryAmount = 0
                                        intOriginalBankAmount = 0
                                        TmpByte = False
                                        If CreateDelCard Then
                                            Credential.CreateDelCardPackage(arrCards, k, strPackage, lngMemoryBank, lngMemoryAmount, intOriginalBankAmount)
                                        Else
                                            ' The update builder also receives the channel's
                                            ' 17-byte mode flag, while the delete builder does
                                            ' not.
                                            Credential.CreateUpdateCardPackage(arrCards, k, strPackage, lngMemoryBank, lngMemoryAmount, intOriginalBankAmount, False, CommsObj.In17ByteMode)
                                        End If
                                        If Len(strPackage) > 0 Then
                                            ' MakeCardPackage is given 1 for delete and 0 for
                                            ' update, and it wraps the body with the header and
                                            ' checksum using the bank, amount and original-amount
                                            ' values that the builder returned.
                                            Credential.MakeCardPackage(IIf(CreateDelCard, 1, 0), strPackage, lngMemoryBank, lngMemoryAmount, intOriginalBankAmount, objPanel.Serial, False) ' --- make up the full header and calc the check sum ---
                                            TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                                            If TmpByte = False Then Exit For
                                        End If
                                    Next k
                                Else
                                    ' When there are no cards to send, a credential marked Deleted
                                    ' counts as success, because TmpByte takes the Deleted value
                                    ' from the matching row. When no row matches, TmpByte keeps
                                    ' its earlier value.
                                    If Not String.IsNullOrWhiteSpace(strMemoryLocation) Then
                                        Using sqlCmd = GetNewCommand("SELECT Deleted FROM Credential WHERE ID = @ID", GetNewConnection)
                                            sqlCmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, New Guid(strMemoryLocation)))
                                            sqlCmd.Connection.Open()
                                            Using reader = sqlCmd.ExecuteReader
                                                If reader.HasRows Then
                                                    reader.Read()
                                                    TmpByte = reader("Deleted")
                                                End If
                                            End Using
                                            sqlCmd.Connection.Close()
                                        End Using
                                    End If
                                    ' When the credential is not marked deleted, the row's
                                    ' MemoryBank value serves as a retry counter.
                                    If Not TmpByte Then
                                        ' blnAlarmsPendingUpload is cleared at the start of each
                                        ' row. Once set, this row goes to 20 instead of 1 if it
                                        ' falls through.
                                        blnAlarmsPendingUpload = True
                                        ' While the counter is 5 or below, it is incremented in
                                        ' the row, the panel is relocked, and Continue For skips
                                        ' the status update. The row stays in status 1 and is read
                                        ' again by a later call. Counter values 0 to 5 give six
                                        ' retries. On the next pass, with 6, the code falls
                                        ' through with the flag set, and the row goes to status
                                        ' 20.
                                        If lngMemoryBank <= 5 Then
                                            Using sqlCmd = GetNewCommand("UPDATE ServerPackage SET MemoryBank = @TryCount WHERE ID = @Package_ID", GetNewConnection)
                                                sqlCmd.Parameters.Add(CreateParameterWithValue("@Package_ID", DbDataType.UniqueIdentifier, 16, PackageID))
                                                sqlCmd.Parameters.Add(CreateParameterWithValue("@TryCount", DbDataType.Int, 4, lngMemoryBank + 1))
                                                sqlCmd.Connection.Open()
                                                sqlCmd.ExecuteNonQuery()
                                                sqlCmd.Connection.Close()
                                            End Using
                                            ' LockUnit is needed here because Continue For skips
                                            ' the LockUnit at the end of the row.
                                            Commands.LockUnit(objPanel.Serial)
                                            Continue For
                                        End If
                                    End If
                                End If
                            End If
#End Region
#Region "Download Credentials"
                        ' Action 48 downloads the full credential list. The row is set to 30
                        ' first, so if processing stops partway, the query, which also accepts
                        ' status 30, picks the row up again.
                        Case 48
                            Dim boolHaveData As Boolean = False
                            UpdateServerPackageStatus(PackageID, 30)
                            ' Unlike action 49, no credential ID is passed and the update mode is
                            ' used, so the whole list for this panel is built.
                            Dim arrCardArray = Credential.CreateUpdateCardArray(objPanel, False, CommsObj, Nothing)
                            If arrCardArray.Count > 0 Then
                                For i = 0 To arrCardArray.Count
                                    ' --- Create the packagex ---
                                    strPackage = Nothing
                                    lngMemoryBank = 0
                                    lngMemoryAmount = 0
                                    intOriginalBankAmount = 0
                                    ' The first pass calls the builder with a separate index of -1
                                    ' instead of i, and boolHaveData records that this first call
                                    ' has been made. Every later pass uses i.
                                    If boolHaveData = True Then
                                        Credential.CreateUpdateCardPackage(arrCardArray, i, strPackage, lngMemoryBank, lngMemoryAmount, intOriginalBankAmount, True, CommsObj.In17ByteMode)
                                    Else
                                        Dim u As Integer = -1
                                        Credential.CreateUpdateCardPackage(arrCardArray, u, strPackage, lngMemoryBank, lngMemoryAmount, intOriginalBankAmount, True, CommsObj.In17ByteMode)
                                        boolHaveData = True
                                    End If
                                    ' A pass with no package text sends nothing. The first failed
                                    ' send ends the download with TmpByte False.
                                    If Len(strPackage) > 0 Then
                                        Credential.MakeCardPackage(0, strPackage, lngMemoryBank, lngMemoryAmount, intOriginalBankAmount, objPanel.Serial, True)    ' --- make up the full header and calc the check sum ---
                                        TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                                        If TmpByte = False Then
                                            Exit For
                                        End If
                                    End If
                                Next
                            Else
                                ' With no credentials, two delete-all writes are sent: the first
                                ' built with index -1 and the second with i, which is 0. A failed
                                ' first write stops the loop before the second.
                                i = 0
                                Dim intNumOfWrites As Integer
                                For intNumOfWrites = 1 To 2
                                    strPackage = Nothing
                                    lngMemoryBank = 0
                                    lngMemoryAmount = 0
                                    intOriginalBankAmount = 0
                                    If intNumOfWrites = 1 Then
                                        Dim intIndex As Integer = -1
                                        Credential.CreateDeleteAllCardPackage(intIndex, strPackage, lngMemoryBank, lngMemoryAmount, intOriginalBankAmount)
                                    Else
                                        Credential.CreateDeleteAllCardPackage(i, strPackage, lngMemoryBank, lngMemoryAmount, intOriginalBankAmount)
                                    End If
                                    If Len(strPackage) > 0 Then
                                        Credential.MakeCardPackage(0, strPackage, lngMemoryBank, lngMemoryAmount, intOriginalBankAmount, objPanel.Serial, True)    ' --- make up the full header and calc the check sum ---
                                        TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                                        If TmpByte = False Then
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
#End Region
#Region "Timezone Group"
                        ' Action 39 uploads group data. The row is set to 30 first, as in action
                        ' 48, so an interrupted upload is retried.
                        Case 39
                            Dim blnGroupDownloadFailed As Boolean
                            Dim groupData() As String
                            blnGroupDownloadFailed = False
                            UpdateServerPackageStatus(PackageID, 30)
                            Dim blnElev As Boolean = False

                            ' blnElev picks both the LoadGroup query and the block layout. Panel
                            ' types 4, 5, 13 and 14 take the elevator layout.
                            Select Case objPanel.Type
                                Case 4, 5, 13, 14
                                    blnElev = True
                                Case Else
                                    blnElev = False
                            End Select
                            Dim blnTagKey = False
                            If blnElev Then
                                ' A failed LoadGroup is treated as an empty group list. In that
                                ' case nothing is sent and TmpByte is not changed here.
                                If Not Commands.LoadGroup(objPanel.ID, blnElev, groupData) Then groupData = {}
                                If groupData.Count > 0 Then
                                    ' Elevator panels receive three blocks, j from 0 to 2. Each
                                    ' block is built by CreateElevGroupPackage and framed for the
                                    ' same address, 8192.
                                    For j = 0 To 2
                                        If blnTagKey = True Then
                                            TmpByte = False
                                            Exit For
                                        Else
                                            strPackage = Nothing
                                            lngMemoryBank = 0
                                            lngMemoryAmount = 0
                                            Commands.CreateElevGroupPackage(groupData, strPackage, lngMemoryBank, lngMemoryAmount, j)
                                            PackagesComm.MakeGroupPackage(objPanel.Serial, strPackage, lngMemoryBank, lngMemoryAmount, 8192)
                                            k = 0
                                            TmpByte = False
                                            ' Each block gets up to four tries. The Senddata
                                            ' result is overwritten by CheckAck, so only the
                                            ' acknowledgement decides a try, and an unacknowledged
                                            ' try is cancelled before the next one.
                                            While (TmpByte = False And k < 4)
                                                TmpByte = PackagesComm.Senddata(strPackage)
                                                TmpByte = PackagesComm.CheckAck()
                                                If TmpByte = False Then PackagesComm.CancelPackage()
                                                k += 1
                                                ' When k reaches 4, blnTagKey is set. The next j
                                                ' then leaves the block loop with TmpByte False,
                                                ' which sends the row to status 1 or 20 below.
                                                If k = 4 Then
                                                    blnTagKey = True
                                                    Exit While
                                                End If
                                            End While
                                        End If
                                    Next
                                End If
                            Else
                                ' Non-elevator panels load their groups with blnElev False.
                                If Not Commands.LoadGroup(objPanel.ID, blnElev, groupData) Then groupData = {}
                                If groupData.Count > 0 Then
                                    blnTagKey = False
                                    ' Other panels receive eight blocks, j from 0 to 7, framed for
                                    ' 8192 + j*512, so the addresses run 8192, 8704 and on up to
                                    ' 11776. The retry and abort rules are the same as in the
                                    ' elevator loop.
                                    For j = 0 To 7
                                        If blnTagKey = True Then
                                            TmpByte = False
                                            Exit For
                                        Else
                                            strPackage = Nothing
                                            lngMemoryBank = 0
                                            lngMemoryAmount = 0
                                            Commands.CreateGroupPackage(groupData, strPackage, lngMemoryBank, lngMemoryAmount, j)
                                            PackagesComm.MakeGroupPackage(objPanel.Serial, strPackage, lngMemoryBank, lngMemoryAmount, 8192 + (j * 512))
                                            k = 0
                                            TmpByte = False
                                            While (TmpByte = False And k < 4)
                                                TmpByte = PackagesComm.Senddata(strPackage)
                                                TmpByte = PackagesComm.CheckAck()
                                                If TmpByte = False Then PackagesComm.CancelPackage()
                                                k += 1
                                                If k = 4 Then
                                                    blnTagKey = True
                                                    Exit While
                                                End If
                                            End While
                                        End If
                                    Next
                                End If
                            End If
#End Region
#Region "Timezones/Holidays/Unlock Schedule"
                        ' These actions rebuild the schedule data on the panel. In order, they
                        ' send the full timezone table, optional zero padding, the flags for
                        ' timezones active now, the first-person-in flags, the reader masks, the
                        ' holiday type and the global message flags. The row goes to 30 first, so
                        ' an interrupted upload is picked up again.
                        Case 40, 46, 56, 57, 74, 75
                            UpdateServerPackageStatus(PackageID, 30)

                            Dim blnIsHoliday As Boolean = False
                            Dim intHolidayType As Integer = 0
                            Dim strVersion As String = String.Empty
                            ' A panel version of 9.47 or above, or a CYVORIA channel, uses the query
                            ' that also matches holiday ranges through HolidayEndDate. A lower or
                            ' non-numeric version matches only single-day holidays whose
                            ' HolidayEndDate is NULL. All three queries also return every row
                            ' without a HolidayDate, for the weekday rules handled in the reader
                            ' loop.
                            Status.PollEpromStatus(objPanel.Serial, strPackage, &HFFE9, 4, 0, strVersion)
                            ' A version string that IsNumeric rejects, including an empty read,
                            ' takes the third query, which matches single-day holidays only.
                            If IsNumeric(strVersion) Then
                                If (Convert.ToDouble(CDec(strVersion)) >= 9.47) OrElse (CommsObj.IsCYVORIA) Then
                                    SQL = "SELECT SiteHolidays.HolidayType, Holiday.* " &
                                          "FROM SiteHolidays " &
                                          "INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " &
                                          "WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @CurrentDate AND Holiday.RecurrenceMode = 0) OR (DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @CurrentDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @CurrentDate) AND Holiday.RecurrenceMode = 1) OR (Holiday.HolidayDate IS NULL) OR (@CurrentDate BETWEEN Holiday.HolidayDate AND Holiday.HolidayEndDate AND Holiday.RecurrenceMode = 0) OR (DATEPART(MONTH, @CurrentDate) BETWEEN DATEPART(MONTH, Holiday.HolidayDate) AND DATEPART(MONTH,Holiday.HolidayEndDate) AND DATEPART(DAY, @CurrentDate) BETWEEN DATEPART(DAY, Holiday.HolidayDate) AND DATEPART(DAY,Holiday.HolidayEndDate) AND Holiday.RecurrenceMode = 1)) "
                                Else
                                    SQL = "SELECT SiteHolidays.HolidayType, Holiday.* " &
                                          "FROM SiteHolidays " &
                                          "INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " &
                                          "WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @CurrentDate AND Holiday.RecurrenceMode = 0 AND Holiday.HolidayEndDate IS NULL) OR (DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @CurrentDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @CurrentDate) AND Holiday.RecurrenceMode = 1 AND Holiday.HolidayEndDate IS NULL) OR (Holiday.HolidayDate IS NULL)) "
                                End If
                            Else
                                SQL = "SELECT SiteHolidays.HolidayType, Holiday.* " &
                                      "FROM SiteHolidays " &
                                      "INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " &
                                      "WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @CurrentDate AND Holiday.RecurrenceMode = 0 AND Holiday.HolidayEndDate IS NULL) OR (DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @CurrentDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @CurrentDate) AND Holiday.RecurrenceMode = 1 AND Holiday.HolidayEndDate IS NULL) OR (Holiday.HolidayDate IS NULL)) "
                            End If
                            ' SQLDate is the date used by the holiday and weekday checks. It
                            ' starts as the server's date and is replaced by the panel's local
                            ' date when the panel's zone differs.
                            Dim SQLDate = Now.Date
                            Using SQLCon = GetNewConnection()
                                Using SQLCommand = GetNewCommand(SQL, SQLCon)
                                    SQLCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, objPanel.Site_ID))
                                    ' FindSystemTimeZoneById throws for an unknown zone ID. That
                                    ' exception reaches the outer Catch, which marks the package
                                    ' 20 and ends the batch.
                                    If objPanel.TimeZone <> TimeZoneInfo.Local.Id Then
                                        Dim tsOffset As New TimeSpan
                                        Dim targetZone = TimeZoneInfo.FindSystemTimeZoneById(objPanel.TimeZone)
                                        If Not targetZone Is Nothing Then
                                            ' The offset is the panel's wall-clock time minus the
                                            ' server's. At 20:00 on the server with a panel zone
                                            ' ten hours ahead, the panel reads 06:00 on the next
                                            ' day, the offset is +10 hours, and both SQLDate and
                                            ' @CurrentDate become that next day.
                                            Dim newDate = TimeZoneInfo.ConvertTime(Now, targetZone)
                                            tsOffset = newDate.Subtract(Now)
                                            SQLDate = Format((Now.Add(tsOffset).Date), "yyyy-MM-dd")
                                        End If
                                        ' @CurrentDate is passed as yyyy-MM-dd text of the panel's
                                        ' date, so the SQL compares dates with no time part.
                                        SQLCommand.Parameters.Add(CreateParameterWithValue("@CurrentDate", DbDataType.DateTime, 8, Format(Now.Add(tsOffset).Date, "yyyy-MM-dd")))
                                    Else
                                        SQLCommand.Parameters.Add(CreateParameterWithValue("@CurrentDate", DbDataType.DateTime, 8, Format(Now.Date, "yyyy-MM-dd")))
                                    End If
                                    SQLCon.Open()
                                    ' The reader stops at the first row that establishes a
                                    ' holiday. Because the query has no ORDER BY, when several
                                    ' holidays match, the HolidayType comes from whichever row is
                                    ' returned first.
                                    Using reader = SQLCommand.ExecuteReader
                                        If reader.HasRows Then
                                            While reader.Read
                                                ' A row with a HolidayDate was already matched to
                                                ' today by the SQL, so the first such row decides
                                                ' the holiday and its type, and the loop ends.
                                                If Not IsDBNull(reader("HolidayDate")) Then
                                                    intHolidayType = reader("HolidayType")
                                                    blnIsHoliday = True
                                                    Exit While
                                                Else
                                                    ' Rows without a HolidayDate come back from every
                                                    ' query. Only mode 2 rows, the nth weekday of a
                                                    ' month, are tested here, and other modes are passed
                                                    ' over.
                                                    If reader("RecurrenceMode") = 2 Then
                                                        ' The year is the current one when the current month
                                                        ' is at or past RecurrenceMonth, otherwise the next one.
                                                        ' The search starts on the first of that month.
                                                        Dim monthDate As Date = IIf(Now.Month >= reader("RecurrenceMonth"), Now.Year, Now.Year + 1) & "-" & reader("RecurrenceMonth") & "-01"
                                                        ' RecurrenceDay is compared with the DayOfWeek
                                                        ' value, where Sunday is 0. Starting on the first of
                                                        ' the month, the date steps forward one day at a
                                                        ' time until it reaches that weekday.
                                                        If monthDate.DayOfWeek <> reader("RecurrenceDay") Then
                                                            Do Until monthDate.DayOfWeek = reader("RecurrenceDay")
                                                                monthDate = monthDate.AddDays(1)
                                                            Loop
                                                        End If
                                                        ' RecurrenceWeek 1 keeps the first matching weekday,
                                                        ' and each further week adds 7 days. Month 11,
                                                        ' weekday 4, week 4 starts on the 1st, steps to the
                                                        ' first Thursday, and then adds 21 days to reach the
                                                        ' fourth Thursday.
                                                        Dim RecurringWeek = 7 * (reader("RecurrenceWeek") - 1)
                                                        monthDate = monthDate.AddDays(RecurringWeek)
                                                        ' Week 5 stands for the last such weekday. If adding
                                                        ' 28 days has left the month, one week is taken
                                                        ' back, so a month with only four Thursdays gets its
                                                        ' fourth.
                                                        If reader("RecurrenceWeek") = 5 Then
                                                            If monthDate.Month <> reader("RecurrenceMonth") Then
                                                                monthDate = monthDate.AddDays(-7)
                                                            End If
                                                        End If
                                                        ' Only a computed date equal to the panel's date
                                                        ' counts, and the first match ends the scan.
                                                        If monthDate = SQLDate Then
                                                            intHolidayType = reader("HolidayType")
                                                            blnIsHoliday = True
                                                            Exit While
                                                        End If
                                                    End If
                                                End If
                                            End While
                                        End If
                                    End Using
                                    SQLCon.Close()
                                End Using
                            End Using


                            ' Every site timezone of type 0 is read with its schedule. The LEFT
                            ' JOIN keeps timezones with no schedule row, and those pack as
                            ' all-zero times.
                            SQL = "SELECT Schedule.*, SiteTimeZones.TimeZoneNumber " &
                                  "FROM [TimeZone] " &
                                  "INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " &
                                  "LEFT JOIN Schedule ON Schedule.TimeZone_ID = [TimeZone].ID " &
                                  "WHERE SiteTimeZones.Site_ID = @Site_ID AND [TimeZone].Type = 0 ORDER BY Schedule.TimeZone_ID"

                            Dim tmpTblTimezone = New DataTable
                            Using sqlCmd = GetNewCommand(SQL)
                                sqlCmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, objPanel.Site_ID))
                                FillDataTable(sqlCmd, tmpTblTimezone)
                            End Using

                            ' k counts the timezone rows packed so far. strMemoryLocation is
                            ' reused as the panel address, starting at &H2000, which is 8192; it
                            ' is stored as text, and each addition converts it to a number and
                            ' back.
                            Dim boolGroupDownloadFailed = False
                            k = 0
                            strMemoryLocation = CLng(&H2000)
                            ' Each schedule row packs to 42 characters: 20 start or stop times for
                            ' the seven weekdays and the three holiday slots, two characters each,
                            ' then the timezone number and a zero. Sixteen rows make one
                            ' 672-character block.
                            For Each data As DataRow In tmpTblTimezone.Rows
                                If boolGroupDownloadFailed = True Then
                                    TmpByte = False
                                    Exit For
                                Else
                                    ' k counts every row, including rows packed into a block that
                                    ' has not been sent yet.
                                    k += 1
                                    strInfo = Nothing
                                    If Not IsDBNull(data("MondayStart")) Then
                                        ' Adding (value \ 10) * 6 turns a decimal value into a BCD
                                        ' byte. Hour 17 gives 17 + 6 = 23, which is &H17, and
                                        ' minute 45 gives 45 + 24 = 69, which is &H45. A NULL time
                                        ' packs as two zero characters, and the same rule repeats
                                        ' for every day and holiday column that follows.
                                        intLastGroupStart = Val(DatePart("h", data("MondayStart"))) + ((Val(DatePart("h", data("MondayStart"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("MondayStart"))) + ((Val(DatePart("n", data("MondayStart"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("MondayStop")) Then
                                        intLastGroupStart = Val(DatePart("h", data("MondayStop"))) + ((Val(DatePart("h", data("MondayStop"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("MondayStop"))) + ((Val(DatePart("n", data("MondayStop"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("TuesdayStart")) Then
                                        intLastGroupStart = Val(DatePart("h", data("TuesdayStart"))) + ((Val(DatePart("h", data("TuesdayStart"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("TuesdayStart"))) + ((Val(DatePart("n", data("TuesdayStart"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("TuesdayStop")) Then
                                        intLastGroupStart = Val(DatePart("h", data("TuesdayStop"))) + ((Val(DatePart("h", data("TuesdayStop"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("TuesdayStop"))) + ((Val(DatePart("n", data("TuesdayStop"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("WednesdayStart")) Then
                                        intLastGroupStart = Val(DatePart("h", data("WednesdayStart"))) + ((Val(DatePart("h", data("WednesdayStart"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("WednesdayStart"))) + ((Val(DatePart("n", data("WednesdayStart"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("WednesdayStop")) Then
                                        intLastGroupStart = Val(DatePart("h", data("WednesdayStop"))) + ((Val(DatePart("h", data("WednesdayStop"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("WednesdayStop"))) + ((Val(DatePart("n", data("WednesdayStop"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("ThursdayStart")) Then
                                        intLastGroupStart = Val(DatePart("h", data("ThursdayStart"))) + ((Val(DatePart("h", data("ThursdayStart"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("ThursdayStart"))) + ((Val(DatePart("n", data("ThursdayStart"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("ThursdayStop")) Then
                                        intLastGroupStart = Val(DatePart("h", data("ThursdayStop"))) + ((Val(DatePart("h", data("ThursdayStop"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("ThursdayStop"))) + ((Val(DatePart("n", data("ThursdayStop"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("FridayStart")) Then
                                        intLastGroupStart = Val(DatePart("h", data("FridayStart"))) + ((Val(DatePart("h", data("FridayStart"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("FridayStart"))) + ((Val(DatePart("n", data("FridayStart"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("FridayStop")) Then
                                        intLastGroupStart = Val(DatePart("h", data("FridayStop"))) + ((Val(DatePart("h", data("FridayStop"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("FridayStop"))) + ((Val(DatePart("n", data("FridayStop"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("SaturdayStart")) Then
                                        intLastGroupStart = Val(DatePart("h", data("SaturdayStart"))) + ((Val(DatePart("h", data("SaturdayStart"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("SaturdayStart"))) + ((Val(DatePart("n", data("SaturdayStart"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("SaturdayStop")) Then
                                        intLastGroupStart = Val(DatePart("h", data("SaturdayStop"))) + ((Val(DatePart("h", data("SaturdayStop"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("SaturdayStop"))) + ((Val(DatePart("n", data("SaturdayStop"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("SundayStart")) Then
                                        intLastGroupStart = Val(DatePart("h", data("SundayStart"))) + ((Val(DatePart("h", data("SundayStart"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("SundayStart"))) + ((Val(DatePart("n", data("SundayStart"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("SundayStop")) Then
                                        intLastGroupStart = Val(DatePart("h", data("SundayStop"))) + ((Val(DatePart("h", data("SundayStop"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("SundayStop"))) + ((Val(DatePart("n", data("SundayStop"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    ' The three holiday windows follow the Sunday times, Holiday1
                                    ' to Holiday3 in that order, in the same two-byte BCD form.
                                    If Not IsDBNull(data("Holiday1Start")) Then
                                        intLastGroupStart = Val(DatePart("h", data("Holiday1Start"))) + ((Val(DatePart("h", data("Holiday1Start"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("Holiday1Start"))) + ((Val(DatePart("n", data("Holiday1Start"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("Holiday1Stop")) Then
                                        intLastGroupStart = Val(DatePart("h", data("Holiday1Stop"))) + ((Val(DatePart("h", data("Holiday1Stop"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("Holiday1Stop"))) + ((Val(DatePart("n", data("Holiday1Stop"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("Holiday2Start")) Then
                                        intLastGroupStart = Val(DatePart("h", data("Holiday2Start"))) + ((Val(DatePart("h", data("Holiday2Start"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("Holiday2Start"))) + ((Val(DatePart("n", data("Holiday2Start"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("Holiday2Stop")) Then
                                        intLastGroupStart = Val(DatePart("h", data("Holiday2Stop"))) + ((Val(DatePart("h", data("Holiday2Stop"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("Holiday2Stop"))) + ((Val(DatePart("n", data("Holiday2Stop"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("Holiday3Start")) Then
                                        intLastGroupStart = Val(DatePart("h", data("Holiday3Start"))) + ((Val(DatePart("h", data("Holiday3Start"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("Holiday3Start"))) + ((Val(DatePart("n", data("Holiday3Start"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    If Not IsDBNull(data("Holiday3Stop")) Then
                                        intLastGroupStart = Val(DatePart("h", data("Holiday3Stop"))) + ((Val(DatePart("h", data("Holiday3Stop"))) \ 10) * 6)
                                        intLastMemoryLocation = Val(DatePart("n", data("Holiday3Stop"))) + ((Val(DatePart("n", data("Holiday3Stop"))) \ 10) * 6)
                                        strInfo &= ChrW(intLastGroupStart) & ChrW(intLastMemoryLocation)
                                    Else : strInfo &= Chr(0) & Chr(0)
                                    End If

                                    ' The row ends with the timezone number as one character and a
                                    ' zero, which completes its 42 characters.
                                    strInfo &= ChrW(data.Item("TimeZoneNumber")) & Chr(0)

                                    strPackage = strPackage & strInfo

                                    ' A block is sent only when exactly 672 characters, sixteen
                                    ' rows, have built up. A partial block waits for the tail
                                    ' upload below.
                                    If Len(strPackage) = 672 Then
                                        ' Every schedule block is framed with 2 as the last
                                        ' argument, at the running address held in
                                        ' strMemoryLocation.
                                        PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), 2) ' --- make up the full header and calc the check sum ---
                                        j = 0
                                        TmpByte = False
                                        ' Up to four tries per block, each sending strPackage,
                                        ' which is cleared after them. After the fourth failed try
                                        ' boolGroupDownloadFailed is set, and the row loop stops
                                        ' at its next pass with TmpByte False.
                                        While (TmpByte = False And j < 4)
                                            TmpByte = PackagesComm.Senddata(strPackage)
                                            TmpByte = PackagesComm.CheckAck()
                                            If TmpByte Then ' --- ack the data package ---- 
                                                ' The address moves on by 672 only when a block is
                                                ' acknowledged, so a retried block is resent to the
                                                ' same address.
                                                strMemoryLocation += 672
                                            Else : PackagesComm.CancelPackage()
                                            End If
                                            j += 1
                                            If j = 4 Then
                                                boolGroupDownloadFailed = True
                                                Exit While
                                            End If
                                        End While
                                        strPackage = Nothing
                                    End If

                                    ' The address skips a 512-byte gap at &H4A00. From &H2000,
                                    ' sixteen full blocks reach 8192 + 16*672 = 18944, which is
                                    ' &H4A00, so the seventeenth block starts at 19456. The check
                                    ' runs on every row and matches only when the address sits
                                    ' exactly on &H4A00.
                                    If strMemoryLocation = &H4A00 Then strMemoryLocation += 512
                                End If
                            Next

                            ' The tail block, the padding, the flag uploads and the later uploads
                            ' run only if the table upload completed.
                            If Not boolGroupDownloadFailed Then
                                If Len(strPackage) > 0 Then '--- if the last was less than the '--- write it all to the panel and also the epan as well        
                                    ' k is brought up to the next multiple of 16. Five leftover
                                    ' rows are 210 characters, and 210 / 42 = 5, so k grows by 11
                                    ' and the block is padded with 462 zero characters to reach
                                    ' 672.
                                    k += 16 - (Len(strPackage) / 42) ' --- add on the relevant amount.... ---
                                    strPackage = strPackage & StrDup(672 - Len(strPackage), Chr(0))
                                    PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), 2) ' --- make up the full header and calc the check sum ---
                                    j = 0
                                    TmpByte = False
                                    While (TmpByte = False And j < 4)
                                        TmpByte = False
                                        TmpByte = PackagesComm.Senddata(strPackage)
                                        TmpByte = PackagesComm.CheckAck()
                                        j += 1
                                        If TmpByte Then ' --- ack the data package ---- 
                                            strMemoryLocation += 672
                                        Else
                                            PackagesComm.CancelPackage()
                                            TmpByte = False
                                            If j = 4 Then
                                                boolGroupDownloadFailed = True
                                                Exit While
                                            End If
                                        End If
                                    End While
                                    strPackage = Nothing
                                End If
                                If strMemoryLocation = &H4A00 Then strMemoryLocation += 512
                                'INSERT DEFAULT OFF SCHEDULE
                                If (&H38 = lngActionID) Or (&H39 = lngActionID) Or (&H4A = lngActionID) Or (&H4B = lngActionID) Then
                                    ' For actions 56, 57, 74 and 75 (the hex values tested just
                                    ' above), the rest of the area up to &H7600, which is 30208,
                                    ' is filled with zeros: first whole 672-byte blocks, then one
                                    ' shorter block for the remainder. If the table ended at
                                    ' 19456, the gap is 10752 bytes, exactly 16 blocks, so no
                                    ' short block follows.
                                    If strMemoryLocation < &H7600 Then
                                        For i = 1 To ((&H7600 - CLng(strMemoryLocation)) \ 672)
                                            strPackage = New String(Chr(0), 672)
                                            k += 16
                                            PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), 2) ' --- make up the full header and calc the check sum ---
                                            j = 0
                                            TmpByte = False
                                            While (TmpByte = False And j < 4)
                                                TmpByte = False
                                                TmpByte = PackagesComm.Senddata(strPackage)
                                                TmpByte = PackagesComm.CheckAck()
                                                j += 1
                                                ' Only the acknowledgement decides whether the
                                                ' address advances. An unacknowledged block is
                                                ' cancelled and resent to the same address, up to
                                                ' four times.
                                                If TmpByte Or (TmpByte = 89) Then ' --- ack the data package ---- 
                                                    strMemoryLocation += 672
                                                Else
                                                    PackagesComm.CancelPackage()
                                                    TmpByte = False
                                                End If
                                            End While
                                            strPackage = Nothing
                                        Next
                                        If strMemoryLocation < &H7600 Then
                                            ' The short block's length is &H7600 minus the current
                                            ' address, so the zeros end exactly at &H7600.
                                            strPackage = New String(Chr(0), CInt(&H7600 - strMemoryLocation))
                                            k = 512
                                            PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), 2) ' --- make up the full header and calc the check sum ---
                                            j = 0
                                            TmpByte = False
                                            While (TmpByte = False And j < 4)
                                                TmpByte = False
                                                TmpByte = PackagesComm.Senddata(strPackage)
                                                TmpByte = PackagesComm.CheckAck()
                                                j += 1
                                                If Not (TmpByte Or (TmpByte = 89)) Then
                                                    PackagesComm.CancelPackage()
                                                    TmpByte = False
                                                End If
                                            End While
                                            strPackage = Nothing
                                        End If
                                    End If
                                End If

                                ' strPackage and strPackage2 now become 256 flag characters, one
                                ' for each timezone number from 1 to 256. A 1 in strPackage marks
                                ' a timezone that is active now, and a 1 in strPackage2 marks one
                                ' that is active now but has first-person-in readers on this
                                ' panel.
                                strPackage = New String("0", 256)
                                Dim strPackage2 As New String("0", 256)
                                ' Schedules flagged IsDefaultOffSchedule are left out, so they
                                ' never set an active flag.
                                SQL = "SELECT Schedule.*, SiteTimeZones.TimeZoneNumber " &
                                      "FROM [TimeZone] " &
                                      "INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " &
                                      "LEFT JOIN Schedule ON Schedule.TimeZone_ID = [TimeZone].ID " &
                                      "WHERE SiteTimeZones.Site_ID = @Site_ID AND Schedule.IsDefaultOffSchedule = 0 AND [TimeZone].Type = 0 ORDER BY Schedule.TimeZone_ID"

                                Dim tmpTblFTimezone = New DataTable
                                Using sqlCmd = GetNewCommand(SQL)
                                    sqlCmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, objPanel.Site_ID))
                                    FillDataTable(sqlCmd, tmpTblFTimezone)
                                End Using

                                ' For each schedule row, today's window is chosen and the panel's
                                ' current time is tested against it. The panel time is worked out
                                ' again for every row.
                                For Each FTZRow As DataRow In tmpTblFTimezone.Rows
                                    ' k and j are reused for the panel's current hour and minute.
                                    ' They are read from the server clock converted to the panel's
                                    ' zone and are compared against the window below.
                                    If objPanel.TimeZone <> TimeZoneInfo.Local.Id Then
                                        Dim targetZone = TimeZoneInfo.FindSystemTimeZoneById(objPanel.TimeZone)
                                        If Not targetZone Is Nothing Then
                                            Dim newDate = TimeZoneInfo.ConvertTime(Now, targetZone)
                                            Dim tsOffset As New TimeSpan
                                            tsOffset = newDate.Subtract(Now)
                                            k = newDate.Hour
                                            j = newDate.Minute
                                        End If
                                    Else
                                        k = Now.Hour
                                        j = Now.Minute
                                    End If

                                    ' On a holiday, HolidayType 0 to 2 selects the Holiday1 to
                                    ' Holiday3 columns. Otherwise the columns for SQLDate's
                                    ' weekday are used, which is the panel's local day. Start hour
                                    ' and minute go to intLastGroupStart and
                                    ' intLastMemoryLocation, stop hour and minute to
                                    ' intOriginalBankAmount and intOriginalAmount, and NULL gives
                                    ' 0. These are plain numbers, not BCD.
                                    If blnIsHoliday = True Then
                                        Select Case intHolidayType
                                            Case 0 'Holiday 1
                                                If Not IsDBNull(FTZRow("Holiday1Start")) Then
                                                    intLastGroupStart = DatePart("h", FTZRow("Holiday1Start"))
                                                    intLastMemoryLocation = DatePart("n", FTZRow("Holiday1Start"))
                                                Else
                                                    ' Assigning Nothing to an Integer gives 0, so a
                                                    ' missing time counts as 00:00. When start and stop
                                                    ' are both missing, the test below skips the row.
                                                    intLastGroupStart = Nothing
                                                    intLastMemoryLocation = Nothing
                                                End If
                                                If Not IsDBNull(FTZRow("Holiday1Stop")) Then
                                                    intOriginalBankAmount = DatePart("h", FTZRow("Holiday1Stop"))
                                                    intOriginalAmount = DatePart("n", FTZRow("Holiday1Stop"))
                                                Else
                                                    intOriginalBankAmount = Nothing
                                                    intOriginalAmount = Nothing
                                                End If
                                            Case 1 'Holiday 2
                                                If Not IsDBNull(FTZRow("Holiday2Start")) Then
                                                    intLastGroupStart = DatePart("h", FTZRow("Holiday2Start"))
                                                    intLastMemoryLocation = DatePart("n", FTZRow("Holiday2Start"))
                                                Else
                                                    intLastGroupStart = Nothing
                                                    intLastMemoryLocation = Nothing
                                                End If
                                                If Not IsDBNull(FTZRow("Holiday2Stop")) Then
                                                    intOriginalBankAmount = DatePart("h", FTZRow("Holiday2Stop"))
                                                    intOriginalAmount = DatePart("n", FTZRow("Holiday2Stop"))
                                                Else
                                                    intOriginalBankAmount = Nothing
                                                    intOriginalAmount = Nothing
                                                End If
                                            Case 2 'Holiday 3
                                                If Not IsDBNull(FTZRow("Holiday3Start")) Then
                                                    intLastGroupStart = DatePart("h", FTZRow("Holiday3Start"))
                                                    intLastMemoryLocation = DatePart("n", FTZRow("Holiday3Start"))
                                                Else
                                                    intLastGroupStart = Nothing
                                                    intLastMemoryLocation = Nothing
                                                End If
                                                If Not IsDBNull(FTZRow("Holiday3Stop")) Then
                                                    intOriginalBankAmount = DatePart("h", FTZRow("Holiday3Stop"))
                                                    intOriginalAmount = DatePart("n", FTZRow("Holiday3Stop"))
                                                Else
                                                    intOriginalBankAmount = Nothing
                                                    intOriginalAmount = Nothing
                                                End If
                                        End Select
                                    Else
                                        Select Case SQLDate.DayOfWeek
                                            Case DayOfWeek.Sunday
                                                If Not IsDBNull(FTZRow("SundayStart")) Then
                                                    intLastGroupStart = DatePart("h", FTZRow("SundayStart"))
                                                    intLastMemoryLocation = DatePart("n", FTZRow("SundayStart"))
                                                Else
                                                    intLastGroupStart = Nothing
                                                    intLastMemoryLocation = Nothing
                                                End If
                                                If Not IsDBNull(FTZRow("SundayStop")) Then
                                                    intOriginalBankAmount = DatePart("h", FTZRow("SundayStop"))
                                                    intOriginalAmount = DatePart("n", FTZRow("SundayStop"))
                                                Else
                                                    intOriginalBankAmount = Nothing
                                                    intOriginalAmount = Nothing
                                                End If
                                            Case DayOfWeek.Monday
                                                If Not IsDBNull(FTZRow("MondayStart")) Then
                                                    intLastGroupStart = DatePart("h", FTZRow("MondayStart"))
                                                    intLastMemoryLocation = DatePart("n", FTZRow("MondayStart"))
                                                Else
                                                    intLastGroupStart = Nothing
                                                    intLastMemoryLocation = Nothing
                                                End If
                                                If Not IsDBNull(FTZRow("MondayStop")) Then
                                                    intOriginalBankAmount = DatePart("h", FTZRow("MondayStop"))
                                                    intOriginalAmount = DatePart("n", FTZRow("MondayStop"))
                                                Else
                                                    intOriginalBankAmount = Nothing
                                                    intOriginalAmount = Nothing
                                                End If
                                            Case DayOfWeek.Tuesday
                                                If Not IsDBNull(FTZRow("TuesdayStart")) Then
                                                    intLastGroupStart = DatePart("h", FTZRow("TuesdayStart"))
                                                    intLastMemoryLocation = DatePart("n", FTZRow("TuesdayStart"))
                                                Else
                                                    intLastGroupStart = Nothing
                                                    intLastMemoryLocation = Nothing
                                                End If
                                                If Not IsDBNull(FTZRow("TuesdayStop")) Then
                                                    intOriginalBankAmount = DatePart("h", FTZRow("TuesdayStop"))
                                                    intOriginalAmount = DatePart("n", FTZRow("TuesdayStop"))
                                                Else
                                                    intOriginalBankAmount = Nothing
                                                    intOriginalAmount = Nothing
                                                End If
                                            Case DayOfWeek.Wednesday
                                                If Not IsDBNull(FTZRow("WednesdayStart")) Then
                                                    intLastGroupStart = DatePart("h", FTZRow("WednesdayStart"))
                                                    intLastMemoryLocation = DatePart("n", FTZRow("WednesdayStart"))
                                                Else
                                                    intLastGroupStart = Nothing
                                                    intLastMemoryLocation = Nothing
                                                End If
                                                If Not IsDBNull(FTZRow("WednesdayStop")) Then
                                                    intOriginalBankAmount = DatePart("h", FTZRow("WednesdayStop"))
                                                    intOriginalAmount = DatePart("n", FTZRow("WednesdayStop"))
                                                Else
                                                    intOriginalBankAmount = Nothing
                                                    intOriginalAmount = Nothing
                                                End If
                                            Case DayOfWeek.Thursday
                                                If Not IsDBNull(FTZRow("ThursdayStart")) Then
                                                    intLastGroupStart = DatePart("h", FTZRow("ThursdayStart"))
                                                    intLastMemoryLocation = DatePart("n", FTZRow("ThursdayStart"))
                                                Else
                                                    intLastGroupStart = Nothing
                                                    intLastMemoryLocation = Nothing
                                                End If
                                                If Not IsDBNull(FTZRow("ThursdayStop")) Then
                                                    intOriginalBankAmount = DatePart("h", FTZRow("ThursdayStop"))
                                                    intOriginalAmount = DatePart("n", FTZRow("ThursdayStop"))
                                                Else
                                                    intOriginalBankAmount = Nothing
                                                    intOriginalAmount = Nothing
                                                End If
                                            Case DayOfWeek.Friday
                                                If Not IsDBNull(FTZRow("FridayStart")) Then
                                                    intLastGroupStart = DatePart("h", FTZRow("FridayStart"))
                                                    intLastMemoryLocation = DatePart("n", FTZRow("FridayStart"))
                                                Else
                                                    intLastGroupStart = Nothing
                                                    intLastMemoryLocation = Nothing
                                                End If
                                                If Not IsDBNull(FTZRow("FridayStop")) Then
                                                    intOriginalBankAmount = DatePart("h", FTZRow("FridayStop"))
                                                    intOriginalAmount = DatePart("n", FTZRow("FridayStop"))
                                                Else
                                                    intOriginalBankAmount = Nothing
                                                    intOriginalAmount = Nothing
                                                End If
                                            Case DayOfWeek.Saturday
                                                If Not IsDBNull(FTZRow("SaturdayStart")) Then
                                                    intLastGroupStart = DatePart("h", FTZRow("SaturdayStart"))
                                                    intLastMemoryLocation = DatePart("n", FTZRow("SaturdayStart"))
                                                Else
                                                    intLastGroupStart = Nothing
                                                    intLastMemoryLocation = Nothing
                                                End If
                                                If Not IsDBNull(FTZRow("SaturdayStop")) Then
                                                    intOriginalBankAmount = DatePart("h", FTZRow("SaturdayStop"))
                                                    intOriginalAmount = DatePart("n", FTZRow("SaturdayStop"))
                                                Else
                                                    intOriginalBankAmount = Nothing
                                                    intOriginalAmount = Nothing
                                                End If
                                        End Select
                                    End If


                                    ' A window whose start and stop are both 00:00 is treated as
                                    ' never open.
                                    If intLastGroupStart <> 0 Or intLastMemoryLocation <> 0 Or intOriginalBankAmount <> 0 Or intOriginalAmount <> 0 Then
                                        ' A start later than the stop, or the same hour with a
                                        ' later start minute, is an overnight window. It is open
                                        ' from the start onward, or before the stop: with 22:00 to
                                        ' 06:00, both 23:15 and 05:59 are inside and 06:00 is
                                        ' outside.
                                        If (intLastGroupStart > intOriginalBankAmount) Or ((intLastGroupStart = intOriginalBankAmount) And (intLastMemoryLocation > intOriginalAmount)) Then
                                            If (k > intLastGroupStart) Or ((k = intLastGroupStart) And (j >= intLastMemoryLocation)) Then
                                                Mid(strPackage, FTZRow("TimeZoneNumber"), 1) = "1"

                                                ' If any reader on this panel is a first-person-in
                                                ' reader for this timezone, the flag moves from the
                                                ' active string to the first-person-in string, so
                                                ' the timezone is not opened directly.
                                                SQL = "SELECT Count(DISTINCT FirstPersonIn.Reader_ID) AS FoundCount " &
                                                      "FROM FirstPersonIn " &
                                                      "INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID " &
                                                      "WHERE FirstPersonIn.TimeZone_ID = @TimeZone_ID AND Reader.Panel_ID = @Panel_ID "

                                                Dim tmpTbl = New DataTable
                                                Using sqlCmd = GetNewCommand(SQL)
                                                    sqlCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                                    sqlCmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, FTZRow("TimeZone_ID")))
                                                    FillDataTable(sqlCmd, tmpTbl)
                                                End Using

                                                ' A COUNT query with no GROUP BY returns one row, so
                                                ' Rows(0) exists even when no reader matches.
                                                If tmpTbl.Rows(0)("FoundCount") > 0 Then
                                                    Mid(strPackage, FTZRow("TimeZoneNumber"), 1) = "0"
                                                    Mid(strPackage2, FTZRow("TimeZoneNumber"), 1) = "1"
                                                End If

                                                tmpTbl.Clear()

                                            ElseIf (k < intOriginalBankAmount) Or ((k = intOriginalBankAmount) And (j < intOriginalAmount)) Then
                                                Mid(strPackage, FTZRow("TimeZoneNumber"), 1) = "1"
                                                SQL = "SELECT Count(DISTINCT FirstPersonIn.Reader_ID) AS FoundCount " &
                                                      "FROM FirstPersonIn " &
                                                      "INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID " &
                                                      "WHERE FirstPersonIn.TimeZone_ID = @TimeZone_ID AND Reader.Panel_ID = @Panel_ID "

                                                Dim tmpTbl = New DataTable
                                                Using sqlCmd = GetNewCommand(SQL)
                                                    sqlCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                                    sqlCmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, FTZRow("TimeZone_ID")))
                                                    FillDataTable(sqlCmd, tmpTbl)
                                                End Using

                                                If tmpTbl.Rows(0)("FoundCount") > 0 Then
                                                    Mid(strPackage, FTZRow("TimeZoneNumber"), 1) = "0"
                                                    Mid(strPackage2, FTZRow("TimeZoneNumber"), 1) = "1"
                                                End If

                                                tmpTbl.Clear()
                                            End If
                                        Else
                                            ' Otherwise the window lies within one day and, as above,
                                            ' is open from the start up to the stop, exclusive. With
                                            ' 08:00 to 17:00, 08:00 is inside and 17:00 outside.
                                            ' Equal start and stop never opens.
                                            If (k > intLastGroupStart) Or ((k = intLastGroupStart) And (j >= intLastMemoryLocation)) Then
                                                If (k < intOriginalBankAmount) Or ((k = intOriginalBankAmount) And (j < intOriginalAmount)) Then
                                                    Mid(strPackage, FTZRow("TimeZoneNumber"), 1) = "1"
                                                    SQL = "SELECT Count(DISTINCT FirstPersonIn.Reader_ID) AS FoundCount " &
                                                          "FROM FirstPersonIn " &
                                                          "INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID " &
                                                          "WHERE FirstPersonIn.TimeZone_ID = @TimeZone_ID AND Reader.Panel_ID = @Panel_ID "

                                                    Dim tmpTbl = New DataTable
                                                    Using sqlCmd = GetNewCommand(SQL)
                                                        sqlCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                                        sqlCmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, FTZRow("TimeZone_ID")))
                                                        FillDataTable(sqlCmd, tmpTbl)
                                                    End Using

                                                    If tmpTbl.Rows(0)("FoundCount") > 0 Then
                                                        Mid(strPackage, FTZRow("TimeZoneNumber"), 1) = "0"
                                                        Mid(strPackage2, FTZRow("TimeZoneNumber"), 1) = "1"
                                                    End If

                                                    tmpTbl.Clear()
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                                ' --- make up the elevator secondary package ---
                                If Not ((lngActionID = 40) Or (lngActionID = 46) Or (lngActionID = 74) Or (lngActionID = 75)) Then
                                    ' The 256 flag characters are packed eight at a time into 32
                                    ' bytes. Character 1 of each group is bit 0 and character 8 is
                                    ' bit 7, so 10100000 gives 1 + 4 = 5. This upload runs only
                                    ' for actions 56 and 57, and it goes to &H200.
                                    Dim strNewPackage As String = Nothing
                                    For i = 0 To 31 ' --- every other line =  64 / 2 = 32 ---
                                        Dim tmpString = Mid(strPackage, 1, 8)
                                        Dim intCompile = 0
                                        For j = 1 To 8
                                            ' --- [ n - 1] as the ut needs to start with bit0 to bit 7.....
                                            If Val(Mid(tmpString, j, 1)) = 1 Then intCompile = intCompile Or CInt(2 ^ (j - 1))
                                        Next
                                        strNewPackage &= ChrW(intCompile)
                                        strPackage = Mid(strPackage, 9)
                                    Next
                                    strPackage = strNewPackage
                                    PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, &H200, 2) ' --- make up the full header and calc the check sum ---
                                    j = 0
                                    TmpByte = False
                                    ' This upload gets up to four tries. A failure here does not
                                    ' stop the uploads that follow, and they overwrite TmpByte.
                                    While (TmpByte = False And j < 4)
                                        TmpByte = PackagesComm.Senddata(strPackage)
                                        TmpByte = PackagesComm.CheckAck()
                                        If TmpByte = False Then PackagesComm.CancelPackage()
                                        j += 1
                                    End While
                                    strPackage = Nothing
                                End If
                                'First person in secondary enable
                                Dim strNewPackage2 As String = Nothing
                                ' The first-person-in flags are packed the same way and go to
                                ' &H300 for every schedule action.
                                For i = 0 To 31 ' --- every other line =  64 / 2 = 32 ---
                                    Dim tmpString = Mid(strPackage2, 1, 8)
                                    Dim intCompile = 0
                                    For j = 1 To 8
                                        ' --- [ n - 1] as the ut needs to start with bit0 to bit 7.....
                                        If Val(Mid(tmpString, j, 1)) = 1 Then intCompile = intCompile Or CInt(2 ^ (j - 1))
                                    Next
                                    strNewPackage2 &= ChrW(intCompile)
                                    strPackage2 = Mid(strPackage2, 9)
                                Next
                                strPackage2 = strNewPackage2
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage2, &H300, 2) ' --- make up the full header and calc the check sum ---
                                j = 0
                                TmpByte = False
                                While (TmpByte = False And j < 4)
                                    TmpByte = PackagesComm.Senddata(strPackage2)
                                    TmpByte = PackagesComm.CheckAck()
                                    If TmpByte = False Then PackagesComm.CancelPackage()
                                    j += 1
                                End While
                                strPackage2 = Nothing

                                ' For each site timezone of type 0 on this panel's site, the
                                ' readers that have first-person-in entries are combined into one
                                ' mask byte.
                                SQL = "SELECT SiteTimeZones.TimeZoneNumber, SiteTimeZones.TimeZone_ID " &
                                      "FROM SiteTimeZones " &
                                      "INNER JOIN Panel ON Panel.Site_ID = SiteTimeZones.Site_ID " &
                                      "INNER JOIN [TimeZone] ON [TimeZone].ID = SiteTimeZones.TimeZone_ID " &
                                      "WHERE SiteTimeZones.Site_ID = @Site_ID AND Panel.ID = @Panel_ID AND [TimeZone].Type = 0 " &
                                      "ORDER BY SiteTimeZones.TimeZoneNumber"

                                Dim tmpTblRTZ = New DataTable
                                Using sqlCmd = GetNewCommand(SQL)
                                    sqlCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                    sqlCmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, objPanel.Site_ID))
                                    FillDataTable(sqlCmd, tmpTblRTZ)
                                End Using

                                ' The reader masks start as 255 zero characters, one for each
                                ' timezone number.
                                strPackage = New String(Chr(0), 255)

                                For Each rowTZ As DataRow In tmpTblRTZ.Rows
                                    SQL = "SELECT Reader.Number " &
                                          "FROM FirstPersonIn " &
                                          "INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID " &
                                          "INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = FirstPersonIn.TimeZone_ID " &
                                          "INNER JOIN [TimeZone] ON [TimeZone].ID = SiteTimeZones.TimeZone_ID " &
                                          "WHERE Reader.Panel_ID = @Panel_ID AND SiteTimeZones.Site_ID = @Site_ID AND SiteTimeZones.TimeZone_ID = @TimeZone_ID AND [TimeZone].Type = 0 ORDER BY SiteTimeZones.TimeZoneNumber, Reader.Number "
                                    strInfo = Nothing
                                    Dim tmpTblRed = New DataTable
                                    Using sqlCmd = GetNewCommand(SQL)
                                        sqlCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                        sqlCmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, objPanel.Site_ID))
                                        sqlCmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, rowTZ("TimeZone_ID")))
                                        FillDataTable(sqlCmd, tmpTblRed)
                                    End Using

                                    ' Reader n sets character 9 - n of the 8-character binary
                                    ' text, so reader 1 is the rightmost character. Readers 1 and
                                    ' 3 give 00000101, which Utils.calcbin2den turns into 5.
                                    ' Reader numbers above 8 match no case and are ignored.
                                    strInfo = "00000000"
                                    For Each dRowRed As DataRow In tmpTblRed.Rows
                                        Select Case dRowRed("Number")
                                            Case 1
                                                Mid(strInfo, 8, 1) = "1"
                                            Case 2
                                                Mid(strInfo, 7, 1) = "1"
                                            Case 3
                                                Mid(strInfo, 6, 1) = "1"
                                            Case 4
                                                Mid(strInfo, 5, 1) = "1"
                                            Case 5
                                                Mid(strInfo, 4, 1) = "1"
                                            Case 6
                                                Mid(strInfo, 3, 1) = "1"
                                            Case 7
                                                Mid(strInfo, 2, 1) = "1"
                                            Case 8
                                                Mid(strInfo, 1, 1) = "1"
                                        End Select
                                    Next
                                    ' Timezone numbers beyond 255 have no position in the mask
                                    ' string and are skipped.
                                    If CInt(rowTZ("TimeZoneNumber")) <= Len(strPackage) Then
                                    Mid(strPackage, rowTZ("TimeZoneNumber"), 1) = ChrW(Utils.calcbin2den(strInfo))
                                    End If
                                    tmpTblRed = Nothing
                                Next
                                tmpTblRTZ = Nothing

                                ' --- make up the elevator secondary package ---
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, &H400, 2) ' --- make up the full header and calc the check sum ---
                                ' The reader masks go to &H400 with up to four tries, as for the
                                ' flag uploads.
                                j = 0
                                TmpByte = False
                                While (TmpByte = False And j < 4)
                                    TmpByte = PackagesComm.Senddata(strPackage)
                                    TmpByte = PackagesComm.CheckAck()
                                    If TmpByte = False Then
                                        PackagesComm.CancelPackage()
                                    End If
                                    j += 1
                                End While
                                strPackage = Nothing

                                ' A single byte sent to &H65 tells the panel the holiday type
                                ' found above, or 0 on an ordinary day. It is sent once, with no
                                ' retry loop.
                                If blnIsHoliday Then
                                    strPackage = ChrW(intHolidayType)
                                Else
                                    strPackage = ChrW(CInt("0"))
                                End If

                                PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, &H65, 0)
                                TmpByte = PackagesComm.SendPackage(strPackage)
                                If TmpByte = False Then
                                    PackagesComm.CancelPackage()
                                End If

                                ' The global message flags start as 256 characters of 1, and a
                                ' timezone whose GlobalMessage is 0 has its position cleared.
                                Dim HolidayType As String = New String("1", 256)
                                Using SQLCon = GetNewConnection()
                                    Using sqlCmd = GetNewCommand("SELECT SiteTimeZones.TimeZoneNumber, [TimeZone].GlobalMessage FROM [TimeZone] INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID WHERE SiteTimeZones.Site_ID = @Site_ID AND [TimeZone].Type = 0 ORDER BY SiteTimeZones.TimeZoneNumber ", SQLCon)
                                        sqlCmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, objPanel.Site_ID))
                                        SQLCon.Open()
                                        Using reader = sqlCmd.ExecuteReader
                                            If reader.HasRows Then
                                                While reader.Read
                                                    If reader("GlobalMessage") = 0 Then
                                                        Mid(HolidayType, reader("TimeZoneNumber"), 1) = "0"
                                                    End If
                                                End While
                                            End If
                                        End Using
                                        SQLCon.Close()
                                    End Using
                                End Using

                                strPackage = ""
                                ' Each group of eight is reversed before conversion, so the first
                                ' character lands on bit 0: 11111110 becomes 01111111, which is
                                ' 127. The 32 bytes go to &H950, and this last send sets the
                                ' TmpByte that decides the row's status.
                                For i = 1 To 256 Step 8
                                    strPackage &= ChrW(Utils.calcbin2den(StrReverse(Mid(HolidayType, i, 8))))
                                Next
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, &H950, 0)
                                TmpByte = PackagesComm.SendPackage(strPackage)
                                If TmpByte = False Then
                                    PackagesComm.CancelPackage()
                                End If
                            End If
#End Region
#Region "Viewer Upload"
                        ' Viewer uploads send the row's package unchanged to the address in
                        ' MemoryLocation, with MemoryBank as the last argument. For panels of type
                        ' KE, a configuration command is also queued on the panel's parent.
                        Case 41, 42, 43, 44, 45, 47

                            'update TKE schedule map timestamp in addition to database
                            If (objPanel.Type = Types.KE) Then
                                objPanel.Parent.AddToTKEMsgQueue(New TKEESConfigurationCommand(objPanel).XSerialize())
                            End If

                            PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank) ' --- make up the full header and calc the check sum ---
                            TmpByte = PackagesComm.SendPackage(strPackage)

                        ' strSearch keeps the original package text, because the unlock feedback
                        ' below reads its first two characters after strPackage has been sent.
                        Case 0 To 4, 7, 10 To 15, 18, 22 To 33, 24, 23, 60
                            strSearch = strPackage
                            ' For action 7 at address 512, a package longer than MemoryAmount is
                            ' treated as flag text and packed. Each group of 8 characters is
                            ' reversed and converted, so its first character becomes bit 0.
                            ' Characters 1 to 256 give 32 bytes, and anything past 256 is dropped.
                            If lngActionID = 7 AndAlso strMemoryLocation = "512" AndAlso strPackage.Length > lngMemoryAmount Then
                                Dim CompiledString As String = String.Empty
                                For i = 1 To 256 Step 8
                                    CompiledString &= ChrW(Utils.calcbin2den(StrReverse(Mid(strPackage, i, 8))))
                                Next
                                strPackage = CompiledString
                            End If

                            If objPanel.Type = 4 OrElse objPanel.Type = 5 OrElse objPanel.Type = 13 OrElse objPanel.Type = 14 Then
                                Select Case lngActionID
                                    Case 0 To 4
                                        ' Unlock actions 0 to 4 are sent only if the row was
                                        ' created within one minute either side of now. An older
                                        ' or future request sets TmpByte False without sending
                                        ' anything, and the row goes to 20.
                                        If dtmActionCreated > Now.AddMinutes(-1) AndAlso dtmActionCreated < Now.AddMinutes(1) Then
                                            PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank) ' --- make up the full header and calc the check sum ---
                                            TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                                            'elevator unlock feedback to database
                                            If TmpByte Then
                                                Dim sqlSearch As String
                                                sqlSearch = Nothing
                                                ' The first two characters of the original package
                                                ' form a minute count, low byte first. Characters
                                                ' &H1E and &H00 give "0" & "1E", which is 30
                                                ' minutes, and &H05 and &H01 give "105", which is
                                                ' 261. Only the low byte is padded to two digits.
                                                strSearch = Hex(Utils.AscB(Mid(strSearch, 2, 1))) & Hex(Utils.AscB(Mid(strSearch, 1, 1))).PadLeft(2, "0")
                                                Dim unlockTime As Integer = CInt(Utils.HexToDecimal(strSearch))
                                                Dim unlockDateTime As DateTime = DateTime.UtcNow.AddMinutes(unlockTime)
                                                ' TimedUnlock is set to the current UTC time plus
                                                ' those minutes, on the floor whose number is
                                                ' MemoryBank. The floor is found through the bank
                                                ' served by this panel's ECU.
                                                sqlSearch = "UPDATE DeviceStatus SET TimedUnlock = @UnlockTime WHERE Device_ID = (SELECT ID FROM Floor INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID INNER JOIN ECU ON ECU.Bank_ID = BankFloors.Bank_ID WHERE ECU.Panel_ID = @Panel_ID AND Floor.Number = @Floor_Number)"
                                                Using sqlConnection1 = GetNewConnection()
                                                    Using sqlCommand1 = GetNewCommand(sqlSearch, sqlConnection1)
                                                        sqlCommand1.Parameters.Add(CreateParameterWithValue("@UnlockTime", DbDataType.DateTime, 8, unlockDateTime))
                                                        ' The subquery has to return at most one floor. If
                                                        ' it returns more, SQL Server raises an error that
                                                        ' reaches the outer Catch.
                                                        sqlCommand1.Parameters.Add(CreateParameterWithValue("@Floor_Number", DbDataType.Int, 4, CInt(lngMemoryBank)))
                                                        sqlCommand1.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                                        sqlConnection1.Open()
                                                        sqlCommand1.ExecuteNonQuery()
                                                        sqlConnection1.Close()
                                                    End Using
                                                End Using
                                            End If
                                        Else
                                            TmpByte = False
                                        End If
                                    Case Else
                                        PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank) ' --- make up the full header and calc the check sum ---
                                        TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                                End Select
                            Else
                                ' Non-elevator panels apply the same one-minute window to actions
                                ' 0 to 4 and 7.
                                Select Case lngActionID
                                    Case 0 To 4, 7
                                        If dtmActionCreated > Now.AddMinutes(-1) AndAlso dtmActionCreated < Now.AddMinutes(1) Then
                                            PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank) ' --- make up the full header and calc the check sum ---
                                            TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                                            'door unlock feedback to database
                                            If TmpByte AndAlso lngActionID = 1 AndAlso CLng(strMemoryLocation) >= 1776 AndAlso CLng(strMemoryLocation) <= (1776 + 14) Then
                                                Dim sqlSearch As String
                                                ' Door feedback applies only to action 1 at
                                                ' addresses 1776 to 1790. Each door takes two
                                                ' addresses, so 1776 is door 1, 1778 is door 2 and
                                                ' 1790 is door 8.
                                                Dim doorNumber As Integer = CInt(((CLng(strMemoryLocation) - 1776) \ 2) + 1)
                                                sqlSearch = Nothing
                                                strSearch = Hex(Utils.AscB(Mid(strSearch, 2, 1))) & Hex(Utils.AscB(Mid(strSearch, 1, 1))).PadLeft(2, "0")
                                                Dim unlockTime As Integer = CInt(Utils.HexToDecimal(strSearch))
                                                Dim unlockDateTime As DateTime = DateTime.UtcNow.AddMinutes(unlockTime)
                                                sqlSearch = "UPDATE DeviceStatus SET TimedUnlock = @UnlockTime WHERE Device_ID = (SELECT ID FROM Door WHERE Number = @Door_Number AND Panel_ID = @Panel_ID)"
                                                Using sqlConnection1 = GetNewConnection()
                                                    Using sqlCommand1 = GetNewCommand(sqlSearch, sqlConnection1)
                                                        sqlCommand1.Parameters.Add(CreateParameterWithValue("@UnlockTime", DbDataType.DateTime, 8, unlockDateTime))
                                                        sqlCommand1.Parameters.Add(CreateParameterWithValue("@Door_Number", DbDataType.Int, 4, doorNumber))
                                                        sqlCommand1.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                                        sqlConnection1.Open()
                                                        sqlCommand1.ExecuteNonQuery()
                                                        sqlConnection1.Close()
                                                    End Using
                                                End Using
                                            End If
                                        Else
                                            TmpByte = False
                                        End If
                                    Case Else
                                        PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank) ' --- make up the full header and calc the check sum ---
                                        TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                                End Select
                            End If
                        ' These actions are plain uploads of the row's package to its address.
                        Case 19, 20, 21, 58, 59
                            PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank) ' --- make up the full header and calc the check sum ---
                            TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                        Case 34
                            PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank) ' --- make up the full header and calc the check sum ---
                            TmpByte = PackagesComm.SendPackage(strPackage)
                            ' After a successful upload to 1288, the row's package is uploaded
                            ' again to 1280. The package is read again from the row, so the second
                            ' call gets the original text rather than what the first call left in
                            ' strPackage.
                            If (TmpByte) And (Double.Parse(strMemoryLocation) = 1288) Then
                                If Not IsDBNull(dRow("Package")) Then
                                    strPackage = dRow("Package")
                                Else
                                    strPackage = ""
                                End If
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, 1280, lngMemoryBank) ' --- make up the full header and calc the check sum ---
                                TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                            End If  'OK, we've uploaded the schedule. Now specify the system default (base) timezone.
#End Region
                        ' Door status is saved only when the poll succeeded.
                        Case 5 ' --- Poll door status ---
                            TmpByte = Status.PollDoorStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr)
                            If TmpByte Then
                                Status.UpdateDoorStatus(objPanel.ID, strFullStr)
                            End If
                        ' The reader mode update runs even when the poll fails. strFullStr is
                        ' cleared first, so a failed poll does not pass on an older answer.
                        Case 61
                            strFullStr = Nothing
                            TmpByte = Status.PollreaderaccessStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr)
                            Status.UpdateReaderMode(objPanel.ID, strFullStr)
                        Case 6 ' --- Poll output status ---
                            ' At address 918, a single read gives floor status. Any other address
                            ' reads two output banks, the given address and &H6B4, and stores them
                            ' joined together; TmpByte reflects only the second read.
                            If CDbl(strMemoryLocation) = 918 Then
                                TmpByte = Status.PollAuxOutputStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr, objPanel.Type)
                                Status.UpdateFloorStatus(objPanel.ID, strFullStr)
                            Else
                                Dim strAuxOut2 As String = Nothing
                                TmpByte = Status.PollAuxOutputStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr, objPanel.Type)
                                TmpByte = Status.PollAuxOutputStatus(objPanel.Serial, strPackage, &H6B4, lngMemoryAmount, lngMemoryBank, strAuxOut2, objPanel.Type)
                                strFullStr &= strAuxOut2
                                Status.UpdateAuxOutputStatus(objPanel.ID, strFullStr)
                            End If
                        Case 68 ' --- Poll output status ---
                            TmpByte = Status.PollIOCBOutputStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr)
                            Status.UpdateIOCBStatus(objPanel.ID, strFullStr, 0, Nothing)

                        ' No poll or send runs for these actions, so TmpByte is not set here.
                        Case 50, 76
                            If lngActionID = 76 Then
                                Select Case objPanel.Type
                                    Case 2, 3

                                End Select
                            Else
                                Select Case objPanel.Type
                                    Case 2, 3

                                End Select
                            End If

                        Case 36 '--- poll analogue status ---
                            TmpByte = Status.PollAIStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr, objPanel.Type)
                            Status.UpdateInputStatus(objPanel.ID, strFullStr)
                        ' Action 69 reads 64 bytes at &H2550 into its own buffers, then reads the
                        ' IOCB inputs at the row's address. Both results are passed with mode 1,
                        ' and the row's status follows the second read.
                        Case 69   '--- poll Solenoid package that contains panel time and IOCB inputs
                            Dim strSIPackage As String = Nothing
                            Dim strSIStatus As String = Nothing
                            Dim strSIunused As Boolean
                            TmpByte = Status.PollSIStatus(objPanel.Serial, strSIPackage, &H2550, 64, 0, strSIStatus, strSIunused)
                            TmpByte = Status.PollIOCBInputStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr)
                            Status.UpdateIOCBStatus(objPanel.ID, strFullStr, 1, strSIStatus)
                        ' The SI poll result is not stored, and only its success decides the
                        ' status.
                        Case 37
                            Dim strSIunused As Boolean
                            TmpByte = Status.PollSIStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr, strSIunused)
                        Case 38
                            TmpByte = Status.PollTZStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr)
                            Status.UpdateTZStatus(objPanel.ID, strFullStr)
#Region "Anti-PassBack"
                        ' Anti-passback is reset with the row's package, and the call's result
                        ' decides the status.
                        Case 55
                            TmpByte = Commands.ResetAnitPass(objPanel.Serial, strPackage)
#End Region
#Region "Pulse IOCB Output"
                        ' These actions run only if the row is less than a minute old, and an
                        ' older row fails and goes to 20. Unlike actions 0 to 4, a DateCreated in
                        ' the future is not rejected.
                        Case 73
                            If dtmActionCreated > Now.AddMinutes(-1) Then
                                TmpByte = Status.PulseIOCBOutput(objPanel.Serial, strPackage, lngMemoryAmount)
                            Else
                                TmpByte = False
                            End If
#End Region
#Region "Elevator Floor Control Unlock DOP"
                        Case 84
                            If dtmActionCreated > Now.AddMinutes(-1) Then
                                TmpByte = Commands.ElevatorFloorControl(objPanel.Serial, strPackage, lngMemoryAmount, True)
                            Else
                                TmpByte = False
                            End If
#End Region
#Region "Elevator Floor Control Deactivate DOP"
                        Case 85
                            If dtmActionCreated > Now.AddMinutes(-1) Then
                                TmpByte = Commands.ElevatorFloorControl(objPanel.Serial, strPackage, lngMemoryAmount, False)
                            Else
                                TmpByte = False
                            End If
#End Region
#Region "Toggle Output ON"
                        ' True turns the output on and False turns it off. The address, amount,
                        ' bank and panel type are passed through from the row.
                        Case 78
                            TmpByte = Commands.ToggleTZ(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr, objPanel.Type, True)
#End Region
#Region "Toggle Output OFF"
                        Case 79
                            TmpByte = Commands.ToggleTZ(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr, objPanel.Type, False)
#End Region
#Region "Arm/Disarm LD"
                        ' On a successful toggle, DeviceStatus.ArmedStatus for this panel is set
                        ' to 2 for action 90 and 3 for action 91.
                        Case 90
                            TmpByte = Commands.ToggleLD(objPanel.Serial, strPackage, True)
                            If TmpByte Then
                                Using sqlConnection1 = GetNewConnection()
                                    Using sqlCommand1 = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = 2 WHERE Device_ID = @Panel_ID ", sqlConnection1)
                                        sqlCommand1.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                        sqlConnection1.Open()
                                        sqlCommand1.ExecuteNonQuery()
                                        sqlConnection1.Close()
                                    End Using
                                End Using
                            End If

                        Case 91
                            TmpByte = Commands.ToggleLD(objPanel.Serial, strPackage, False)
                            If TmpByte Then
                                Using sqlConnection1 = GetNewConnection()
                                    Using sqlCommand1 = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = 3 WHERE Device_ID = @Panel_ID ", sqlConnection1)
                                        sqlCommand1.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                        sqlConnection1.Open()
                                        sqlCommand1.ExecuteNonQuery()
                                        sqlConnection1.Close()
                                    End Using
                                End Using
                            End If
#End Region
#Region "Sync Panel Clock"
                        ' Action 9 writes the panel's daylight-saving dates, then sets its clock
                        ' to the server time converted to the panel's zone.
                        Case 9
                            Dim targetTime As DateTime = Now
                            Dim strDstStart As String = Nothing
                            Dim strNew As New String(Chr(0), 6)
                            ' An unknown zone ID throws here as well, which sends the row to 20
                            ' through the outer Catch.
                            Dim targetZone = TimeZoneInfo.FindSystemTimeZoneById(objPanel.TimeZone)
                            If Not targetZone Is Nothing Then
                                targetTime = TimeZoneInfo.ConvertTime(Now, targetZone)
                                If targetZone.SupportsDaylightSavingTime Then
                                    ' The adjustment rule used is the one whose date range
                                    ' contains the panel's current time. Without a rule, strNew
                                    ' stays six zero characters, and those are still uploaded.
                                    Dim adjustmentRule = targetZone.GetAdjustmentRules.FirstOrDefault(Function(x) x.DateStart <= targetTime AndAlso x.DateEnd >= targetTime)
                                    If Not adjustmentRule Is Nothing Then
                                        ' A transition whose month has already passed is computed
                                        ' for next year. Each date is written as three BCD bytes,
                                        ' day, month and two-digit year, by reading the decimal
                                        ' digit text as hex, so day 25 becomes &H25.
                                        Dim dst1 = GetAdjustmentDate(adjustmentRule.DaylightTransitionStart, If(targetTime.Month > adjustmentRule.DaylightTransitionStart.Month, targetTime.Year + 1, targetTime.Year))
                                        strDstStart &= ChrW(Utils.HexToDec(Format(dst1, "dd"))) & ChrW(Utils.HexToDec(Format(dst1, "MM"))) & ChrW(Utils.HexToDec(Format(dst1, "yy")))
                                        Dim dst2 = GetAdjustmentDate(adjustmentRule.DaylightTransitionEnd, If(targetTime.Month > adjustmentRule.DaylightTransitionEnd.Month, targetTime.Year + 1, targetTime.Year))
                                        ' The end date comes first and the start date after it,
                                        ' six bytes in all.
                                        strNew = ChrW(Utils.HexToDec(Format(dst2, "dd"))) & ChrW(Utils.HexToDec(Format(dst2, "MM"))) & ChrW(Utils.HexToDec(Format(dst2, "yy"))) & strDstStart
                                    End If
                                End If
                            End If

                            ' Elevator types 4, 5, 13 and 14 take the dates at &H390, and other
                            ' types at &H39A. The result is overwritten by the clock send below.
                            Select Case objPanel.Type
                                Case 4, 5, 13, 14
                                    PackagesComm.CreateUploadPackage(objPanel.Serial, strNew, &H390, 0)
                                    TmpByte = PackagesComm.SendPackage(strNew)   ' --- send the data package ---
                                Case Else
                                    PackagesComm.CreateUploadPackage(objPanel.Serial, strNew, &H39A, 0)
                                    TmpByte = PackagesComm.SendPackage(strNew)   ' --- send the data package ---
                            End Select

                            'need to workout day of the week as server and panel do not match!
                            Dim intDay As Integer = Weekday(targetTime, FirstDayOfWeek.Sunday) - 1
                            strPackage = Nothing
                            ' The clock bytes are second, minute, &H80, hour, &H80, weekday, &H80,
                            ' day, month with bit &H40 set, and two-digit year. Each time value is
                            ' BCD in the same way as the daylight-saving dates.
                            Dim s As String = ChrW(Utils.HexToDec(CStr(Second(targetTime))))
                            s &= ChrW(Utils.HexToDec(CStr(Minute(targetTime))))
                            s &= ChrW(&H80)
                            s &= ChrW(Utils.HexToDec(CStr(Hour(targetTime))))
                            s &= ChrW(&H80)
                            ' Weekday with Sunday first gives 1 for Sunday, so intDay runs from 0
                            ' on Sunday to 6 on Saturday. Sunday is sent as 7, and Monday to
                            ' Saturday as 1 to 6.
                            s &= ChrW(If(intDay = 0, 7, intDay))
                            s &= ChrW(&H80)
                            s &= ChrW(Utils.HexToDec(CStr(targetTime.Day)))
                            s &= ChrW(Utils.HexToDec(CStr(Month(targetTime))) Or &H40)
                            s &= ChrW(Utils.HexToDec(CStr(Year(targetTime) Mod 100)))

                            strPackage = s
                            ' CallNewSyncClock is tried first. Only if it fails is the same clock
                            ' text uploaded as a plain package to the row's address and bank.
                            TmpByte = Commands.CallNewSyncClock(objPanel.Serial, strPackage)

                            If Not TmpByte Then
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank)
                                TmpByte = PackagesComm.SendPackage(strPackage)
                            End If

#End Region

#Region "Delete Viewer Upload"
                        ' Action 89 refreshes the memory viewer for one principal, whose ID is the
                        ' package text. Earlier rows for that principal are deleted first, then 16
                        ' reads are stored.
                        Case 89
                            Using SQLCon = GetNewConnection()
                                SQLCon.Open()
                                Using SQLDelete = GetNewCommand("DELETE FROM MemoryViewer WHERE Principal_ID = @Principal_ID ", SQLCon)
                                    ' Guid.Parse throws on package text that is not a GUID, which
                                    ' ends the batch through the outer Catch.
                                    SQLDelete.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, Guid.Parse(strPackage)))
                                    SQLDelete.ExecuteNonQuery()
                                End Using
                                SQLCon.Close()
                            End Using
                            ' Each pass reads MemoryAmount bytes, and the address steps by 16, so
                            ' a start of 4096 covers 4096, 4112 and on up to 4336. A failed read
                            ' is skipped but the address still advances, and TmpByte ends as the
                            ' result of the last read.
                            For i = 0 To 15
                                TmpByte = Status.PollEpromStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr)
                                If TmpByte = True Then
                                    ' The data is converted to hex text before it is stored with
                                    ' its address.
                                    Utils.ConvertPanelDataToHexValue(strFullStr)
                                    Using SQLCon = GetNewConnection()
                                        Using SQLInsert = GetNewCommand("INSERT INTO MemoryViewer VALUES (NEWID(), @Principal_ID, @MemoryLocation, @MemoryData) ", SQLCon)
                                            SQLInsert.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.NVarChar, 50, strPackage.ToString))
                                            SQLInsert.Parameters.Add(CreateParameterWithValue("@MemoryLocation", DbDataType.NVarChar, 50, strMemoryLocation))
                                            SQLInsert.Parameters.Add(CreateParameterWithValue("@MemoryData", DbDataType.NVarChar, 4000, strFullStr))
                                            SQLCon.Open()
                                            SQLInsert.ExecuteNonQuery()
                                            SQLCon.Close()
                                        End Using
                                    End Using
                                End If
                                strMemoryLocation = CInt(strMemoryLocation) + 16
                            Next

#End Region
                        ' Action 62 runs the disaster recovery sync and counts as success, 65 and
                        ' 71 read panel memory, and 64 reads the reader diagnostic buffer.
                        Case 62, 64, 65, 71
                            If lngActionID = 62 Then
                                ' The row is set to 30 first, so the sync is picked up again if it
                                ' is interrupted.
                                UpdateServerPackageStatus(PackageID, 30)

                                ' Set Disaster Recovery Sync values
                                DisasterRecovery.DR(objPanel.Serial, CObj(objPanel.ID), CObj(objPanel.Type), CStr(lngMemoryAmount), CObj(objPanel.Site_ID))

                                TmpByte = True
                            ElseIf lngActionID <> 64 Then
                                'Get Lock Down Bit Mask
                                'Get AUX Power Outputs
                                'Get Fire Inputs
                                'Get PZ1 Inputs

                                TmpByte = Status.PollEpromStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr)
                                If TmpByte Then
                                    'result is simply "Unlocked" or "Locked Down"
                                    Utils.ConvertPanelDataToAscValue(strFullStr)
                                    ' Only a read from &H945 updates the lockdown status. Reads
                                    ' from other addresses only report success or failure.
                                    If Double.Parse(strMemoryLocation) = &H945 Then
                                        Status.UpdateLockDownStatus(objPanel.ID, strFullStr)
                                    End If
                                End If
                            Else
                                Dim strTemp As String = ""
                                Dim boolKeyPanel As Boolean = False
                                ' The diagnostic buffer is read only when the first byte at &HB4
                                ' reads &HFF. Otherwise TmpByte is simply whether the panel
                                ' answered, so a panel with nothing to report still completes the
                                ' row.
                                Dim boolPanelResponded = Status.PollEpromStatus(objPanel.Serial, strTemp, &HB4, 1, lngMemoryBank, strFullStr)
                                If boolPanelResponded And Utils.AscB(CChar(Mid(strFullStr, 1, 1))) = &HFF Then
                                    TmpByte = Status.PollEpromStatus(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryAmount, lngMemoryBank, strFullStr)
                                    If TmpByte Then
                                        Utils.ConvertPanelDataToAscValue(strFullStr)
                                        ' The panel's reader jumper settings choose how the buffer
                                        ' is decoded.
                                        Dim jumperSettings = Commands.GetReaderJumperSettings(objPanel.ID)
                                        Dim FullCardNumber As String = Nothing
                                        ' Jumper setting 000000 or 000001 uses the short layout.
                                        ' Character 5 is the reader, 6 the batch, and characters 7
                                        ' and 8 read as hex give the card number, so &H30 and &H39
                                        ' give 3039, which is 12345. Character 74 gives the bit
                                        ' count and 75 the flags.
                                        If jumperSettings = "000000" OrElse jumperSettings = "000001" Then
                                            Dim CardNumber1 As String
                                            Dim CardNumber2 As String
                                            Dim Facility As String
                                            Dim CardNumber3 As String
                                            Dim CardNumber4 As String
                                            Dim BatchNumber As String

                                            CardNumber1 = Hex(Utils.AscB(CChar(Mid(strFullStr, 7, 1)))).PadLeft(2, "0")
                                            CardNumber2 = Hex(Utils.AscB(CChar(Mid(strFullStr, 8, 1)))).PadLeft(2, "0")
                                            Facility = Hex(Utils.AscB(CChar(Mid(strFullStr, 1, 1)))).PadLeft(2, "0")
                                            CardNumber3 = Hex(Utils.AscB(CChar(Mid(strFullStr, 2, 1)))).PadLeft(2, "0")
                                            BatchNumber = Hex(Utils.AscB(CChar(Mid(strFullStr, 6, 1)))).PadLeft(2, "0")
                                            CardNumber4 = Hex(Utils.AscB(CChar(Mid(strFullStr, 7, 1)))).PadLeft(2, "0")
                                            ' Format pads the batch to three digits and the card
                                            ' number to five.
                                            strFullStr = "Reader # " & Utils.AscB(CChar(Mid(strFullStr, 5, 1))) & " Batch # " & Format(Utils.AscB(CChar(Mid(strFullStr, 6, 1))), "000") & " Card Number " & Format(Utils.HexToDec(CardNumber1 & CardNumber2), "00000") & " Bits: " & Utils.HexToDec(Hex(Utils.AscB(CChar(Mid(strFullStr, 74, 1))))) & " Raw Hex: " & Facility & "-" & CardNumber1 & "-" & CardNumber2 & "-" & CardNumber3 & "-" & CardNumber4 & " Flags: " & Utils.HexToDec(Hex(Utils.AscB(CChar(Mid(strFullStr, 75, 1)))))
                                            ' The record is kept when the last character of the
                                            ' text, which is the last digit of the Flags number,
                                            ' is 1 to 4.
                                            If CInt(Mid(strFullStr, strFullStr.Length, 1)) <= 4 And CInt(Mid(strFullStr, strFullStr.Length, 1)) <> 0 Then
                                                boolKeyPanel = True
                                            End If

                                            ' In the short layout, FullCardNumber is the two card
                                            ' bytes as hex.
                                            FullCardNumber = CardNumber1 & CardNumber2

                                        Else

                                            Dim CardNumber1 As String
                                            Dim CardNumber2 As String
                                            Dim Facility As String
                                            Dim CardNumber3 As String
                                            Dim CardNumber4 As String
                                            Dim CardNumber5 As String
                                            Dim FlagByte As String

                                            ' Other settings use the long layout, with card bytes
                                            ' at characters 1, 2, 6, 7 and 8 and the facility byte
                                            ' at character 3.
                                            CardNumber1 = Hex(Utils.AscB(CChar(Mid(strFullStr, 1, 1)))).PadLeft(2, "0")
                                            CardNumber2 = Hex(Utils.AscB(CChar(Mid(strFullStr, 2, 1)))).PadLeft(2, "0")

                                            Facility = Hex(Utils.AscB(CChar(Mid(strFullStr, 3, 1)))).PadLeft(2, "0")
                                            CardNumber3 = Hex(Utils.AscB(CChar(Mid(strFullStr, 6, 1)))).PadLeft(2, "0")
                                            CardNumber4 = Hex(Utils.AscB(CChar(Mid(strFullStr, 7, 1)))).PadLeft(2, "0")
                                            CardNumber5 = Hex(Utils.AscB(CChar(Mid(strFullStr, 8, 1)))).PadLeft(2, "0")
                                            FlagByte = Hex(Utils.AscB(CChar(Mid(strFullStr, 9, 1)))).PadLeft(2, "0")

                                            ' A bit count of 75 selects the agency, system and
                                            ' card split. Any other count reports the raw bytes as
                                            ' the card number.
                                            If Utils.HexToDec(Hex(Utils.AscB(CChar(Mid(strFullStr, 74, 1))))) = 75 Then

                                                Dim strTemp1 As String = ""
                                                Dim agencycodeBin As String
                                                Dim facilitycodeBin As String

                                                strTemp1 = "Reader # " + Str(Utils.AscB(CChar(Mid(strFullStr, 5, 1))))

                                                ' Agency is the first 14 characters of the binary
                                                ' text of card bytes 1 and 2, followed by the binary
                                                ' text of the high hex digit of byte 3.
                                                agencycodeBin = Utils.calcdec2binFull(Utils.HexToDec(CardNumber1)) + Utils.calcdec2binFull(Utils.HexToDec(CardNumber2)) + Utils.calcdec2binFull(Utils.HexToDec(Left(CardNumber3, 1)))
                                                agencycodeBin = Left(agencycodeBin, 14)

                                                ' System is the last 6 characters of byte 2's binary
                                                ' text, the binary text of byte 3 and the last 4
                                                ' characters of the binary text of byte 4's high hex
                                                ' digit, cut to its last 14 characters.
                                                facilitycodeBin = Right(Utils.calcdec2binFull(Utils.HexToDec(CardNumber2)), 6) + Utils.calcdec2binFull(Utils.HexToDec(CardNumber3)) + Right(Utils.calcdec2binFull(Utils.HexToDec(Left(CardNumber4, 1))), 4)
                                                facilitycodeBin = Right(facilitycodeBin, 14)

                                                ' The card number is the low hex digit of byte 3
                                                ' followed by bytes 4 and 5, read as one hex value.
                                                FullCardNumber = Utils.HexToDec(Right(CardNumber3, 1) & CardNumber4 & CardNumber5)

                                                strTemp1 = strTemp1 + " Agency: " + Format(Utils.calcbin2den(agencycodeBin), "0000")
                                                strTemp1 = strTemp1 + " System: " + Format(Utils.calcbin2den(facilitycodeBin), "0000")
                                                strTemp1 = strTemp1 + " Card Number: " + FullCardNumber

                                                strTemp1 = strTemp1 + " Raw Hex: " & Facility & "-" & CardNumber1 & "-" & CardNumber2 & "-" & CardNumber3 & "-" & CardNumber4 & "-" & CardNumber5 & " Flags: " & Format(Utils.HexToDec(Hex(Utils.AscB(CChar(Mid(strFullStr, 75, 1))))), "00")
                                                strFullStr = strTemp1
                                                ' A record is written only when the raw bytes are
                                                ' not all zero.
                                                If (Facility & CardNumber1 & CardNumber2 & CardNumber3 & CardNumber4 & CardNumber5) <> "000000000000" Then
                                                    boolKeyPanel = True
                                                End If


                                            Else

                                                ' Without the 75-bit split, FullCardNumber is the
                                                ' six raw bytes as twelve hex digits, facility
                                                ' first.
                                                FullCardNumber = Facility & CardNumber1 & CardNumber2 & CardNumber3 & CardNumber4 & CardNumber5
                                                strFullStr = "Reader # " + Str(Utils.AscB(CChar(Mid(strFullStr, 5, 1)))) & " Card Number: " & FullCardNumber & " Bits: " & Utils.HexToDec(Hex(Utils.AscB(CChar(Mid(strFullStr, 74, 1))))) & " Raw Hex: " & Facility & "-" & CardNumber1 & "-" & CardNumber2 & "-" & CardNumber3 & "-" & CardNumber4 & "-" & CardNumber5 & " Flags: " + Str((Utils.HexToDec(Hex(Utils.AscB(CChar(Mid(strFullStr, 75, 1)))))))
                                                If (Facility & CardNumber1 & CardNumber2 & CardNumber3 & CardNumber4 & CardNumber5) <> "000000000000" Then
                                                    boolKeyPanel = True
                                                End If
                                            End If

                                        End If
                                        If boolKeyPanel Then
                                            ' The stored card number is left-padded with zeros to
                                            ' 16 characters.
                                            FullCardNumber = FullCardNumber.PadLeft(16, "0")
                                            Using sqlConnection1 = GetNewConnection()
                                                Using sqlCommand1 = GetNewCommand("INSERT INTO ReaderDiag (ID, Panel_ID, ReaderDiagInfo, RawHex, [Date] ) VALUES (NEWID(), @Panel_ID, @ReaderDiagInfo, @RawHex, @DateTime) ", sqlConnection1)
                                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@ReaderDiagInfo", DbDataType.NVarChar, 4000, strFullStr))
                                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@RawHex", DbDataType.NVarChar, 4000, FullCardNumber))
                                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(Now, "yyyy-MM-dd HH:mm:ss")))
                                                    sqlConnection1.Open()
                                                    sqlCommand1.ExecuteNonQuery()
                                                    sqlConnection1.Close()
                                                End Using
                                            End Using
                                        End If
                                        ' After a successful read, a zero byte is written back to
                                        ' &HB4, and that send's result becomes the row's outcome.
                                        strTemp = Chr(0)
                                        PackagesComm.CreateUploadPackage(objPanel.Serial, strTemp, &HB4, 0)
                                        TmpByte = PackagesComm.SendPackage(strTemp)
                                    Else
                                        Utils.ConvertPanelDataToAscValue(strFullStr)
                                    End If
                                Else
                                    TmpByte = boolPanelResponded
                                End If
                            End If

                        Case 63
                            strFullStr = String.Empty
                            Dim strTemp As String = ""
                            ' Three bytes are read from &HA, and nothing is written if the read
                            ' fails.
                            TmpByte = Status.PollEpromStatus(objPanel.Serial, strTemp, &HA, 3, 0, strFullStr)
                            If TmpByte Then
                                'get the next clock tick
                                Dim clockMinute1 As String
                                Dim clockMinute2 As String
                                Dim clockRelay As String
                                ' The 16-bit tick is byte 2 * 256 + byte 1, plus 500. It is
                                ' written back low byte first, with byte 3 unchanged, to &HD and
                                ' again to &H27. Bytes &H10 and &H00 give 16 + 500 = 516, written
                                ' as 4 and 2. The sum is wrapped at 65536, so the high character
                                ' never exceeds 255.
                                Dim lngClockTick As Long = ((Utils.AscB(CChar(Mid(strFullStr, 2, 1))) * 256) + Utils.AscB(CChar(Mid(strFullStr, 1, 1))) + 500) Mod 65536
                                clockMinute1 = ChrW(lngClockTick Mod 256)
                                clockMinute2 = ChrW(lngClockTick \ 256)
                                clockRelay = ChrW(Utils.AscB(CChar(Mid(strFullStr, 3, 1))))
                                strFullStr = String.Format("{0}{1}{2}", CStr(clockMinute1), CStr(clockMinute2), CStr(clockRelay))
                                ' The advanced tick, with the third byte unchanged, is written to
                                ' &HD first.
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strFullStr, &HD, 0)
                                TmpByte = PackagesComm.SendPackage(strFullStr)

                                ' The same three bytes are written again to &H27.
                                strFullStr = String.Format("{0}{1}{2}", CStr(clockMinute1), CStr(clockMinute2), CStr(clockRelay))
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strFullStr, &H27, 0)
                                TmpByte = PackagesComm.SendPackage(strFullStr)
                                ' The remaining writes send fixed byte values: 255 to &H6A, then
                                ' 23 and 112 to &H18. TmpByte ends as the result of this last
                                ' send.
                                strFullStr = ChrW(CInt("255"))
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strFullStr, &H6A, 0)
                                TmpByte = PackagesComm.SendPackage(strFullStr)
                                strFullStr = ChrW(CInt("023")) & ChrW(CInt("112"))
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strFullStr, &H18, 0)
                                TmpByte = PackagesComm.SendPackage(strFullStr)
                            End If
                        ' Action 87 reads one byte at &HFF and logs its character code with the
                        ' serial number as an Error-type system log entry. A failed read is logged
                        ' too and fails the row.
                        Case 87
                            Dim strOut As String = "Serial Number: " & objPanel.Serial
                            TmpByte = Status.PollEpromStatus(objPanel.Serial, strPackage, &HFF, 1, 0, strFullStr)
                            If TmpByte Then
                                If Len(strFullStr) > 0 Then
                                    strOut = strOut & Environment.NewLine & "WDT Reset Value: " & Utils.AscB(CChar(strFullStr))
                                    Commands.WriteSystemLog(objPanel.Site_ID.ToString, CInt(SystemTransactionType.Error), strOut)
                                End If
                                ' A successful read counts as success even when no data came back.
                                TmpByte = True
                            Else
                                TmpByte = False
                                strOut = strOut & Environment.NewLine & "Error Retrieving WDT Reset Value"
                                Commands.WriteSystemLog(objPanel.Site_ID.ToString, CInt(SystemTransactionType.Error), strOut)
                            End If
                        Case 92
                            PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank) ' --- make up the full header and calc the check sum ---
                            TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                        Case 28
                            PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank) ' --- make up the full header and calc the check sum ---
                            TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                        Case 131
                            ' The package text is a number that becomes a single character, so 65
                            ' uploads the one byte 65. Non-numeric text sends nothing and leaves
                            ' TmpByte unchanged.
                            If IsNumeric(strPackage) Then
                                strPackage = ChrW(CInt(strPackage))
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank)
                                TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                            End If

                        ' Action 88 gathers panel diagnostics and upserts them into
                        ' PanelJumperSettings: DIP switch state, jumpers J18, J16 and J3, panel
                        ' clock, board ID, revision and firmware, the reader IOCB test, the master
                        ' serial and a daylight flag.
                        Case 88
                            Dim strJ18 As String = String.Empty
                            Dim strJ16 As String = String.Empty
                            Dim strJ3 As String = String.Empty
                            Dim strIOCBTest As String = String.Empty
                            Dim strMaster As String = String.Empty
                            Dim strFlash As String = String.Empty
                            Dim strData As String = String.Empty
                            Dim strioLock As String = String.Empty
                            Dim boolDIPSwitch As Boolean = False
                            If Status.PollPanelTypeStatus(objPanel.Serial, strData, &H80F0, 6, 0, strFlash) Then
                                ' Six bytes at &H80F0 become twelve hex digits. Val reads only the
                                ' leading decimal digits of the second byte's pair, so 06 gives 6
                                ' and sets the DIP switch flag, while 0A gives 0.
                                strFullStr = Utils.calcden2hex(Utils.AscB(CChar(Mid(strFlash, 1, 1)))) & Utils.calcden2hex(Utils.AscB(CChar(Mid(strFlash, 2, 1)))) & Utils.calcden2hex(Utils.AscB(CChar(Mid(strFlash, 3, 1)))) & Utils.calcden2hex(Utils.AscB(CChar(Mid(strFlash, 4, 1)))) & Utils.calcden2hex(Utils.AscB(CChar(Mid(strFlash, 5, 1)))) & Utils.calcden2hex(Utils.AscB(CChar(Mid(strFlash, 6, 1))))
                                If Val(Mid(strFullStr, 3, 2)) >= 6 Then
                                    boolDIPSwitch = True
                                End If
                            End If
                            strFullStr = Nothing
                            strFlash = Nothing
                            strData = Nothing
                            Dim strBits As String = ""
                            Dim jumper18Loc As String = ""
                            Dim jumper3Loc As String = ""

                            ' Elevator types read J18 and J3 at &H5F0 and &H5F2, and other types
                            ' at &H3C0 and &H3C2. The addresses are kept as text and converted
                            ' back with CLng.
                            Select Case objPanel.Type
                                Case 4, 5, 13, 14
                                    jumper18Loc = CStr(&H5F0)
                                    jumper3Loc = CStr(&H5F2)
                                Case Else
                                    jumper18Loc = CStr(&H3C0)
                                    jumper3Loc = CStr(&H3C2)
                            End Select

                            ' J18 is read only for panel types other than 3, 10, 12, 13 and 14.
                            If objPanel.Type <> 3 AndAlso objPanel.Type <> 10 AndAlso objPanel.Type <> 12 AndAlso objPanel.Type <> 13 AndAlso objPanel.Type <> 14 Then
                                If boolDIPSwitch Then
                                    ' With the DIP switch, the byte at &HF6 becomes binary text
                                    ' cut to its last 8 characters, and characters 7 and 8 are
                                    ' inverted. Text shorter than 8 characters leaves J18 empty.
                                    If Status.PollPanelTypeStatus(objPanel.Serial, strData, &HF6, 1, 0, strFullStr) Then
                                        strJ18 = ""
                                        strFullStr = CStr(Utils.AscB(CChar(strFullStr)))
                                        If IsNumeric(strFullStr) Then

                                            strioLock = Utils.LongToBinary(CLng(strFullStr), False, False)

                                            If Len(strioLock) > 7 Then
                                                strioLock = Right(strioLock, 8)
                                                Dim ind = Mid(strioLock, 7, 1)
                                                Select Case ind
                                                    Case "1"
                                                        Mid(strioLock, 7, 1) = "0"
                                                    Case "0"
                                                        Mid(strioLock, 7, 1) = "1"
                                                End Select

                                                Dim ind2 = Mid(strioLock, 8, 1)
                                                Select Case ind2
                                                    Case "1"
                                                        Mid(strioLock, 8, 1) = "0"
                                                    Case "0"
                                                        Mid(strioLock, 8, 1) = "1"
                                                End Select
                                                strJ18 = strioLock
                                            End If
                                        End If
                                    End If
                                ElseIf Status.PollPanelTypeStatus(objPanel.Serial, strData, CLng(jumper18Loc), 1, 0, strFullStr) Then
                                    ' Without the DIP switch, the byte at the jumper address is
                                    ' kept as the last 5 characters of its binary text.
                                    strioLock = Utils.LongToBinary(Utils.AscB(CChar(Mid(strFullStr, 1, 1))), True, False)

                                    strBits = "" 'holder for capturing the diplay.....
                                    If Len(strioLock) > 7 Then
                                        strioLock = Right(strioLock, 8)
                                        strBits = strioLock
                                        strJ18 = Right(strBits, 5)
                                    End If
                                End If
                            End If

                            ' J16 comes from the byte at 32848, with its 8 binary characters
                            ' reversed.
                            If Status.PollPanelTypeStatus(objPanel.Serial, strData, CLng("32848"), 1, 0, strFullStr) Then
                                strioLock = Utils.LongToBinary(Utils.AscB(CChar(strFullStr)), True, False)
                                strBits = ""
                                strJ16 = strBits
                                If Len(strioLock) > 7 Then
                                    strioLock = Right(strioLock, 8)
                                    For c As Integer = 8 To 1 Step -1
                                        strBits &= Mid(strioLock, c, 1)
                                    Next
                                    ' For types 3, 10, 12, 13 and 14, the first four reversed
                                    ' characters of the byte at 32849 are appended. If that read
                                    ' fails, nothing is appended.
                                    If objPanel.Type = 3 OrElse objPanel.Type = 10 OrElse objPanel.Type = 12 OrElse objPanel.Type = 13 OrElse objPanel.Type = 14 Then
                                        Dim strioLock2 As String = Nothing
                                        Dim strBits2 As String = Nothing
                                        If Status.PollPanelTypeStatus(objPanel.Serial, strData, CLng("32849"), 1, 0, strFullStr) Then
                                            strioLock2 = Utils.LongToBinary(Utils.AscB(CChar(strFullStr)), True, False)
                                            strBits2 = ""
                                            If Len(strioLock2) > 7 Then
                                                strioLock2 = Right(strioLock2, 8)
                                                For c2 As Integer = 8 To 1 Step -1
                                                    strBits2 &= Mid(strioLock2, c2, 1)
                                                Next
                                            End If
                                        Else
                                            strBits2 = ""
                                        End If
                                        strJ16 = strBits & Left(strBits2, 4)
                                    Else
                                        strJ16 = strBits
                                    End If
                                End If
                            End If

                            ' Other types without the DIP switch append the full reversed byte at
                            ' 32849 after a dash, which makes J16 seventeen characters.
                            If objPanel.Type <> 3 AndAlso objPanel.Type <> 10 AndAlso objPanel.Type <> 12 AndAlso objPanel.Type <> 13 AndAlso objPanel.Type <> 14 AndAlso Not boolDIPSwitch AndAlso Status.PollPanelTypeStatus(objPanel.Serial, strData, 32849, 1, 0, strFullStr) Then
                                strioLock = Utils.LongToBinary(Utils.AscB(CChar(Mid(strFullStr, 1, 1))), True, False)
                                strBits = "" 'holder for capturing the diplay.....
                                If Len(strioLock) > 7 Then
                                    strioLock = Right(strioLock, 8)
                                    For c As Integer = 8 To 1 Step -1
                                        strBits &= Mid(strioLock, c, 1)
                                    Next
                                    strJ16 &= "-" & strBits
                                End If
                            End If

                            ' J3 uses the first of two bytes: its 8 characters reversed for types
                            ' 3, 10, 12, 13 and 14, or its last 6 characters for other types.
                            If Status.PollPanelTypeStatus(objPanel.Serial, strData, CLng(jumper3Loc), 2, 0, strFullStr) Then
                                strioLock = Utils.LongToBinary(Utils.AscB(CChar(Mid(strFullStr, 1, 1))), True, False)
                                If Len(strioLock) > 6 Then
                                    If objPanel.Type = 3 OrElse objPanel.Type = 10 OrElse objPanel.Type = 12 OrElse objPanel.Type = 13 OrElse objPanel.Type = 14 Then
                                        strBits = ""
                                        strioLock = Right(strioLock, 8)
                                        For c As Integer = 8 To 1 Step -1
                                            strBits &= Mid(strioLock, c, 1)
                                        Next
                                        strioLock = strBits
                                    Else
                                        strioLock = Right(strioLock, 6)
                                    End If
                                    strJ3 = strioLock
                                End If
                            End If

                            If Status.PollPanelTypeStatus(objPanel.Serial, strData, 1, 7, 0, strFullStr) Then
                                ' Seven bytes are read from address 1. Bytes 1, 2 and 3 give second,
                                ' minute and hour, and bytes 5, 6 and 7 give day, month and
                                ' year. Each BCD byte is read back as its hex digits, so &H31
                                ' gives 31, and the year gets "20" in front. Digits that do not
                                ' form a valid date raise an error into the outer Catch. If the
                                ' poll fails, dtmPanelTime keeps the value it already had.
                                dtmPanelTime = New DateTime(CInt("20" & Utils.ZPad(Utils.DecimalDoubleToHex(Asc(Mid(strFullStr, 7, 1))), 2)), CInt(Utils.DecimalDoubleToHex(Utils.AscB(CChar(Mid(strFullStr, 6, 1))))), CInt(Utils.DecimalDoubleToHex(Utils.AscB(CChar(Mid(strFullStr, 5, 1))))), CInt(Utils.DecimalDoubleToHex(Utils.AscB(CChar(Mid(strFullStr, 3, 1))))), CInt(Utils.DecimalDoubleToHex(Utils.AscB(CChar(Mid(strFullStr, 2, 1))))), CInt(Utils.DecimalDoubleToHex(Utils.AscB(CChar(Mid(strFullStr, 1, 1))))))
                            End If

                            Dim strPCBBoardID As String = Nothing
                            Dim strRevision As String = Nothing
                            Dim strFirmware As String = Nothing

                            ' The same six bytes at &H80F0 are read again, this time for the board
                            ' details.
                            If Status.PollPanelTypeStatus(objPanel.Serial, strData, &H80F0, 6, 0, strFullStr) Then
                                strFullStr = Utils.calcden2hex(Utils.AscB(CChar(Mid(strFullStr, 1, 1)))) & Utils.calcden2hex(Utils.AscB(CChar(Mid(strFullStr, 2, 1)))) & Utils.calcden2hex(Utils.AscB(CChar(Mid(strFullStr, 3, 1)))) & Utils.calcden2hex(Utils.AscB(CChar(Mid(strFullStr, 4, 1)))) & Utils.calcden2hex(Utils.AscB(CChar(Mid(strFullStr, 5, 1)))) & Utils.calcden2hex(Utils.AscB(CChar(Mid(strFullStr, 6, 1))))
                                Dim boolPCBIsSupported As Boolean
                                ' The first hex pair names the board. An unrecognised pair leaves
                                ' board ID, revision and firmware as Nothing and intModelType
                                ' unchanged.
                                Dim strVal = UCase(Left(strFullStr, 2))
                                Select Case strVal
                                    Case "0A"
                                        boolPCBIsSupported = True
                                        strPCBBoardID = "PC109x"
                                    Case "0B"
                                        boolPCBIsSupported = True
                                        strPCBBoardID = "PC115x"
                                    Case "0C"
                                        boolPCBIsSupported = True
                                        strPCBBoardID = "PC120x"
                                    Case "0D"
                                        boolPCBIsSupported = True
                                        strPCBBoardID = "PC125x"
                                    Case "0E"
                                        boolPCBIsSupported = True
                                        strPCBBoardID = "PC130x"
                                    Case "0F"
                                        boolPCBIsSupported = True
                                        strPCBBoardID = "PC135x"
                                    Case Else
                                        boolPCBIsSupported = False
                                End Select

                                If boolPCBIsSupported Then
                                    ' Revision is the second byte's pair. Firmware is the next
                                    ' three pairs, each read as a whole number, so 01 02 03 gives
                                    ' 1.2.3, and the model type is the sixth pair converted from
                                    ' hex.
                                    strRevision = Mid(strFullStr, 3, 2)
                                    Dim strVer As String = UCase(Mid(strFullStr, 5, 6))
                                    strFirmware = CInt(Left(strVer, 2)) & "." & CInt(Mid(strVer, 3, 2)) & "." & CInt(Right(strVer, 2))

                                    Dim strRev2 As String = UCase(Right(strFullStr, 2))

                                    'Convert Hex to DEC
                                    intModelType = Convert.ToInt32(Utils.HexToDecimal(strRev2))
                                End If

                            End If

                            ' The IOCB reader test runs only for panel types below 2. It also
                            ' needs character 8 of J16 to be 0 without the DIP switch, or
                            ' character 1 of J18 to be 1 with it.
                            If objPanel.Type < 2 Then
                                If (Not boolDIPSwitch AndAlso Mid(strJ16, 8, 1) = "0") OrElse (boolDIPSwitch AndAlso Mid(strJ18, 1, 1) = "1") Then

                                    Dim boolReaderF1 As Boolean = False
                                    Dim boolReaderP1 As Boolean = False
                                    Dim boolReaderF2 As Boolean = False
                                    Dim boolReaderP2 As Boolean = False
                                    Dim strWiegand As String = Nothing
                                    Dim strWiegand2 As String = Nothing
                                    Dim strWiegand3 As String = Nothing
                                    Dim strWiegand4 As String = Nothing

                                    strData = Nothing

                                    ' Four comma-separated values are read from 8929 three times,
                                    ' two seconds apart. Each value is padded to three digits and
                                    ' compared with the same value from the previous successful
                                    ' read, and its flag is True when the value changed. The first
                                    ' read compares against Nothing, so a single successful read
                                    ' scores every reader as changed.
                                    For i = 1 To 3
                                        strFullStr = Nothing
                                        If Status.PollPanelTypeStatus(objPanel.Serial, strData, 8929, 4, 0, strFullStr) Then
                                            Utils.ConvertPanelDataToAscValue(strFullStr)
                                            ' p counts the four values. Values 1 to 3 are cut off
                                            ' at each comma, and what remains after the last comma
                                            ' is the fourth.
                                            Dim p As Byte = 1
                                            Do
                                                If InStr(1, strFullStr, ",", CompareMethod.Text) > 0 Then
                                                    Select Case p
                                                        Case 1
                                                            If strWiegand <> Left(strFullStr, InStr(1, strFullStr, ",", CompareMethod.Text) - 1).PadLeft(3, "0") Then
                                                                boolReaderF1 = True
                                                            Else
                                                                boolReaderF1 = False
                                                            End If
                                                            strWiegand = Left(strFullStr, InStr(1, strFullStr, ",", CompareMethod.Text) - 1).PadLeft(3, "0")
                                                        Case 2
                                                            If strWiegand2 <> Left(strFullStr, InStr(1, strFullStr, ",", CompareMethod.Text) - 1).PadLeft(3, "0") Then
                                                                boolReaderF2 = True
                                                            Else
                                                                boolReaderF2 = False
                                                            End If
                                                            strWiegand2 = Left(strFullStr, InStr(1, strFullStr, ",", CompareMethod.Text) - 1).PadLeft(3, "0")
                                                        Case 3
                                                            If strWiegand3 <> Left(strFullStr, InStr(1, strFullStr, ",", CompareMethod.Text) - 1).PadLeft(3, "0") Then
                                                                boolReaderP1 = True
                                                            Else
                                                                boolReaderP1 = False
                                                            End If
                                                            strWiegand3 = Left(strFullStr, InStr(1, strFullStr, ",", CompareMethod.Text) - 1).PadLeft(3, "0")
                                                    End Select
                                                    strFullStr = Mid(strFullStr, InStr(1, strFullStr, ",", CompareMethod.Text) + 1)
                                                Else
                                                    If strWiegand4 <> strFullStr.PadLeft(3, "0") Then
                                                        boolReaderP2 = True
                                                    Else
                                                        boolReaderP2 = False
                                                    End If
                                                    strWiegand4 = strFullStr.PadLeft(3, "0")
                                                End If
                                                p += 1
                                            Loop Until p > 4
                                        End If
                                        ' The two-second pauses fall only between reads, so the
                                        ' test adds about four seconds.
                                        If i < 3 Then Threading.Thread.Sleep(2000)
                                    Next

                                    ' Each changed reader scores P and each unchanged one F, in
                                    ' the order of the four values, giving text such as PFFP.
                                    If boolReaderF1 Then
                                        strIOCBTest += "P"
                                    Else
                                        strIOCBTest += "F"
                                    End If
                                    If boolReaderF2 Then
                                        strIOCBTest += "P"
                                    Else
                                        strIOCBTest += "F"
                                    End If
                                    If boolReaderP1 Then
                                        strIOCBTest += "P"
                                    Else
                                        strIOCBTest += "F"
                                    End If
                                    If boolReaderP2 Then
                                        strIOCBTest += "P"
                                    Else
                                        strIOCBTest += "F"
                                    End If
                                End If
                            End If

                            strFullStr = Nothing
                            strData = Nothing

                            'Panel Master
                            If Status.PollPanelTypeStatus(objPanel.Serial, strData, 403, 1, 0, strFullStr) Then
                                ' A zero byte at 403 marks a master panel. Otherwise the two bytes
                                ' at &H911 form four hex digits, which are matched against the end
                                ' of a non-deleted panel serial number.
                                If Utils.AscB(CChar(strFullStr)) = CDbl("0") Then
                                    strMaster = "Is Master"
                                Else
                                    'Panel slave: find out who the master SN is
                                    strFullStr = Nothing
                                    strData = Nothing
                                    If Status.PollPanelTypeStatus(objPanel.Serial, strData, &H911, 2, 0, strFullStr) Then
                                        Using sqlConnection1 = GetNewConnection()
                                            Using sqlCommand1 = GetNewCommand("SELECT SerialNumber FROM Panel WHERE SerialNumber LIKE @SerialNumber AND Deleted = 0 ", sqlConnection1)
                                                ' The LIKE pattern is % followed by the four hex
                                                ' digits, so any serial ending in them matches, and
                                                ' the first row returned is used; NA is stored when
                                                ' none matches. strMaster stays empty if either read
                                                ' fails.
                                                sqlCommand1.Parameters.Add(CreateParameterWithValue("@SerialNumber", DbDataType.NVarChar, 50, "%" & Hex(Utils.AscB(CChar(Mid(strFullStr, 1, 1)))).PadLeft(2, "0") & Hex(Utils.AscB(CChar(Mid(strFullStr, 2, 1)))).PadLeft(2, "0")))
                                                sqlConnection1.Open()
                                                Using sQL3 = sqlCommand1.ExecuteReader()
                                                    If sQL3.HasRows Then
                                                        sQL3.Read()
                                                        strMaster = sQL3("SerialNumber")
                                                    Else
                                                        strMaster = "NA"
                                                    End If
                                                End Using
                                                sqlConnection1.Close()
                                            End Using
                                        End Using
                                    End If
                                End If
                            End If

                            strFullStr = Nothing
                            strData = Nothing

                            Dim daylightsaving = False
                            ' A byte equal to 1 at address 101 sets the flag that is written to
                            ' the IsHoliday column.
                            If Status.PollPanelTypeStatus(objPanel.Serial, strData, 101, 1, 0, strFullStr) AndAlso Utils.AscB(CChar(strFullStr)) = CDbl("1") Then
                                daylightsaving = True
                            End If

                            ' The settings row is inserted on first use and updated afterwards,
                            ' keyed by Panel_ID.
                            SQL = "IF Not Exists (SELECT Panel_ID FROM PanelJumperSettings WITH (NOLOCK) WHERE Panel_ID = @Panel_ID) " &
                                  "BEGIN INSERT INTO PanelJumperSettings " &
                                  "(Panel_ID, J18, J16, J3, PanelTime, LastUpdate, DIPSwitch, PCBBoardID, PCBBoardRevision, FPGACodeRevision, IOCBTest, Master, ModelType, IsHoliday) " &
                                  "VALUES (@Panel_ID, @J18, @J16, @J3, @PanelTime, GETUTCDATE(), @DIPSwitch, @PCBBoardID, @PCBBoardRevision, @FPGACodeRevision, @IOCBTest, @Master, @ModelType, @IsHoliday) " &
                                  "END " &
                                  "ELSE " &
                                  "BEGIN UPDATE PanelJumperSettings " &
                                  "SET J18 = @J18, " &
                                  "J16 = @J16, " &
                                  "J3 = @J3, " &
                                  "LastUpdate = GETUTCDATE(), " &
                                  "PanelTime = @PanelTime, " &
                                  "DIPSwitch = @DIPSwitch, " &
                                  "PCBBoardID  = @PCBBoardID, " &
                                  "PCBBoardRevision = @PCBBoardRevision, " &
                                  "FPGACodeRevision = @FPGACodeRevision, " &
                                  "IOCBTest = @IOCBTest, " &
                                  "Master = @Master, " &
                                  "ModelType = @ModelType, " &
                                  "IsHoliday = @IsHoliday " &
                                  "WHERE Panel_ID = @Panel_ID " &
                                  "END "

                            Using sqlConnection1 = GetNewConnection()
                                Using sqlCommand1 = GetNewCommand(SQL, sqlConnection1)
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@J18", DbDataType.NVarChar, 10, strJ18))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@J16", DbDataType.NVarChar, 20, strJ16))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@J3", DbDataType.NVarChar, 10, strJ3))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@IOCBTest", DbDataType.NVarChar, 10, If(strIOCBTest IsNot Nothing, strIOCBTest, DBNull.Value)))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@DIPSwitch", DbDataType.Bit, 1, boolDIPSwitch))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@PCBBoardID", DbDataType.NVarChar, 10, strPCBBoardID))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@ModelType", DbDataType.Int, 4, intModelType))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@PCBBoardRevision", DbDataType.NVarChar, 10, strRevision))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@FPGACodeRevision", DbDataType.NVarChar, 10, strFirmware))
                                    ' The panel time goes in as text. If the clock read failed, it
                                    ' is whatever value dtmPanelTime already held.
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@PanelTime", DbDataType.DateTime, 8, Format(dtmPanelTime, "yyyy-MM-dd HH:mm:ss")))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@Master", DbDataType.NVarChar, 10, strMaster))
                                    sqlCommand1.Parameters.Add(CreateParameterWithValue("@IsHoliday", DbDataType.Bit, 1, daylightsaving))

                                    sqlConnection1.Open()
                                    sqlCommand1.ExecuteNonQuery()
                                    sqlConnection1.Close()
                                End Using
                            End Using

                            ' Action 88 counts as success once the upsert completes, whatever the
                            ' individual reads returned.
                            TmpByte = True

                        ' Action 100 stores the four bytes read at &HFFE9 as the panel's firmware
                        ' version, the same area the schedule actions read into strVersion. A read
                        ' of three characters or fewer leaves both the database and TmpByte
                        ' unchanged.
                        Case 100 ' --- Get packet version ---
                            Status.PollEpromStatus(objPanel.Serial, strPackage, &HFFE9, 4, 0, strFullStr)
                            If Len(strFullStr) > 3 Then
                                Using sqlConnection1 = GetNewConnection()
                                    Using sqlCommand1 = GetNewCommand("UPDATE Panel SET FirmwareVersion = @FirmwareVersion WHERE ID = @Panel_ID ", sqlConnection1)
                                        sqlCommand1.Parameters.Add(CreateParameterWithValue("@FirmwareVersion", DbDataType.NVarChar, 50, strFullStr))
                                        sqlCommand1.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, objPanel.ID))
                                        sqlConnection1.Open()
                                        sqlCommand1.ExecuteNonQuery()
                                        sqlConnection1.Close()
                                    End Using
                                End Using
                                TmpByte = True
                            End If

#Region "KONE ESP Call Requests"

                        ' Actions 300 and 301 queue a panel-specific mask with the Connected or
                        ' Disconnected state for subtypes 1 and 2. Other subtypes queue nothing,
                        ' and both actions count as success.
                        Case 300 ' --- KONE Specific         
                            Select Case objPanel.SubType
                                Case 1
                                    objPanel.Parent.AddToKONEMsgQueue(KONE.Specific_Mask(objPanel, State.Connected))
                                Case 2
                                    objPanel.Parent.AddToKONEMsgQueue(KONE.Specific_Mask(objPanel, State.Connected))
                                Case Else

                            End Select
                            TmpByte = True
                        Case 301 ' --- KONE Specific         
                            Select Case objPanel.SubType
                                Case 1
                                    objPanel.Parent.AddToKONEMsgQueue(KONE.Specific_Mask(objPanel, State.Disconnected))
                                Case 2
                                    objPanel.Parent.AddToKONEMsgQueue(KONE.Specific_Mask(objPanel, State.Disconnected))
                                Case Else

                            End Select
                            TmpByte = True
                        ' Actions 302 and 303 queue a site-wide mask: DOP for subtype 1 and COP
                        ' for subtype 2.
                        Case 302 ' --- KONE Specific    
                            Select Case objPanel.SubType
                                Case 1
                                    objPanel.Parent.AddToKONEMsgQueue(KONE.Global_Mask(objPanel.Site_ID, MaskType.DOP, State.Connected))
                                Case 2
                                    objPanel.Parent.AddToKONEMsgQueue(KONE.Global_Mask(objPanel.Site_ID, MaskType.COP, State.Connected))
                                Case Else

                            End Select
                            TmpByte = True
                        Case 303
                            Select Case objPanel.SubType
                                Case 1
                                    objPanel.Parent.AddToKONEMsgQueue(KONE.Global_Mask(objPanel.Site_ID, MaskType.DOP, State.Disconnected))
                                Case 2
                                    objPanel.Parent.AddToKONEMsgQueue(KONE.Global_Mask(objPanel.Site_ID, MaskType.COP, State.Disconnected))
                                Case Else

                            End Select
                        ' Action 310 queues a destination call. For type KF with subtype 1,
                        ' MemoryLocation is a GUID and MemoryAmount the landing. For type KE,
                        ' MemoryLocation is the user ID, MemoryAmount the landing and MemoryBank
                        ' the side. The row succeeds even when neither branch matches.
                        Case 310 ' --- KONE Specific         
                            If objPanel.Type = Types.KF AndAlso objPanel.SubType = 1 Then
                                objPanel.Parent.AddToKONEMsgQueue(KONE.Open_DOP_Destination(New Guid(strMemoryLocation), objPanel, CShort(lngMemoryAmount)))
                            ElseIf objPanel.Type = Types.KE Then
                                Dim tkeRequest As New TKERegisterCallCommand(objPanel)
                                tkeRequest.UserID = strMemoryLocation
                                tkeRequest.DestinationLanding = lngMemoryAmount
                                tkeRequest.DestinationSide = lngMemoryBank
                                objPanel.Parent.AddToTKEMsgQueue(tkeRequest.XSerialize())
                            End If
                            TmpByte = True
#End Region
                        Case 93 ' --- Upload Secondary Door Readers ---
                            ' Only panel type 3 receives this upload, and other types leave
                            ' TmpByte as it was.
                            If objPanel.Type = 3 Then
                                PackagesComm.CreateUploadPackage(objPanel.Serial, strPackage, CLng(strMemoryLocation), lngMemoryBank) ' --- make up the full header and calc the check sum ---
                                TmpByte = PackagesComm.SendPackage(strPackage)   ' --- send the data package ---
                            End If

                    End Select
                    End If
                    ' Status 10 marks the row done. Action 54 is marked done whatever happened,
                    ' because no case in the Select handles it.
                    If TmpByte = True Or lngActionID = 54 Then
                        UpdateServerPackageStatus(PackageID, 10)
                    Else
                        'cancel medium priority so it can be run again?
                        If lngActionID = 49 Or lngActionID = 39 Then
                            ' Failed actions 49 and 39 go back to 1, so the query reads them
                            ' again, unless action 49 has set the retry flag, which sends them to
                            ' 20. Status 20 is not one the query reads.
                            If blnAlarmsPendingUpload = True Then
                                UpdateServerPackageStatus(PackageID, 20)
                            Else
                                UpdateServerPackageStatus(PackageID, 1)
                            End If
                        Else
                            ' Every other failure goes straight to 20.
                            UpdateServerPackageStatus(PackageID, 20)
                        End If
                        ' Each failure is logged against the panel's site with the serial number
                        ' and the action name from GetPackageType.
                        Commands.WriteSystemLog(objPanel.Site_ID.ToString, CInt(SystemTransactionType.Error), "Error Processing Package: " & Environment.NewLine & "Serial Number: " & objPanel.Serial & Environment.NewLine & "Action: " & GetPackageType(lngActionID, strMemoryLocation))
                    End If
                    ' strMemoryLocation is cleared so it cannot carry into the next row, and the
                    ' panel is locked again after every row that reached it.
                    strMemoryLocation = Nothing
                    Commands.LockUnit(objPanel.Serial)
                End If
            Next


        Catch ex As Exception
            ' In debug mode, the full exception text and stack trace are logged first.
            If SharedValues.Debug Then ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            ' objPanel is the panel of the row being handled, so only that panel is relocked. The
            ' remaining rows of the batch are not handled in this call.
            If blnPanelUnlocked Then Commands.LockUnit(objPanel.Serial)

            ' A database error leaves the package status as it is and pauses this thread for 60
            ' seconds before the method returns.
            If TypeOf ex Is SqlException Then
                ErrorManagement.LogError("Cannot connect to database")
                If SharedValues.Debug Then ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                Threading.Thread.Sleep(60000)
            Else
                ' Any other error marks the current package 20 if a row had been reached.
                ' PackageID is still Guid.Empty if the failure came before the first row.
                If Not Guid.Equals(PackageID, Guid.Empty) Then UpdateServerPackageStatus(PackageID, 20)
            End If

        Finally
            ' The package table is disposed on every exit path.
            DBData.Dispose()
        End Try
    End Sub
#End Region

#End Region

End Class
