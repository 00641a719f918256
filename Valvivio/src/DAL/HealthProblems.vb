' Four shared functions each run one read-only count query and return a single integer for a
' health summary. Each first checks DbExtensions.DatabaseState.CanConnect, then opens a connection
' and builds the command through Common, reads the first column of the first row, and disposes the
' reader, command and connection through nested Using blocks. Three of the queries bind the
' principal's ID and session ID, so they count only sites recorded for that principal in that
' session. All of them return a sentinel instead of a count when the connection or the read fails.
Namespace DAL

    Friend Class HealthProblems

        ''' <summary>
        ''' Gets the number of alarms for the principal
        ''' </summary>
        Public Shared Function GetHealthProblemTransactions(principal As Global.Valvivio.ValvivioPrincipal) As Integer
            ' A return of -1 lets callers tell "could not query" apart from a genuine count of
            ' zero.
            If Not DbExtensions.DatabaseState.CanConnect Then Return -1
            ' The inner TOP(1000) caps how many alarms are counted, so 1500 matching alarms with
            ' status N or H report as 1000. NOLOCK allows reads of uncommitted rows, so the count
            ' can be approximate.
            Dim query = "SELECT Count(ID) FROM (SELECT TOP(1000) ID FROM Alarm WITH (NOLOCK) " +
                "INNER JOIN ValvivioPrincipalWorkingSites WITH (NOLOCK) ON Alarm.Site_ID = ValvivioPrincipalWorkingSites.Site_ID " +
                "WHERE [Status] IN ('N', 'H') AND ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID " +
                "AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) Alarm"
            Using cnSolus = Common.GetNewConnection()
                If Not Common.OpenConnection(cnSolus) Then Return -1

                Using cmdHealthProblems = Common.GetNewCommand(query, cnSolus)
                    ' Both IDs are bound as 16-byte unique identifiers, and the join keeps only
                    ' alarms on sites listed for this principal and session.
                    cmdHealthProblems.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", Enums.DbDataType.UniqueIdentifier, 16, principal.ID))
                    cmdHealthProblems.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, principal.SessionID))

                    ' A COUNT with no GROUP BY returns one row, so Read normally succeeds and the
                    ' -1 below is a fallback.
                    Using result = cmdHealthProblems.ExecuteReader
                        If result.Read() Then
                            Return CInt(result.GetValue(0))
                        End If
                    End Using

                End Using
            End Using

            Return -1
        End Function

        ''' <summary>
        ''' Counts panels whose DeviceStatus row has Status 2, limited to the principal's working
        ''' sites for the current session, with the same -1 sentinels as the alarm count.
        ''' </summary>
        Public Shared Function GetInactivePanels(principal As Global.Valvivio.ValvivioPrincipal) As Integer
            If Not DbExtensions.DatabaseState.CanConnect Then Return -1
            ' Unlike the alarm query there is no TOP cap, so the count is per joined row across
            ' Panel, DeviceStatus and the working-sites table.
            Const query = "SELECT Count(ID) FROM Panel WITH (NOLOCK) " +
                          "INNER JOIN DeviceStatus WITH (NOLOCK) ON Panel.ID = DeviceStatus.Device_ID " +
                          "INNER JOIN ValvivioPrincipalWorkingSites WITH (NOLOCK) ON ValvivioPrincipalWorkingSites.Site_ID = Panel.Site_ID " +
                          "WHERE DeviceStatus.[Status] = 2 AND ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID " +
                          "AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID"
            Using cnSolus = Common.GetNewConnection()
                If Not Common.OpenConnection(cnSolus) Then Return -1

                Using cmdHealthProblems = Common.GetNewCommand(query, cnSolus)
                    cmdHealthProblems.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", Enums.DbDataType.UniqueIdentifier, 16, principal.ID))
                    cmdHealthProblems.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, principal.SessionID))

                    Using result = cmdHealthProblems.ExecuteReader
                        If result.Read() Then
                            Return CInt(result.GetValue(0))
                        End If
                    End Using

                End Using
            End Using

            Return -1
        End Function

        ''' <summary>
        ''' Returns 0 rather than -1 when the database is unreachable, so a failure here looks the
        ''' same as an empty result.
        ''' </summary>
        Public Shared Function GetPanelConnectionCounts(principal As Global.Valvivio.ValvivioPrincipal) As Integer
            If Not DbExtensions.DatabaseState.CanConnect Then Return 0
            ' The query counts non-deleted panels whose Type is not 3, grouped by the comms
            ' location, type, IP address and port. It takes the largest group, for example 3 when
            ' three panels share one endpoint and two share another. No principal filter is
            ' applied, and with no panels there are no groups, so Read fails and the function
            ' returns 0.
            Const query = "SELECT TOP 1 COUNT(ID) AS Highest FROM Panel WHERE Deleted = 0 AND Type <> 3 GROUP BY CommsLocation, CommsType, CommsIPAddress, CommsPort ORDER BY Count(ID) DESC"
            Using cnSolus = Common.GetNewConnection()
                If Not Common.OpenConnection(cnSolus) Then Return 0

                Using cmdHealthProblems = Common.GetNewCommand(query, cnSolus)

                    Using result = cmdHealthProblems.ExecuteReader
                        If result.Read() Then
                            Return CInt(result.GetValue(0))
                        End If
                    End Using

                End Using
            End Using

            Return 0
        End Function

        ''' <summary>
        ''' Counts non-deleted wireless EPlex doors that have a gateway and a BatteryStatus of 2 or
        ''' more. The site is reached through each door's DoorGroup.
        ''' </summary>
        Public Shared Function GetLowBatteryLockCount(principal As Global.Valvivio.ValvivioPrincipal) As Integer
            If Not DbExtensions.DatabaseState.CanConnect Then Return -1
            Const query = "SELECT COUNT(EPlexDoor.ID) FROM EPlexDoor WITH(NOLOCK) " &
                          "INNER JOIN DeviceStatus WITH(NOLOCK) ON DeviceStatus.Device_ID = EPlexDoor.ID " &
                          "INNER JOIN DoorGroup WITH(NOLOCK) ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " &
                          "INNER JOIN ValvivioPrincipalWorkingSites WITH(NOLOCK) ON ValvivioPrincipalWorkingSites.Site_ID = DoorGroup.Site_ID " &
                          "WHERE EPlexDoor.Deleted = 0 And EPlexDoor.IsWireless = 1 And DeviceStatus.BatteryStatus >= 2 And Gateway_ID IS NOT NULL AND " &
                          "ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID"
            Using cnSolus = Common.GetNewConnection()
                If Not Common.OpenConnection(cnSolus) Then Return -1

                Using cmdCount = Common.GetNewCommand(query, cnSolus)
                    cmdCount.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", Enums.DbDataType.UniqueIdentifier, 16, principal.ID))
                    cmdCount.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, principal.SessionID))

                    Using result = cmdCount.ExecuteReader
                        If result.Read Then
                            ' The COUNT result is converted with CInt, matching the other three
                            ' functions.
                            Return CInt(result.GetValue(0))
                        End If
                    End Using
                End Using
            End Using

            ' Reached only if the count row cannot be read.
            Return -1
        End Function

    End Class

End Namespace
