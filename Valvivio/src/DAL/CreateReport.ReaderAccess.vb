' Builds the Reader Access report data for one site as a DataSet, in one of two layouts. The SQL
' text is first assembled from optional fragments: reader filter, time-zone exclusion, person type
' column and join, and middle name. Each query variant reuses those fragments, so the filters stay
' consistent across queries. One connection is then opened, and either a flat export query fills
' the CYVORIALs table, or the designer query fills CYVORIALs and optional Schedules and People
' tables are appended. Reader IDs reach the SQL only as generated parameter names, whose Guid
' values are bound on each command in the same index order.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    Partial Friend Class CreateReport

#Region "Constants"

#End Region

#Region "Reports"

#Region "Reader Access (RACC)"

        ''' <summary>
        ''' Returns Nothing when the connection cannot be opened, so callers must check for it.
        ''' Otherwise the tables in the DataSet depend on isExport, includePeople and
        ''' includeSchedules. sortBySurname only affects the People table of the designer layout,
        ''' and includePersonType only the queries that read personTypeSQL.
        ''' </summary>
        Friend Shared Function ReaderAccess(siteID As Guid, siteName As String, readerIDs As List(Of Guid), allReadersSelected As Boolean, includeSchedules As Boolean, includeActiveGroups As Boolean, includePeople As Boolean, includePersonType As Boolean, sortBySurname As Boolean, isExport As Boolean, printMiddleName As Boolean) As DataSet

            ' Only placeholder names are generated here. The Guid values are bound later by index,
            ' so readers(i) always pairs with readerIDs(i), and three IDs give @ID0, @ID1 and
            ' @ID2.
            Dim readers As String() = readerIDs.Select(Function(s, i) "@ID" & i.ToString()).ToArray()
            ' For the three-ID example the IN list becomes "@ID0,@ID1,@ID2".
            Dim readerstr As String = String.Join(",", readers)

            ' The comparison is against the exact name "en", so a specific culture such as "en-US"
            ' counts as non-English. In that case the resource strings are used instead of the
            ' literal "In" and "Out".
            Dim isEnglishUiCulture As Boolean = True
            If System.Threading.Thread.CurrentThread.CurrentUICulture.Name <> "en" Then
                isEnglishUiCulture = False
            End If

            Dim excludeInactiveGroupsSQL As String = String.Empty
            ' The clause works on time zones, not on group state: when includeActiveGroups is
            ' False, rows whose TimeZone_ID equals TimeZone.NATimeZoneID (bound as @TimeZone_ID)
            ' are dropped.
            If includeActiveGroups = False Then
                excludeInactiveGroupsSQL = "AND DoorGroupAccessLevel.TimeZone_ID <> @TimeZone_ID "
            End If

            Dim readerSQL As String = String.Empty
            If allReadersSelected = False Then
                readerSQL = String.Format("AND Reader_ID IN ({0})", readerstr)
            End If

            'No filtering for Person Type by default
            Dim personTypeSQL As String = ", '' "
            Dim personTypeJoinSQL As String = String.Empty
            ' The fragment starts with a comma because it is spliced directly after another column
            ' in the SELECT lists. With includePersonType False, the default ", '' " still adds an
            ' empty column, so the designer People table always has a PersonsType column.
            If includePersonType = True Then
                ' In the non-English case the two built-in types are matched by ID and replaced
                ' with the @employee and @visitor strings, while any other type keeps its stored
                ' name. Every command that uses this fragment must bind those parameters.
                If isEnglishUiCulture Then
                    personTypeSQL = ", PersonType.Name "
                Else
                    'Translate type name
                    personTypeSQL = ", (CASE WHEN PersonType_ID = @EmployeeID THEN @employee " &
                        "        WHEN PersonType_ID = @VisitorID THEN @visitor " &
                        "        ELSE PersonType.Name END) "
                End If

                ' The join is added only together with the column, since PersonType is not joined
                ' otherwise. It is spliced in before WHERE in both people queries.
                personTypeJoinSQL = "JOIN PersonType ON Person.PersonType_ID = PersonType.ID "
            End If

            ' Designer query: it returns raw Group_ID, TimeZone_ID and Direction so the report
            ' designer can lay out the grid. The reader label is the reader number padded to at
            ' least two digits, followed by the door name from a correlated subquery; reader 7 on
            ' door "Lobby" gives "07  Lobby". Only active groups at the site are included.
            Dim sql As String = String.Format("SELECT DoorGroupAccessLevel.Group_ID, DoorGroupAccessLevel.TimeZone_ID, Reader.Direction, @SiteName AS SiteName, Panel.Name AS Panel, [Group].Name AS GroupName, TimeZone.Name AS TimeZone, Format(Reader.Number,'#00') + '  ' + (SELECT Door.Name " &
                "FROM Door " &
                "   JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID " &
                "   JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " &
                "WHERE Reader.ID = DoorGroupAccessLevel.Reader_ID) AS Reader " &
                "FROM DoorGroupAccessLevel " &
                "JOIN Reader ON DoorGroupAccessLevel.Reader_ID = Reader.ID " &
                "JOIN Panel ON Reader.Panel_ID = Panel.ID " &
                "JOIN [Group] on DoorGroupAccessLevel.Group_ID = [Group].ID " &
                "JOIN TimeZone ON DoorGroupAccessLevel.TimeZone_ID = TimeZone.ID " &
                "WHERE DoorGroupAccessLevel.Site_ID = @Site_ID AND [Group].Active = 1 {0} {1} " &
                "ORDER BY Panel.Name, Reader.Number, [Group].Name", excludeInactiveGroupsSQL, readerSQL)

            ' Export query: the same joins and filters as the designer query, but flattened and
            ' without the ID columns. The direction is folded into the reader label, giving "07
            ' Lobby  (In)", using @in for Direction 0 and @out otherwise.
            Dim sqlExport As String = String.Format("SELECT @SiteName AS SiteName, Panel.Name AS Panel, Format(Reader.Number,'#00') + '  ' + (SELECT Door.Name " &
                "FROM Door " &
                "   JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID " &
                "   JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " &
                "WHERE Reader.ID = DoorGroupAccessLevel.Reader_ID) " &
                "   + '  (' + (CASE WHEN Reader.Direction = 0 THEN @in ELSE @out END) + ')' AS Reader, [Group].Name AS GroupName, TimeZone.Name AS TimeZone " &
                "FROM DoorGroupAccessLevel " &
                "JOIN Reader ON DoorGroupAccessLevel.Reader_ID = Reader.ID " &
                "JOIN Panel ON Reader.Panel_ID = Panel.ID " &
                "JOIN [Group] on DoorGroupAccessLevel.Group_ID = [Group].ID " &
                "JOIN TimeZone ON DoorGroupAccessLevel.TimeZone_ID = TimeZone.ID " &
                "WHERE DoorGroupAccessLevel.Site_ID = @Site_ID AND [Group].Active = 1 {0} {1} " &
                "ORDER BY Panel.Name, Reader.Number, [Group].Name", excludeInactiveGroupsSQL, readerSQL)

            ' With printMiddleName the list becomes Surname, GivenName, MiddleName, and it fills
            ' placeholder {0} of the export people query.
            Dim personNameFields As String = "Person.Surname, Person.GivenName "
            If printMiddleName Then
                personNameFields &= ", Person.MiddleName "
            End If

            ' Export-with-people query: one row per reader, group, credential and person. Rows are
            ' reached through CredentialSiteGroups matched on both site and group, then the
            ' credential and its person. Group labels are padded to three digits, so group 5
            ' "Staff" gives "005  Staff". Deleted or inactive persons and credentials are
            ' excluded, and the time-zone and reader filters are spliced in as {3} and {4}.
            Dim sqlPeople As String = String.Format("SELECT @SiteName AS SiteName, Panel.Name AS Panel, Format(Reader.Number,'#00') + '  ' + (SELECT Door.Name " &
                "FROM Door " &
                "   JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID " &
                "   JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " &
                "WHERE Reader.ID = DoorGroupAccessLevel.Reader_ID) " &
                "   + '  (' + (CASE WHEN Reader.Direction = 0 THEN @in ELSE @out END) + ')' AS Reader, Format([Group].Number,'000') + '  ' + [Group].Name AS GroupName, TimeZone.Name AS TimeZone, {0}, [Credential].Number {1} " &
                "FROM DoorGroupAccessLevel " &
                "JOIN Reader ON Reader.ID = DoorGroupAccessLevel.Reader_ID " &
                "JOIN [Group] on [Group].ID = DoorGroupAccessLevel.Group_ID " &
                "JOIN TimeZone ON TimeZone.ID = DoorGroupAccessLevel.TimeZone_ID " &
                "JOIN Panel ON Panel.ID = Reader.Panel_ID " &
                "JOIN CredentialSiteGroups ON DoorGroupAccessLevel.Site_ID = CredentialSiteGroups.Site_ID AND DoorGroupAccessLevel.Group_ID = CredentialSiteGroups.Group_ID " &
                "JOIN [Credential] ON CredentialSiteGroups.Credential_ID = [Credential].ID " &
                "JOIN PersonCredentials ON PersonCredentials.Credential_ID = CredentialSiteGroups.Credential_ID " &
                "JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                "{2} WHERE DoorGroupAccessLevel.Site_ID = @Site_ID " &
                "AND [Group].Active = 1 " &
                "AND Person.Deleted = 0 AND [Credential].Deleted = 0 " &
                "AND Person.IsActive = 1 AND [Credential].IsActive = 1 " &
                "{3} {4} " &
                "ORDER BY Panel.Name, Reader, GroupName, Surname, GivenName", personNameFields, personTypeSQL, personTypeJoinSQL, excludeInactiveGroupsSQL, readerSQL)

            Dim ds As New DataSet
            ' The Using block disposes the connection on every return path, including the early
            ' export returns below.
            Using connection As DbConnection = GetNewConnection(True)
                If OpenConnection(connection) = False Then
                    Return Nothing
                End If

                'We have different layouts for the RACC report. The first has the grid of Groups/Readers which will go in a table - for the report designer.
                'The second is for export (exports don't work well with nested tables) and has only readers and groups - no nesting required.
                If isExport Then
                    ' Export with people returns only this CYVORIALs table. No Schedules or People
                    ' tables are added, whatever includeSchedules says.
                    If includePeople Then
                        'if people are included in export type, fill out the ds with people data
                        Using command As DbCommand = GetNewCommand(sqlPeople, connection)

                            'Add reader id parameters
                            For param As Integer = 0 To readers.Length - 1
                                ' Each generated name from readers is paired with the Guid at the
                                ' same index in readerIDs.
                                command.Parameters.Add(CreateParameterCheckValue(readers(param), DbDataType.UniqueIdentifier, readerIDs(param)))
                            Next

                            command.Parameters.Add(CreateParameterWithValue("@SiteName", DbDataType.NVarChar, 100, siteName))
                            command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                            ' Bound regardless of includeActiveGroups, since the query text may or
                            ' may not contain the time-zone exclusion.
                            command.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))

                            ' In the English branch no @EmployeeID or @VisitorID is bound; the
                            ' English person type fragment reads PersonType.Name directly and
                            ' needs neither.
                            If isEnglishUiCulture = True Then
                                command.Parameters.Add(CreateParameterWithValue("@In", DbDataType.NVarChar, 50, "In"))
                                command.Parameters.Add(CreateParameterWithValue("@Out", DbDataType.NVarChar, 50, "Out"))
                            Else
                                ' These four parameters serve the translated CASE in
                                ' personTypeSQL. They are bound whenever the culture is
                                ' non-English, whether or not includePersonType put that CASE into
                                ' the query.
                                command.Parameters.Add(CreateParameterWithValue("@EmployeeID", DbDataType.UniqueIdentifier, PersonType.EmployeeID))
                                command.Parameters.Add(CreateParameterWithValue("@VisitorID", DbDataType.UniqueIdentifier, PersonType.VisitorID))
                                command.Parameters.Add(CreateParameterWithValue("@Employee", DbDataType.NVarChar, 50, Utils.GetResource("Employee")))
                                command.Parameters.Add(CreateParameterWithValue("@Visitor", DbDataType.NVarChar, 50, Utils.GetResource("Visitor")))

                                command.Parameters.Add(CreateParameterWithValue("@In", DbDataType.NVarChar, 50, Utils.GetResource("In1")))
                                command.Parameters.Add(CreateParameterWithValue("@Out", DbDataType.NVarChar, 50, Utils.GetResource("Out")))
                            End If

                            Using adapter As DbDataAdapter = GetNewDataAdapter(command, 0)
                                ' The person columns land in the same CYVORIALs table as the
                                ' reader and group labels, since this layout has no separate
                                ' People table.
                                adapter.Fill(ds, "CYVORIALs")

                            End Using
                        End Using

                        ' Returning here skips the plain export query below, so an export with
                        ' people yields one table and never runs sqlExport.
                        Return ds
                    End If

                    ' Plain export has no person columns, so only the direction labels need
                    ' binding; the person type parameters are not added.
                    Using command As DbCommand = GetNewCommand(sqlExport, connection)

                        'Add reader id parameters
                        For param As Integer = 0 To readers.Length - 1
                            command.Parameters.Add(CreateParameterCheckValue(readers(param), DbDataType.UniqueIdentifier, readerIDs(param)))
                        Next

                        command.Parameters.Add(CreateParameterWithValue("@SiteName", DbDataType.NVarChar, 100, siteName))
                        command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                        command.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))

                        If isEnglishUiCulture = True Then
                            command.Parameters.Add(CreateParameterWithValue("@In", DbDataType.NVarChar, 50, "In"))
                            command.Parameters.Add(CreateParameterWithValue("@Out", DbDataType.NVarChar, 50, "Out"))
                        Else
                            command.Parameters.Add(CreateParameterWithValue("@In", DbDataType.NVarChar, 50, Utils.GetResource("In1")))
                            command.Parameters.Add(CreateParameterWithValue("@Out", DbDataType.NVarChar, 50, Utils.GetResource("Out")))
                        End If

                        Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                            adapter.Fill(ds, "CYVORIALs")

                        End Using
                    End Using
                    'Since we're exporting, we don't want to run the dgals (bellow) query
                    Return ds
                End If

                ' Designer layout: the CYVORIALs grid first, then optional Schedules and People tables
                ' in the same DataSet.
                Using command As DbCommand = GetNewCommand(sql, connection)

                    'Add reader id parameters
                    For param As Integer = 0 To readers.Length - 1
                        ' The designer query uses the same reader placeholders as the other
                        ' variants, so the binding loop is the same.
                        command.Parameters.Add(CreateParameterCheckValue(readers(param), DbDataType.UniqueIdentifier, readerIDs(param)))
                    Next

                    command.Parameters.Add(CreateParameterWithValue("@SiteName", DbDataType.NVarChar, 100, siteName))
                    command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                    ' No @In or @Out is bound here, because the designer query returns
                    ' Reader.Direction raw and leaves its labelling to the report.
                    command.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))

                    ' CYVORIALs is filled first, and the Schedules and People tables below are
                    ' added to the same DataSet alongside it.
                    Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                        adapter.Fill(ds, "CYVORIALs")

                    End Using
                End Using

                'If include schedules is true then get affected schedules and append them to the DataSet
                If includeSchedules Then
                    ' Schedules are chosen by the site's time zones, not by the reader filter.
                    ' They can include time zones that appear in no CYVORIALs row.
                    Using command As DbCommand = GetNewCommand("SELECT Schedule.* FROM Schedule JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = Schedule.TimeZone_ID WHERE SiteTimeZones.Site_ID = @Site_ID", connection)

                        ' Only @Site_ID is needed here; neither readerIDs nor the time-zone
                        ' exclusion applies to this query.
                        command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                        Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                            adapter.Fill(ds, "Schedules")
                        End Using
                    End Using
                End If

                'If include people is true then get people with access to the selected site and append them to the DataSet
                If includePeople Then
                    ' Group_ID holds the same group IDs as CYVORIALs.Group_ID. A person holding
                    ' several credentials or groups at the site gives one row for each.
                    Dim sqlGetPeopleForSite As String = String.Format("SELECT {0} AS PersonName, [Credential].Number, csg.Group_ID {1} AS PersonsType " &
                        "FROM [Credential] " &
                        "JOIN CredentialSiteGroups csg ON csg.Credential_ID = [Credential].ID " &
                        "JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " &
                        "JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                        "{2}WHERE csg.Site_ID = @Site_ID " &
                        "AND Person.Deleted = 0 AND [Credential].Deleted = 0 " &
                        "AND Person.IsActive = 1 AND [Credential].IsActive = 1 ", GetPersonName(printMiddleName), personTypeSQL, personTypeJoinSQL)

                    ' The ORDER BY is appended after the trailing space of the WHERE text, so the
                    ' concatenated SQL stays valid. Sorting by surname orders by Surname,
                    ' GivenName, then credential number; otherwise the credential number comes
                    ' first.
                    If sortBySurname Then
                        sqlGetPeopleForSite &= "ORDER BY Person.Surname, Person.GivenName, Credential.Number"
                    Else
                        sqlGetPeopleForSite &= "ORDER BY Credential.Number, Person.Surname, Person.GivenName"
                    End If

                    Using command As DbCommand = GetNewCommand(sqlGetPeopleForSite, connection)

                        ' The translated CASE appears in this query only when includePersonType is
                        ' set and the culture is non-English, so the four parameters are bound in
                        ' exactly that case.
                        If includePersonType AndAlso Not isEnglishUiCulture Then
                            command.Parameters.Add(CreateParameterWithValue("@EmployeeID", DbDataType.UniqueIdentifier, PersonType.EmployeeID))
                            command.Parameters.Add(CreateParameterWithValue("@VisitorID", DbDataType.UniqueIdentifier, PersonType.VisitorID))

                            command.Parameters.Add(CreateParameterWithValue("@Employee", DbDataType.NVarChar, 50, Utils.GetResource("Employee")))
                            command.Parameters.Add(CreateParameterWithValue("@Visitor", DbDataType.NVarChar, 50, Utils.GetResource("Visitor")))
                        End If

                        ' No reader or time-zone filter applies: every active credential holder
                        ' with a group at the site is returned, not only those on the selected
                        ' readers.
                        command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                        Using adapter As DbDataAdapter = GetNewDataAdapter(command, ReportTimeout)
                            ' PersonName comes from GetPersonName(printMiddleName), so here the
                            ' middle name setting shapes a single name column rather than the
                            ' separate name columns of the export query.
                            adapter.Fill(ds, "People")
                        End Using
                    End Using
                End If

            End Using

            ' Table names "CYVORIALs", "Schedules" and "People" are what consumers read. Renaming any
            ' of them breaks the lookup.
            Return ds
        End Function

#End Region

#End Region

    End Class

End Namespace
