' Builds and runs SQL report queries and returns each result as a DataTable, or Nothing when the
' connection cannot be opened. Each report assembles its SQL text, opens a connection through
' Common, binds parameters and fills a table through a data adapter given ReportTimeout.
' CommunicationBus filters its rows afterwards by the current thread principal's enrolled sites.
' The two credential reports take site IDs as parameters, and both narrow their rows to visitors
' when the principal has the ViewVisitorsOnly role. GetPersonName supplies the SQL name expression
' that both credential reports share.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Partial Friend Class CreateReport
    ''' <summary>
    ''' Passed as the timeout to every data adapter built in this class.
    ''' </summary>
    Private Const ReportTimeout As Integer = 600

    ''' <summary>
    ''' Returns SQL text, not a value, so callers must have Person in their FROM clause. IIF covers
    ''' a NULL middle name, because in SQL Server + with a NULL operand gives NULL by default; "Ann"
    ''' + NULL + "Lee" would otherwise print nothing.
    ''' </summary>
    Private Shared Function GetPersonName(ByVal printMiddleName As Boolean) As String
        If printMiddleName Then
            Return "IIF(Person.MiddleName IS NULL, Person.GivenName  + ' ' + Person.Surname, Person.GivenName + ' ' + Person.MiddleName + ' ' + Person.Surname)"
        End If
        Return "Person.GivenName + ' ' + Person.Surname"
    End Function

    ''' <summary>
    ''' Finds the single most common comms setup (location, type, IP, port) among non-deleted panels
    ''' whose Type is not 3, then lists every panel sharing it with its site and server. panelsNo
    ''' reports the full panel count. notAllSitesAssigned reports whether the principal's sites
    ''' cover only part of that list.
    ''' </summary>
    Friend Shared Function CommunicationBus(ByRef notAllSitesAssigned As Boolean, ByRef panelsNo As Integer) As DataTable
        notAllSitesAssigned = False
        panelsNo = 0
        Dim mostUsedComms As New DataTable()
        ' TOP 1 with ORDER BY COUNT DESC keeps one group, so @Comms holds at most one row, and
        ' ties are broken by the server. The final WHERE compares IP addresses with an explicit IS
        ' NULL branch, because NULL = NULL is not true in SQL.
        Dim sql As String = "DECLARE @Comms TABLE " &
                            "( " &
                            "	CommsNo			int				 NOT NULL, " &
                            "	CommsLocation	uniqueidentifier NOT NULL, " &
                            "	CommsType		int				 NOT NULL, " &
                            "	CommsIPAddress	nvarchar(50)	 NULL, " &
                            "	CommsPort		int				 NOT NULL" &
                            "); " &
                            "INSERT INTO @Comms (CommsNo, CommsLocation, CommsType, CommsIPAddress, CommsPort) " &
                            "	SELECT TOP 1 COUNT(ID), CommsLocation, CommsType, CommsIPAddress, CommsPort " &
                            "	FROM Panel WHERE Deleted = 0 AND Type <> 3 " &
                            "	GROUP BY CommsLocation, CommsType, CommsIPAddress, CommsPort " &
                            "	ORDER BY COUNT(ID) DESC; " &
                            "SELECT Panel.ID, Panel.Name AS PanelName, Panel.[Type], Panel.SerialNumber, " &
                            "[Site].ID AS SiteID, [Site].Name AS SiteName, " &
                            "CommunicationServers.Name AS ServerName, " &
                            "c.CommsType, c.CommsIPAddress, c.CommsPort " &
                            "FROM @Comms c " &
                            "JOIN Panel ON c.CommsLocation = Panel.CommsLocation " &
                            "JOIN CommunicationServers ON c.CommsLocation = CommunicationServers.ID " &
                            "JOIN [Site] ON Panel.Site_ID = [Site].ID " &
                            "WHERE Panel.CommsType = c.CommsType AND (Panel.CommsIPAddress = c.CommsIPAddress OR (Panel.CommsIPAddress IS NULL AND c.CommsIPAddress IS NULL)) AND Panel.CommsPort = c.CommsPort " &
                            "ORDER BY [Site].Name, Panel.Name"
        ' A failed open returns Nothing, and both out parameters keep their reset values.
        Using connection As DbConnection = Common.GetNewConnection
            If Not Common.OpenConnection(connection) Then Return Nothing

            Using command As DbCommand = Common.GetNewCommand(sql, connection)
                Using dataAdapter As DbDataAdapter = Common.GetNewDataAdapter(command, ReportTimeout)
                    dataAdapter.Fill(mostUsedComms)
                End Using
            End Using
        End Using

        ' With no matching panels the empty table returns before the key is set, with panelsNo 0
        ' and the flag False.
        If mostUsedComms.Rows.Count = 0 Then Return mostUsedComms

        'Show panels of all/current site
        mostUsedComms.PrimaryKey = {mostUsedComms.Columns(0)}
        ' Counted before site filtering, so it covers panels on all sites.
        panelsNo = mostUsedComms.Rows.Count

        ' Clone copies the schema, including the ID primary key, but no rows.
        Dim currentComms As DataTable = mostUsedComms.Clone()
        ' The thread principal must be a ValvivioPrincipal, or TryCast yields Nothing and the loop
        ' throws.
        For Each enrolledSite As Global.Valvivio.Site In TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).EnrolledSites
            ' DataTable.Select compares SiteID with the Guid's string form, e.g. "SiteID =
            ' '1b4e28ba-2fa1-11d2-883f-0016d3cca427'".
            For Each row As DataRow In mostUsedComms.Select("SiteID = '" + enrolledSite.ID.ToString + "'")
                currentComms.ImportRow(row)
            Next
        Next

        ' If the user's sites hold none of these panels, the empty filtered list is returned and
        ' notAllSitesAssigned is set to True.
        If currentComms.Rows.Count = 0 Then notAllSitesAssigned = True : Return currentComms
        ' With 10 panels of which the user's sites hold 7, this returns the 7 filtered rows, sets
        ' the flag True and leaves panelsNo at 10.
        If mostUsedComms.Rows.Count <> currentComms.Rows.Count Then
            notAllSitesAssigned = True

            Return currentComms
        Else
            Return mostUsedComms
        End If
    End Function

    ''' <summary>
    ''' Lists temporary credential settings on the given sites. A reportPeriod of 0 selects settings
    ''' whose ValidTo is at or before the start of today. A positive value selects those starting or
    ''' ending within the next N days. A negative value selects those that ended within the past N
    ''' days.
    ''' </summary>
    Friend Shared Function CredentialActiveOrExpired(ByVal siteIDs As List(Of Guid), ByVal reportPeriod As Integer,
                                                     ByVal printMiddleName As Boolean) As DataTable
        ' Yields @ID0, @ID1, … in siteIDs order, so the binding loop can pair names with IDs by
        ' index. An empty list leaves nothing between the IN parentheses.
        Dim argumentNames As String() = siteIDs.Select(Function(s, i) "@ID" + i.ToString()).ToArray()
        Dim argumentNamesString As String = String.Join(",", argumentNames)
        ' Today's midnight is passed to Utils.ConvertDateToUTCDate, and the query compares against
        ' the returned value.
        Dim startDate As Date = Utils.ConvertDateToUTCDate(
            New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0))
        ' For reportPeriod -7 this is 23:59:59 seven days ago, which is why the negative case
        ' below uses BETWEEN @EndDate AND @StartDate.
        Dim endDate As Date = Utils.ConvertDateToUTCDate(DateAdd(DateInterval.Day, reportPeriod,
            New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)))
        Dim sql As String
        Dim secondJoin As String = String.Empty
        Dim whereClause As String = String.Empty

        ' TryCast yields Nothing if the principal is not a ValvivioPrincipal, and IsInRole then
        ' throws.
        If TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).IsInRole("ViewVisitorsOnly") Then
            secondJoin = "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID"
            whereClause = "AND PersonType.IsVisitor = 1"
        End If

        ' This first Format fills {0} to {2}. The "{0}" appended next must come after it, so that
        ' it survives until the parameter names are substituted when the command is built.
        sql = String.Format("SELECT {0} AS PersonName, [Site].Name AS SiteName, " &
                            "Person.IsActive AS PersonActive, " &
                            "[Credential].Number, [Credential].IsActive AS CredentialActive, CredentialSettingsBySite.* " &
                            "FROM CredentialSettingsBySite " &
                            "INNER JOIN [Credential] ON [Credential].ID = CredentialSettingsBySite.Credential_ID " &
                            "INNER JOIN [Site] ON [Site].ID = CredentialSettingsBySite.Site_ID  " &
                            "INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " &
                            "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID {1} " &
                            "WHERE [Credential].Deleted = 0 AND CredentialSettingsBySite.IsTemporary = 1 {2} ",
                            GetPersonName(printMiddleName), secondJoin, whereClause)
        sql &= "AND CredentialSettingsBySite.Site_ID IN ({0}) "
        ' Each sign of reportPeriod adds exactly one date filter, so every call gets one.
        Select Case reportPeriod
            Case 0
                sql &= "AND CredentialSettingsBySite.ValidTo <= @StartDate "
            Case Is > 0
                sql &= "AND ((CredentialSettingsBySite.ValidFrom >= @StartDate AND CredentialSettingsBySite.ValidFrom <= @EndDate) OR " &
                        "(CredentialSettingsBySite.ValidTo >= @StartDate AND CredentialSettingsBySite.ValidTo <= @EndDate)) "
            Case Is < 0
                sql &= "AND CredentialSettingsBySite.ValidTo BETWEEN @EndDate AND @StartDate "
        End Select
        sql &= "ORDER BY [Site].Name, [Credential].Number"

        Dim credentials As New DataTable
        Using connection As DbConnection = Common.GetNewConnection
            If Not Common.OpenConnection(connection) Then Return Nothing

            ' The second Format puts the @ID list into the IN clause, and the loop binds one
            ' uniqueidentifier per name.
            Using command As DbCommand = Common.GetNewCommand(String.Format(sql, argumentNamesString), connection)
                For i As Integer = 0 To argumentNames.Length - 1
                    command.Parameters.Add(
                        Common.CreateParameterWithValue(argumentNames(i), DbDataType.UniqueIdentifier,
                                                        siteIDs(i)))
                Next

                command.Parameters.Add(
                    Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, startDate))
                command.Parameters.Add(
                    Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, endDate))

                Using dataAdapter As DbDataAdapter = Common.GetNewDataAdapter(command, ReportTimeout)
                    dataAdapter.Fill(credentials)
                End Using
            End Using
        End Using

        Return credentials
    End Function

    ''' <summary>
    ''' Lists credentials on the given sites that have no Alarm row dated at or after the start of
    ''' today minus reportPeriod days. Pictures are optional. Outer joins keep credentials that have
    ''' no person, whose person columns come back NULL.
    ''' </summary>
    Friend Shared Function CredentialUnusedSince(ByVal siteIDs As List(Of Guid), ByVal reportPeriod As Integer,
                                                 ByVal includePictures As Boolean,
                                                 ByVal printMiddleName As Boolean) As DataTable


        Dim argumentNames As String() = siteIDs.Select(Function(s, i) "@ID" + i.ToString()).ToArray()
        Dim argumentNamesString As String = String.Join(",", argumentNames)
        Dim includePicturesSql As String = String.Empty
        ' Adds a column with the person's default image, taken from ImageLookup where [Default] =
        ' 1 for that person.
        If includePictures Then includePicturesSql = ", " &
            "(SELECT Contents FROM ValvivioImage INNER JOIN ImageLookup ON ImageLookup.ValvivioImage_ID = ValvivioImage.ID WHERE ImageLookup.[Default] = 1 AND ImageLookup.ObjectID = Person.ID) AS Contents"
        ' For reportPeriod 30 the cutoff is midnight 30 days before today.
        Dim startDate As Date = Utils.ConvertDateToUTCDate(DateAdd(DateInterval.Day, -reportPeriod,
            New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)))
        Dim secondJoin As String = String.Empty
        Dim whereClause As String = String.Empty

        If TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).IsInRole("ViewVisitorsOnly") Then
            secondJoin = "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID"
            whereClause = "AND PersonType.IsVisitor = 1"
        End If

        ' DISTINCT collapses the duplicate rows that appear when a credential has settings on
        ' several of the requested sites.
        Dim sql As String = String.Format("SELECT DISTINCT [Credential].Number, [Credential].IsActive AS CredentialActive, Person.Surname, Person.GivenName, " &
                                          "Person.MiddleName, Person.IsActive AS PersonActive, {0} AS PersonName {1} " &
                                          "FROM [Credential] " &
                                          "LEFT OUTER JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " &
                                          "LEFT OUTER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                                          "JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = [Credential].ID {2} " &
                                          "WHERE [Credential].Deleted = 0 {3} ",
                                          GetPersonName(printMiddleName), includePicturesSql, secondJoin, whereClause)
        ' The subquery drops NULL Credential_IDs, because a single NULL in a NOT IN list makes the
        ' test unknown for every row, which would return nothing.
        sql &= "AND CredentialSettingsBySite.Site_ID IN ({0}) " &
               "AND [Credential].ID NOT IN (SELECT DISTINCT Alarm.Credential_ID FROM Alarm " &
               "                            WHERE Alarm.[DateTime] >= @StartDate AND Alarm.Credential_ID IS NOT NULL) " &
               "ORDER BY Person.Surname, Person.GivenName, [Credential].Number"

        Dim credentials As New DataTable
        Using connection As DbConnection = Common.GetNewConnection
            If Not Common.OpenConnection(connection) Then Return Nothing

            ' As in CredentialActiveOrExpired, the site parameter names replace the "{0}" left in
            ' the SQL text.
            Using command As DbCommand = Common.GetNewCommand(String.Format(sql, argumentNamesString), connection)
                For i As Integer = 0 To argumentNames.Length - 1
                    command.Parameters.Add(
                        Common.CreateParameterCheckValue(argumentNames(i), DbDataType.UniqueIdentifier,
                                                         siteIDs(i)))
                Next

                command.Parameters.Add(
                    Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, startDate))

                Using dataAdapter As DbDataAdapter = Common.GetNewDataAdapter(command, ReportTimeout)
                    dataAdapter.Fill(credentials)
                End Using
            End Using
        End Using

        ' Holds one row per distinct credential and person combination, ordered by surname, given
        ' name, then number.
        Return credentials
    End Function

End Class
End Namespace
