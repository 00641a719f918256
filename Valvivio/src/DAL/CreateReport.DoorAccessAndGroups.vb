' Builds DataTable and DataSet results for door access, first-use, group access and group status
' reports. Each method first builds parameterised SQL text, then opens its own connection, binds
' the parameters and fills the results. Lists of IDs become numbered parameter names joined into
' an IN clause, so the name array and the source list must stay index-aligned. Three methods
' return Nothing when the connection cannot be opened, while FirstUsage returns an empty table.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Partial Class CreateReport

#Region " DoorAccessSummary "

    ''' <summary>
    ''' Returns one row per reader-and-door pair, with Granted and Denied counts from Alarm rows in
    ''' the date range. A reader linked to two doors gives two rows that carry the same counts.
    ''' </summary>
    Friend Shared Function DoorAccessSummary(ByVal readerIDs As List(Of Guid),
        ByVal startDate As Date, ByVal endDate As Date) As DataTable

        ' The output table is built by hand so that the two count columns can be filled from a
        ' second query for each row. Reader.ID is read from the outer query but is not copied into
        ' it.
        Dim readers As New DataTable("Readers")
        readers.Columns.Add(New DataColumn("Name", GetType(String)))
        readers.Columns.Add(New DataColumn("SiteID", GetType(Guid)))
        readers.Columns.Add(New DataColumn("SiteName", GetType(String)))
        readers.Columns.Add(New DataColumn("PanelName", GetType(String)))
        readers.Columns.Add(New DataColumn("Granted", GetType(Integer)))
        readers.Columns.Add(New DataColumn("Denied", GetType(Integer)))

        ' Each reader gets the parameter name "@Reader_ID" plus its list index, so three readers
        ' give "@Reader_ID0,@Reader_ID1,@Reader_ID2" inside IN ( ).
        Dim names As String() = readerIDs.Select(Function(s As Guid, i As Integer) "@Reader_ID" & i.ToString()).ToArray
        Dim parameters As String = String.Join(",", names)
        Dim sql As String = String.Format("SELECT Reader.ID, Door.Name, [Site].ID AS SiteID, [Site].Name AS SiteName, " &
                                          "Panel.Name AS PanelName FROM Reader " &
                                          "JOIN DoorReaders ON Reader.ID = DoorReaders.Reader_ID " &
                                          "JOIN Door ON DoorReaders.Door_ID = Door.ID " &
                                          "JOIN Panel ON Reader.Panel_ID = Panel.ID " &
                                          "JOIN [Site] ON Panel.Site_ID = [Site].ID " &
                                          "WHERE Reader.ID IN ({0}) ORDER BY Panel.Name, Door.Name", parameters)

        Using scon As DbConnection = Common.GetNewConnection(True)

            If Not OpenConnection(scon) Then
                Return Nothing
            End If

            Using cmd As DbCommand = Common.GetNewCommand(sql, scon, ReportTimeout)

                ' names(i) is bound to readerIDs(i), which relies on both arrays coming from the
                ' same Select with the same order.
                For i As Integer = 0 To names.Length - 1
                    cmd.Parameters.Add(Common.CreateParameterWithValue(names(i), DbDataType.UniqueIdentifier, readerIDs(i)))
                Next

                Using dr As DbDataReader = cmd.ExecuteReader

                    If dr.HasRows Then

                        While dr.Read

                            Dim row As DataRow = readers.NewRow()

                            row.Item("Name") = dr.Item("Name")
                            row.Item("SiteID") = dr.Item("SiteID")
                            row.Item("SiteName") = dr.Item("SiteName")
                            row.Item("PanelName") = dr.Item("PanelName")
                            ' Zero is the default because a reader with no matching Alarm rows
                            ' gets no row back from either half of the count query.
                            row.Item("Granted") = 0
                            row.Item("Denied") = 0

                            'get the count for Granted and Denied
                            Using subcmd As DbCommand = Common.GetNewCommand(ReportTimeout)
                                ' Each half filters on one reader and groups by AccessType_ID, so
                                ' each half gives at most one row. The constant 0 or 1 marks which
                                ' transaction-type list the count came from, and because the
                                ' constants differ UNION keeps both rows.
                                Dim subsql As String = "SELECT COUNT(AccessType_ID) AS AccessCounter, 0 AS AccessType FROM Alarm " &
                                    "WHERE AccessType_ID = @ReaderID AND TransType IN (1, 61, 79, 80) " &
                                    "AND ([DateTime] BETWEEN @StartDate AND @EndDate) GROUP BY AccessType_ID " &
                                    "UNION SELECT COUNT(AccessType_ID) AS AccessCounter, 1 AS AccessType FROM Alarm " &
                                    "WHERE AccessType_ID = @ReaderID AND TransType IN (2, 26, 27, 28, 29, 30, 37, 38, 40, 81, 82, 83, 158) " &
                                    " AND ([DateTime] BETWEEN @StartDate AND @EndDate) GROUP BY AccessType_ID"
                                subcmd.Parameters.Add(CreateParameterWithValue("@ReaderID", DbDataType.UniqueIdentifier, dr.Item("ID")))
                                ' Start and end dates are converted to UTC before binding because
                                ' the Alarm [DateTime] values are compared against the
                                ' UTC-converted bounds.
                                subcmd.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                                subcmd.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                                subcmd.CommandText = subsql
                                subcmd.Connection = scon

                                Using dr2 As DbDataReader = subcmd.ExecuteReader
                                    If dr2.HasRows Then

                                        While dr2.Read

                                            If (dr2.Item("AccessType") IsNot Nothing) Then

                                                ' A 0 row fills Granted and a 1 row fills Denied, so
                                                ' a reader with 4 first-list and 2 second-list
                                                ' alarms ends with Granted 4 and Denied 2.
                                                If (dr2.Item("AccessType") = 0) Then

                                                    row.Item("Granted") = dr2.Item("AccessCounter")

                                                ElseIf (dr2.Item("AccessType") = 1) Then

                                                    row.Item("Denied") = dr2.Item("AccessCounter")

                                                End If
                                            End If

                                        End While
                                    End If
                                End Using
                            End Using

                            ' Rows are added in the outer query's Panel.Name, Door.Name order,
                            ' which fixes the report order.
                            readers.Rows.Add(row)

                        End While

                    End If

                End Using

            End Using

        End Using

        ' An empty reader match gives an empty table with the six columns in place, not Nothing.
        Return readers

    End Function

#End Region

#Region " FirstUsage "

    ''' <summary>
    ''' Returns each credential's earliest granted-type use of one reader per local calendar day,
    ''' with times shifted back from UTC by the offset worked out below.
    ''' </summary>
    Public Shared Function FirstUsage(ByVal readerID As Guid,
                                      ByRef startDate As Date,
                                      ByRef endDate As Date) As DataTable
        Dim dt As New DataTable
        Dim sdate As Date = Utils.ConvertDateToUTCDate(startDate)
        Dim edate As Date = Utils.ConvertDateToUTCDate(endDate)
        ' The offset is local minus UTC in minutes. If conversion moves 08:00 local to 13:00 UTC,
        ' DateDiff gives -300, and DATEADD(MINUTE, -300, ...) turns stored times back into local
        ' ones.
        Dim offset As Integer = CInt(DateDiff(DateInterval.Minute, sdate, startDate))
        ' The offset is formatted into the text as an integer rather than bound. Grouping on
        ' CONVERT(date, ...) of the shifted time splits days at local midnight, and MIN then picks
        ' the first entry for each day.
        Dim sql As String = String.Format("SELECT Credential_ID, Credential_Number, GivenName + ' ' + Surname AS PersonName, " &
                         "MIN(DATEADD(MINUTE, {0}, [DateTime])) AS DateTimeIn FROM Alarm " &
                         "WHERE AccessType_ID = @ReaderID AND TransType IN (1, 61, 79, 80) " &
                         "AND DateTime BETWEEN @StartDate AND @EndDate " &
                         "GROUP BY Credential_ID, Credential_Number, GivenName, Surname, CONVERT(date, DATEADD(MINUTE, {0}, [DateTime])) " &
                         "ORDER BY Surname, GivenName, DateTimeIn", offset)

        Using scon As DbConnection = Common.GetNewConnection(True)
            ' Unlike the other methods, a failed open gives back the empty table, so callers
            ' always get a DataTable here.
            If Not OpenConnection(scon) Then Return dt

            Using cmd As DbCommand = Common.GetNewCommand(sql, scon, ReportTimeout)

                ' The reader ID goes through CreateParameterCheckValue, while the two dates use
                ' CreateParameterWithValue with the UTC values from above.
                cmd.Parameters.Add(CreateParameterCheckValue("@ReaderID", DbDataType.UniqueIdentifier, readerID))
                cmd.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, sdate))
                cmd.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, edate))

                Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                    da.Fill(dt)
                End Using

            End Using
        End Using

        Return dt

    End Function

#End Region

#Region " GroupAccess "

    ''' <summary>
    ''' Always fills "GroupAccess" with one row per person credential in the chosen groups. With
    ''' includeReaders it also adds either "GroupAccessWithReaders" for export or "Readers" plus an
    ''' optional "Schedules" table for display.
    ''' </summary>
    Friend Shared Function GroupAccess(ByVal siteID As Guid,
                                       ByVal groupIDs As List(Of Guid),
                                       ByVal allGroupsSelected As Boolean,
                                       ByVal includeReaders As Boolean,
                                       ByVal includeSchedule As Boolean,
                                       ByVal includePersonType As Boolean,
                                       ByVal includeOptionalField As Boolean,
                                       ByVal optionalFieldID As Guid,
                                       ByVal sortBySurname As Boolean,
                                       ByVal isExport As Boolean,
                                       ByVal printMiddleName As Boolean) As DataSet

        ' Group parameter names are "@ID0", "@ID1" and so on. They appear in the SQL only when
        ' allGroupsSelected is False, because otherwise the site filter is used instead.
        Dim names As String() = groupIDs.Select(Function(s As Guid, i As Integer) "@ID" & i.ToString()).ToArray
        Dim parameters As String = String.Join(",", names)
        Dim sqlD As String = String.Empty

        ' The export query is a flat join of people to readers and floors. It is only built when
        ' both flags are set, which matches the only branch that runs it.
        If isExport And includeReaders Then
            sqlD = "SELECT DISTINCT Person.Surname, Person.GivenName, [Credential].Number, " &
                "[Group].Number AS GroupNumber, [Group].Name AS GroupName, " &
                "Reader.Number AS ReaderNumber, " &
                "(SELECT Door.Name FROM Door " &
                "INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID " &
                "INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " &
                "WHERE Reader.ID = DGAL.Reader_ID) AS ReaderName, " &
                "TimeZone.Name AS TimeZoneName "
            ' Optional columns are appended right after the fixed select list in the same order in
            ' both UNION halves, so the two halves keep equal column counts and positions.
            If includeOptionalField Then
                sqlD += ", (SELECT Value FROM PersonOptionalFields " &
                    "WHERE Person_ID = Person.ID AND OptionalField_ID = @OptionalField_ID) AS OptionalField "
            End If
            If includePersonType Then
                sqlD += ", (SELECT Name FROM PersonType " &
                    "WHERE ID = Person.PersonType_ID) AS PersonType "
            End If
            sqlD += "FROM [Credential] " &
                "JOIN CredentialSiteGroups csg ON csg.Credential_ID = [Credential].ID " &
                "JOIN [Group] ON csg.Group_ID = [Group].ID " &
                "JOIN DoorGroupAccessLevel DGAL ON csg.Group_ID = DGAL.Group_ID " &
                "JOIN Reader ON Reader.ID = DGAL.Reader_ID " &
                "JOIN TimeZone ON TimeZone.ID = DGAL.TimeZone_ID " &
                "JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " &
                "JOIN Person ON Person.ID = PersonCredentials.Person_ID "
            ' Access levels whose time zone equals @TimeZone_ID, bound below to
            ' TimeZone.NATimeZoneID, are left out. Groups, people and credentials must all be
            ' active.
            sqlD += "WHERE [Group].Active = 1 AND Person.IsActive = 1 AND [Credential].IsActive = 1 " &
                "AND DGAL.TimeZone_ID <> @TimeZone_ID "
            If allGroupsSelected Then
                sqlD += "AND csg.Site_ID = @Site_ID "
            Else
                sqlD += String.Format("AND csg.Group_ID IN ({0}) ", parameters)
            End If
            ' The elevator half puts Floor.Number and Floor.Name into the ReaderNumber and
            ' ReaderName columns, so floors appear as readers in the combined result.
            sqlD += "UNION " &
                "SELECT DISTINCT Person.Surname, Person.GivenName, [Credential].Number, " &
                "[Group].Number AS GroupNumber, [Group].Name AS GroupName, " &
                "[Floor].Number AS ReaderNumber, [Floor].Name AS ReaderName, TimeZone.Name AS TimeZoneName "
            If includeOptionalField Then
                sqlD += ",(SELECT Value FROM PersonOptionalFields WHERE Person_ID = Person.ID AND OptionalField_ID = @OptionalField_ID) AS OptionalField "
            End If
            If includePersonType Then
                sqlD += ", (SELECT Name FROM PersonType " &
                            "WHERE ID = Person.PersonType_ID) AS PersonType "
            End If
            sqlD += "FROM [Credential] " &
                " JOIN CredentialSiteGroups csg ON csg.Credential_ID = [Credential].ID " &
                "JOIN [Group] ON csg.Group_ID = [Group].ID " &
                "JOIN ElevatorGroupAccessLevel EGAL ON csg.Group_ID = EGAL.Group_ID " &
                "JOIN [Floor] ON EGAL.Floor_ID = [Floor].ID " &
                "JOIN TimeZone ON TimeZone.ID = EGAL.TimeZone_ID " &
                "JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " &
                "JOIN Person ON Person.ID = PersonCredentials.Person_ID "

            sqlD += "WHERE [Group].Active = 1 AND Person.IsActive = 1 AND [Credential].IsActive = 1 " &
                    "AND EGAL.TimeZone_ID <> @TimeZone_ID "
            If allGroupsSelected Then
                sqlD += "AND csg.Site_ID = @Site_ID "
            Else
                sqlD += String.Format("AND csg.Group_ID IN ({0}) ", parameters)
            End If
            ' This single ORDER BY comes after the second half, so it sorts the whole UNION
            ' result.
            If sortBySurname Then
                sqlD += "ORDER BY GroupNumber, Person.Surname, Person.GivenName"
            Else
                sqlD += "ORDER BY GroupNumber, [Credential].Number"
            End If
        End If

        ' GetPersonName supplies the SQL expression for PersonName, and printMiddleName is passed
        ' to it. Format(...,'#00') pads the group number to two digits, so group 5 named Lobby
        ' becomes "05  Lobby".
        Dim sqlA As String = String.Format("SELECT DISTINCT {0} AS PersonName, Person.Surname, " &
                                           "Person.GivenName, [Credential].Number, " &
                                           "[Group].ID AS Group_ID, " &
                                           "[Group].Number AS GroupNumber, [Group].Name, Format([Group].Number,'#00')+'  '+[Group].Name AS GroupName ", GetPersonName(printMiddleName))

        ' When a column is not requested it is still returned as an empty string, so "GroupAccess"
        ' always has OptionalField and PersonType columns for the report and the translation loop
        ' below.
        If includeOptionalField Then
            sqlA += ", (SELECT Value FROM PersonOptionalFields WHERE Person_ID = Person.ID AND OptionalField_ID = @OptionalField_ID) AS OptionalField "
        Else
            sqlA += ", '' AS OptionalField "
        End If
        If includePersonType Then
            sqlA += ", (SELECT Name FROM PersonType " &
                        "WHERE ID = Person.PersonType_ID) AS PersonType "
        Else
            sqlA += ", '' AS PersonType "
        End If
        sqlA += "FROM [Credential] " &
                "JOIN CredentialSiteGroups csg ON csg.Credential_ID = [Credential].ID " &
                "JOIN [Group] ON csg.Group_ID = [Group].ID " &
                "JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " &
                "JOIN Person ON Person.ID = PersonCredentials.Person_ID" &
                " WHERE [Group].Active = 1 AND Person.IsActive = 1 AND [Credential].IsActive = 1 "

        ' With all groups selected the filter is by site, so groupIDs is ignored in the SQL text.
        If allGroupsSelected Then
            sqlA += "AND csg.Site_ID = @Site_ID "
        Else
            sqlA += String.Format("AND csg.Group_ID IN ({0}) ", parameters)
        End If
        If sortBySurname Then
            sqlA += "ORDER BY GroupNumber, Person.Surname, Person.GivenName"
        Else
            sqlA += "ORDER BY GroupNumber, [Credential].Number"
        End If

        ' The reader list covers every access level of the site, not only the chosen groups, and
        ' each row carries its Group_ID for matching against "GroupAccess". Door and floor names
        ' get the same padded number prefix, and ORDER BY ReaderName sorts them together.
        Dim sqlR As String = "SELECT DGAL.Group_ID, DGAL.TimeZone_ID, TimeZone.Name AS TimeZoneName, Format(Reader.Number,'#00')+'  '+(SELECT Door.Name FROM Door " &
                             "INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID " &
                             "INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " &
                             "WHERE Reader.ID = DGAL.Reader_ID) AS ReaderName " &
                             "FROM DoorGroupAccessLevel DGAL " &
                             "JOIN Reader ON Reader.ID = DGAL.Reader_ID " &
                             "JOIN TimeZone ON TimeZone.ID = DGAL.TimeZone_ID " &
                             "WHERE DGAL.Site_ID = @Site_ID AND DGAL.TimeZone_ID <> @TimeZone_ID " &
                             "UNION " &
                             "SELECT EGAL.Group_ID, EGAL.TimeZone_ID, TimeZone.Name AS TimeZoneName, Format([Floor].Number,'#00') + '  ' + [Floor].Name AS ReaderName " &
                             "FROM ElevatorGroupAccessLevel EGAL JOIN [Floor] ON EGAL.Floor_ID = [Floor].ID JOIN TimeZone ON TimeZone.ID = EGAL.TimeZone_ID " &
                             "WHERE EGAL.Site_ID = @Site_ID AND EGAL.TimeZone_ID <> @TimeZone_ID " &
                             "ORDER BY ReaderName"

        Dim ds As New DataSet

        Using scon As DbConnection = Common.GetNewConnection(True)

            If Not OpenConnection(scon) Then
                Return Nothing
            End If

            ' All group parameters are bound even when the SQL text does not use them.
            Using cmd As DbCommand = Common.GetNewCommand(sqlA, scon)
                For i As Integer = 0 To names.Length - 1
                    cmd.Parameters.Add(Common.CreateParameterWithValue(names(i), DbDataType.UniqueIdentifier, groupIDs(i)))
                Next
                If includeOptionalField Then
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@OptionalField_ID", DbDataType.UniqueIdentifier, optionalFieldID))
                End If
                ' @Site_ID is bound whenever allGroupsSelected is True, which covers every case in
                ' which sqlA references it.
                If includeOptionalField OrElse allGroupsSelected Then
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                End If
                Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                    da.Fill(ds, "GroupAccess")
                End Using
            End Using

            ' Without includeReaders only the "GroupAccess" table is returned, and includeSchedule
            ' has no effect.
            If includeReaders Then

                If isExport Then

                    ' Used for Export
                    Using cmd As DbCommand = Common.GetNewCommand(sqlD, scon)
                        For i As Integer = 0 To names.Length - 1
                            cmd.Parameters.Add(Common.CreateParameterCheckValue(names(i), DbDataType.UniqueIdentifier, groupIDs(i)))
                        Next
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                        ' Both halves of the export query compare against @TimeZone_ID, so it is
                        ' bound unconditionally here.
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))

                        If includeOptionalField Then
                            cmd.Parameters.Add(Common.CreateParameterWithValue("@OptionalField_ID", DbDataType.UniqueIdentifier, optionalFieldID))
                        End If

                        Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                            da.Fill(ds, "GroupAccessWithReaders")
                        End Using
                    End Using
                Else

                    ' Only @Site_ID and @TimeZone_ID occur in sqlR. The group parameters are added
                    ' as well.
                    Using cmd As DbCommand = Common.GetNewCommand(sqlR, scon)
                        For i As Integer = 0 To names.Length - 1
                            cmd.Parameters.Add(Common.CreateParameterCheckValue(names(i), DbDataType.UniqueIdentifier, groupIDs(i)))
                        Next
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))

                        Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                            da.Fill(ds, "Readers")
                        End Using
                    End Using
                    ' Schedules are loaded for every time zone linked to the site through
                    ' SiteTimeZones, and only in the display branch.
                    If includeSchedule Then
                        Using cmd As DbCommand = Common.GetNewCommand("SELECT Schedule.* FROM Schedule INNER JOIN SiteTimeZones ON " &
                                                      "SiteTimeZones.TimeZone_ID = Schedule.TimeZone_ID " &
                                                      "WHERE SiteTimeZones.Site_ID = @Site_ID", scon)
                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                            Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                                da.Fill(ds, "Schedules")
                            End Using
                        End Using
                    End If
                End If
            End If

            ' to resolve personType translate in current culture
            If includePersonType AndAlso Not Threading.Thread.CurrentThread.CurrentUICulture.Name = "en" Then

                ' Only the literal values "Employee" and "Visitor" are swapped for resource text,
                ' and other person types stay as stored. The check compares the culture name with
                ' "en" exactly, so a culture named "en-US" also triggers translation.
                For Each row As DataRow In (From r As DataRow In ds.Tables.Item("GroupAccess")
                                            Where r.Field(Of String)("PersonType") = "Employee" Or
                                                r.Field(Of String)("PersonType") = "Visitor")
                    row.SetField(Of String)("PersonType", Utils.GetResource(CType(row.Item("PersonType"), String)))
                Next

                ' The export table exists only when the export branch ran, so it is checked before
                ' use.
                If ds.Tables.Item("GroupAccessWithReaders") IsNot Nothing Then

                    For Each row As DataRow In (From r As DataRow In ds.Tables.Item("GroupAccessWithReaders")
                                                Where r.Field(Of String)("PersonType") = "Employee" Or
                                                    r.Field(Of String)("PersonType") = "Visitor")
                        row.SetField(Of String)("PersonType", Utils.GetResource(CType(row.Item("PersonType"), String)))
                    Next
                End If

            End If

        End Using

        Return ds

    End Function

#End Region

#Region " GroupStatus "

    ''' <summary>
    ''' Fills three tables, "Sites", "Groups" and, when includeGraph is set, "GroupCount". Every row
    ''' carries SiteID so the tables can be matched per site.
    ''' </summary>
    Friend Shared Function GroupStatus(ByVal siteIDs As List(Of Guid),
                                       ByVal showInactiveGroups As Boolean,
                                       ByVal includeGraph As Boolean) As DataSet

        Dim names As String() = siteIDs.Select(Function(s As Guid, i As Integer) "@ID" & i.ToString()).ToArray
        Dim parameters As String = String.Join(",", names)
        ' The {0} placeholders in these three strings are filled with the parameter list only when
        ' each command is created.
        Dim sqlS As String = "SELECT Name AS SiteName, ID AS SiteID FROM Site WHERE ID IN ({0}) ORDER BY Name"
        Dim sqlG As String = "SELECT Site.ID AS SiteID, [Group].* FROM [Group] " &
                             "JOIN SiteGroups ON [Group].ID = SiteGroups.Group_ID " &
                             "JOIN Site ON SiteGroups.Site_ID = Site.ID WHERE Site.ID IN ({0}) "
        ' Without this filter, "Groups" includes inactive groups too. The count query below
        ' filters on active groups either way.
        If Not showInactiveGroups Then
            sqlG += "AND [Group].Active = 1 "
        End If
        sqlG += "ORDER BY [Group].Number"

        ' Only active groups are counted, and InactiveNo is 511 minus that count, so a site with
        ' 12 active groups gives 12 and 499. A site with no active groups gets no GroupCount row.
        Dim sqlGC As String = "SELECT Count([Group].Active) AS ActiveNo, 511 - Count([Group].Active) AS InactiveNo, Site.ID AS SiteID FROM [Group] " &
                              "JOIN SiteGroups ON [Group].ID = SiteGroups.Group_ID " &
                              "JOIN Site ON SiteGroups.Site_ID = Site.ID WHERE Site.ID IN ({0}) " &
                              "AND [Group].Active = 1 " &
                              "GROUP BY Site.ID"

        Dim ds As New DataSet

        Using scon As DbConnection = Common.GetNewConnection(True)

            If Not OpenConnection(scon) Then
                Return Nothing
            End If

            'Get the names of the sites
            Using cmd As DbCommand = Common.GetNewCommand(String.Format(sqlS, parameters), scon)
                ' The same site parameter names are rebuilt on each new command, because a
                ' parameter is added to one command's collection at a time.
                For i As Integer = 0 To names.Length - 1
                    cmd.Parameters.Add(Common.CreateParameterCheckValue(names(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                Next
                Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                    da.Fill(ds, "Sites")
                End Using
            End Using

            'Get the groups, number, name for the specified sites
            Using cmd As DbCommand = Common.GetNewCommand(String.Format(sqlG, parameters), scon)
                For i As Integer = 0 To names.Length - 1
                    cmd.Parameters.Add(Common.CreateParameterCheckValue(names(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                Next
                Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                    da.Fill(ds, "Groups")
                End Using
            End Using

            'If a chart is to be included in the report, get the active and inactive group counts for the specified sites
            If includeGraph Then
                Using cmd As DbCommand = Common.GetNewCommand(String.Format(sqlGC, parameters), scon)
                    For i As Integer = 0 To names.Length - 1
                        cmd.Parameters.Add(Common.CreateParameterCheckValue(names(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next
                    Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(ds, "GroupCount")
                    End Using
                End Using
            End If


        End Using

        ' When the connection cannot be opened the method returns Nothing instead of this DataSet.
        Return ds

    End Function

#End Region

End Class
End Namespace
