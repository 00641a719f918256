' Builds the data for a transactions report. It reads Alarm rows of Type 1 or 2 for the chosen
' sites and a converted date window, narrows them by any selected people, credentials, transaction
' types, panels and access units, and then reshapes them into a "Transactions" table that carries
' display names. All queries run in a fixed order on one open connection. Door readers are
' resolved first so they can join the access-unit filter, then the main query runs, then the name
' tables load, then the optional settings text and graph counts are built. The name tables loaded
' inside the connection block are used again for the final row mapping after the connection
' closes.
Imports System.Text

Namespace DAL

    Partial Friend Class CreateReport

#Region "Internal Methods"

        ''' <summary>
        ''' Returns Nothing when the connection cannot be opened, and reportSettings then keeps
        ''' whatever the caller passed in. Otherwise the DataSet holds, in this order: the
        ''' optional-field names table when fields were chosen, a "TransactionCounter" table when a
        ''' graph was requested and rows were found, and then the "Transactions" table. siteIDs
        ''' needs at least one ID because the site IN list is always written into the SQL. Every
        ''' other list may be empty, and an empty list puts no condition on that column. Of the ID
        ''' lists, only sites, devices, schedules, doors, panels, people, credentials and
        ''' transaction types reach a WHERE clause.
        ''' </summary>
        Friend Shared Function Transactions(ByVal reportFormat As Enums.ReportFormat,
                                            ByVal siteIDs As List(Of Guid), ByVal startDate As Date, ByVal endDate As Date,
                                            ByVal transactionTypes As List(Of Enums.TransactionType), ByVal scheduleIDs As List(Of Guid), ByVal peopleIDs As List(Of Guid),
                                            ByVal credentialIDs As List(Of Guid),
                                            ByVal deviceIDs As List(Of Guid), ByVal panelIDs As List(Of Guid),
                                            ByVal doorIDs As List(Of Guid), ByVal eplexDoorIDs As List(Of Guid),
                                            ByVal bestDoorIDs As List(Of Guid), ByVal auxiliaryOutputIDs As List(Of Guid),
                                            ByVal inputIDs As List(Of Guid), ByVal iocbIDs As List(Of Guid), ByVal floorIDs As List(Of Guid),
                                            ByVal readerIDs As List(Of Guid), ByVal partitionIDs As List(Of Guid),
                                            ByVal zoneIDs As List(Of Guid), ByVal areaIDs As List(Of Guid),
                                            ByVal commonOptionalFieldIDs As List(Of Guid),
                                            ByVal includeGraph As Boolean, ByVal includeReportSettings As Boolean, ByVal printMiddleName As Boolean,
                                            ByRef reportSettings As String,
                                            ByVal includeCategory As Boolean, ByVal selectedTimeOnly As Boolean, ByVal includePersonType As Boolean,
                                            ByVal regionalTimeZoneInfo As TimeZoneInfo) As DataSet

            ' Initialise.
            Dim returnDataSet As New DataSet
            ' returnTable receives the raw Alarm.* rows plus the computed OptionalField1,
            ' OptionalField2 and optional PersonType columns. It is never returned itself; its
            ' rows are copied one by one into transactionsTable at the end.
            Dim returnTable As New DataTable
            ' These name tables are filled inside the connection's Using block but read again by
            ' the row-mapping loop after the connection is disposed, which is why they are
            ' declared out here.
            Dim siteNamesDataTable As DataTable
            Dim panelNamesDataTable As DataTable
            Dim deviceNamesDataTable As DataTable
            Dim transactionNamesDataTable As DataTable

            ' Convert dates from local to UTC.
            Dim localStartDate As DateTime = Utils.ConvertDateToUTCDate(startDate, regionalTimeZoneInfo)
            ' Every query compares [DateTime] against these converted bounds, and the hour-of-day
            ' check uses them too. The caller's untouched startDate and endDate are only printed
            ' in the settings text.
            Dim localEndDate As DateTime = Utils.ConvertDateToUTCDate(endDate, regionalTimeZoneInfo)

            ' Generate the parameter substitutes.
            Dim siteParms() As String = siteIDs.Select(Function(s, i) "@SiteID" & i.ToString).ToArray
            Dim siteParmList As String = String.Join(",", siteParms)

            ' These placeholder lists are built once and reused by the main query, the graph query
            ' and the settings lookups. Each of those adds its own parameters to its own command.
            Dim peopleParms() As String = peopleIDs.Select(Function(s, i) "@PersonID" & i.ToString).ToArray
            Dim peopleParmList As String = String.Join(",", peopleParms)

            ' Credential placeholders go through the same pattern: "@CredentialID0",
            ' "@CredentialID1" and so on, bound later in list order.
            Dim credentialParms() As String = credentialIDs.Select(Function(s, i) "@CredentialID" & i.ToString).ToArray
            Dim credentialParmList As String = String.Join(",", credentialParms)

            ' Transaction types are bound as Int further down, so the enum values are compared
            ' with the TransType column as numbers.
            Dim transactionTypeParms() As String = transactionTypes.Select(Function(s, i) "@TransType" & i.ToString).ToArray
            Dim transactionTypeParmList As String = String.Join(",", transactionTypeParms)

            ' Panel placeholders are built here but only written into SQL when panelIDs is
            ' non-empty.
            Dim panelParms() As String = panelIDs.Select(Function(s, i) "@PanelID" & i.ToString).ToArray
            Dim panelParmList As String = String.Join(",", panelParms)

            Dim accessUnitIDs As New List(Of Guid)
            ' Union drops duplicates, so an ID chosen both as a device and as a schedule yields a
            ' single placeholder. The empty list created on the line above is replaced straight
            ' away.
            accessUnitIDs = deviceIDs.Union(scheduleIDs).ToList

            ' Door IDs are never compared with Alarm directly. They are only used to find the
            ' readers of those doors in DoorReaders below.
            Dim doorParms() As String = doorIDs.Select(Function(s, i) "@DoorID" & i.ToString).ToArray
            Dim doorParmList As String = String.Join(",", doorParms)

            ' Get the table of alarm transactions.
            Using cn As System.Data.Common.DbConnection = GetNewConnection()

                ' Returning here skips every later assignment to the ByRef reportSettings.
                If Not OpenConnection(cn) Then Return Nothing

                ' Get readers in selected doors
                If doorIDs.Count > 0 Then
                    ' Readers of the selected doors are merged into accessUnitIDs so that
                    ' transactions raised at those readers match the AccessType_ID filter. This
                    ' step has to run before the @DeviceID placeholders are generated, or the
                    ' readers would have no placeholders.
                    Using cm As System.Data.Common.DbCommand = GetNewCommand(String.Format("SELECT Reader_ID FROM DoorReaders WHERE Door_ID IN ({0})", doorParmList), cn)
                        For i As Integer = 0 To doorParms.Length - 1
                            ' Each @DoorID placeholder is bound to the door ID at the same index.
                            cm.Parameters.Add(CreateParameterCheckValue(doorParms(i), Enums.DbDataType.UniqueIdentifier, doorIDs(i)))
                        Next
                        Using dr As System.Data.Common.DbDataReader = cm.ExecuteReader
                            If dr.HasRows Then
                                Do While dr.Read
                                    ' The Contains check prevents repeats when a reader was also
                                    ' picked as a device or belongs to two selected doors. That
                                    ' keeps one placeholder per ID in the access filter.
                                    If Not accessUnitIDs.Contains(dr.Item("Reader_ID")) Then
                                        accessUnitIDs.Add(dr.Item("Reader_ID"))
                                    End If
                                Loop
                            End If
                        End Using
                    End Using
                End If

                ' Create access unit for app server to replace previous listdevices.aspx call from client
                Dim accessTypeDeviceParms() As String = accessUnitIDs.Select(Function(s, i) "@DeviceID" & i.ToString).ToArray
                Dim accessTypeDeviceParmList As String = String.Join(",", accessTypeDeviceParms)

                ' The main command is created without text; its SQL is assembled piece by piece
                ' and assigned just before Fill.
                Using cm As System.Data.Common.DbCommand = GetNewCommand()
                    ' Alarm.* must supply every column that the mapping loop reads at the end:
                    ' Site_ID, Panel_ID, Location, AccessType_ID, TransType, Person_ID, GivenName,
                    ' Surname, Credential_ID, Credential_Number, DateTime and Type.
                    Dim sql As String = "SELECT Alarm.*, "

                    ' Exactly one or two chosen fields add correlated subqueries. Any other count,
                    ' zero included, falls to Case Else, where both columns become empty strings.
                    ' Either way the result set always contains OptionalField1 and OptionalField2.
                    Select Case commonOptionalFieldIDs.Count
                        Case 1
                            ' CSV output gets the bare stored value. Other formats prefix it with
                            ' the field's name, so a field named Department holding Sales reads
                            ' "Department: Sales".
                            If reportFormat = Enums.ReportFormat.csv Then
                                sql &=
                            "(SELECT Value " &
                            " FROM OptionalField " &
                            " JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID " &
                            " WHERE OptionalField_ID = @cof1 " &
                            " AND Person_ID = Alarm.Person_ID) AS OptionalField1, " &
                            "'' AS OptionalField2 " 'no second field defined or selected
                            Else
                                sql &=
                            "(SELECT OptionalField.Name + ': ' + Value " &
                            " FROM OptionalField " &
                            " JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID " &
                            " WHERE OptionalField_ID = @cof1 " &
                            " AND Person_ID = Alarm.Person_ID) AS OptionalField1, " &
                            "'' AS OptionalField2 " 'no second field defined or selected
                            End If

                            ' The subquery matches on Alarm.Person_ID, so rows without a person,
                            ' or people without this field, yield NULL; the mapping loop later
                            ' turns NULL into an empty string.
                            cm.Parameters.Add(CreateParameterCheckValue("@cof1", Enums.DbDataType.UniqueIdentifier, commonOptionalFieldIDs(0)))

                        Case 2

                            If reportFormat = Enums.ReportFormat.csv Then
                                sql &=
                            "(SELECT Value " &
                            " FROM OptionalField " &
                            " JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID " &
                            " WHERE OptionalField_ID = @cof1 " &
                            " AND Person_ID = Alarm.Person_ID) AS OptionalField1, " &
                            "(SELECT Value " &
                            " FROM OptionalField " &
                            " JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID " &
                            " WHERE OptionalField_ID = @cof2 " &
                            " AND Person_ID = Alarm.Person_ID) AS OptionalField2 "
                            Else
                                sql &=
                                "(SELECT OptionalField.Name + ': ' + Value " &
                                " FROM OptionalField " &
                                " JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID " &
                                " WHERE OptionalField_ID = @cof1 " &
                                " AND Person_ID = Alarm.Person_ID) AS OptionalField1, " &
                                "(SELECT OptionalField.Name + ': ' + Value " &
                                " FROM OptionalField " &
                                " JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID " &
                                " WHERE OptionalField_ID = @cof2 " &
                                " AND Person_ID = Alarm.Person_ID) AS OptionalField2 "

                            End If
                            ' The fields are bound in list order: commonOptionalFieldIDs(0) feeds
                            ' OptionalField1 and commonOptionalFieldIDs(1) feeds OptionalField2.
                            cm.Parameters.Add(CreateParameterCheckValue("@cof1", Enums.DbDataType.UniqueIdentifier, commonOptionalFieldIDs(0)))
                            cm.Parameters.Add(CreateParameterCheckValue("@cof2", Enums.DbDataType.UniqueIdentifier, commonOptionalFieldIDs(1)))

                        Case Else 'no optional fields

                            ' Literal empty strings keep the column names present, so the same
                            ' result shape comes back whatever was selected.
                            sql &= "'' AS OptionalField1, '' AS OptionalField2 " 'no first field defined or selected

                    End Select

                    ' Check if Person Type to be included, if yes, add query string
                    If includePersonType = True Then
                        ' The leading comma is needed because this column follows OptionalField2
                        ' in the select list. The scalar subquery gives NULL for rows without a
                        ' person.
                        sql &=
                            ", (SELECT PersonType.Name FROM Person JOIN PersonType ON Person.PersonType_ID = PersonType.ID WHERE Person.ID = Alarm.Person_ID) AS PersonType "


                    End If

                    ' FROM has to come after every select-list addition, so any new computed
                    ' column must be appended above this point. The Type and date conditions apply
                    ' to every report whatever else is selected.
                    sql &=
                        "FROM Alarm WITH (NOLOCK) " &
                        String.Format("WHERE Type IN (1, 2) AND Site_ID IN ({0}) ", siteParmList) &
                        "AND ([DateTime] BETWEEN @StartDate AND @EndDate) "

                    ' Parameters for the site.
                    For i As Integer = 0 To siteParms.Length - 1
                        ' Each @SiteID placeholder is bound to the site ID at the same index.
                        cm.Parameters.Add(CreateParameterCheckValue(siteParms(i), Enums.DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    ' Selected Time Only
                    If selectedTimeOnly Then
                        ' When the start hour is later than the end hour, the window wraps past
                        ' midnight and OR is used. For example, start 22 and end 6 keep hours 22
                        ' to 23 and 0 to 6. Otherwise, say 8 to 17, BETWEEN keeps hours 8 through
                        ' 17. Only whole hours are compared, so the minutes in the bounds have no
                        ' effect.
                        If DatePart("h", localStartDate) > DatePart("h", localEndDate) Then
                            sql &= "AND ((DATEPART(hh, [datetime]) >= DATEPART(hh, @StartDate)) OR (DATEPART(hh, [datetime]) <= DATEPART(hh, @EndDate))) "
                        Else
                            sql &= "AND (DATEPART(hh, [datetime]) BETWEEN DATEPART(hh, @StartDate) AND DATEPART(hh, @EndDate)) "
                        End If
                    End If

                    ' When either list holds more than 1000 IDs, both lists are written as literal
                    ' INSERT statements into temp tables placed before the SELECT, instead of one
                    ' parameter per ID. Both lists take this path even if only one of them is
                    ' large. The people and credential placeholders are not bound at all on this
                    ' path.
                    If peopleIDs.Count > 1000 Or credentialIDs.Count > 1000 Then 'see WO 47483

                        If peopleIDs.Count > 0 Then
                            Dim peopleIDsCreateTempTable As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
                            For Each peopleID In peopleIDs
                                ' Each ID is written through Guid.ToString inside quotes, so every
                                ' INSERT adds one uniqueidentifier row to the temp table.
                                peopleIDsCreateTempTable += "INSERT INTO #PeopleIDs (ID) VALUES ('" & peopleID.ToString & "');"
                            Next

                            If credentialIDs.Count > 0 Then

                                Dim credentialIDsCreateTempTable As String = "CREATE TABLE #CredentialIDs (ID uniqueidentifier NOT NULL);"
                                For Each credentialID In credentialIDs
                                    credentialIDsCreateTempTable += "INSERT INTO #CredentialIDs (ID) VALUES ('" & credentialID.ToString & "');"
                                Next

                                ' The CREATE and INSERT statements return no rows, so the SELECT
                                ' is the first result set and is what Fill loads. Everything
                                ' appended later (type, panel and access filters, ORDER BY)
                                ' continues the same WHERE clause. People and credentials are
                                ' joined by OR, so a row matches if either its person or its
                                ' credential was selected.
                                sql = peopleIDsCreateTempTable & credentialIDsCreateTempTable & sql & "AND (Person_ID IN (SELECT ID FROM #PeopleIDs) OR Credential_ID IN (SELECT ID FROM #CredentialIDs)) "

                            Else

                                ' With people but no credentials, only the person condition is
                                ' added and no #CredentialIDs table is created.
                                sql = peopleIDsCreateTempTable & sql & "AND Person_ID IN (SELECT ID FROM #PeopleIDs) "

                            End If

                        Else

                            If credentialIDs.Count > 0 Then

                                Dim credentialIDsCreateTempTable As String = "CREATE TABLE #CredentialIDs (ID uniqueidentifier NOT NULL);"
                                For Each credentialID In credentialIDs
                                    credentialIDsCreateTempTable += "INSERT INTO #CredentialIDs (ID) VALUES ('" & credentialID.ToString & "');"
                                Next

                                ' With credentials only, the person column is left unfiltered.
                                sql = credentialIDsCreateTempTable & sql & "AND Credential_ID IN (SELECT ID FROM #CredentialIDs) "

                            End If

                        End If

                    Else

                        ' Combinations of people and credentials.
                        If peopleIDs.Count > 0 Then
                            ' Choosing both people and credentials widens the result rather than
                            ' narrowing it: a row passes if either ID matches.
                            If credentialIDs.Count > 0 Then
                                sql &= String.Format("AND (Person_ID IN ({0}) OR Credential_ID IN ({1})) ", peopleParmList, credentialParmList)
                                For i As Integer = 0 To credentialParms.Length - 1
                                    cm.Parameters.Add(CreateParameterCheckValue(credentialParms(i), Enums.DbDataType.UniqueIdentifier, credentialIDs(i)))
                                Next
                            Else
                                ' With people only, the credential placeholders are not written
                                ' into the SQL, and the credential loop is not reached in this
                                ' branch.
                                sql &= String.Format("AND Person_ID IN ({0}) ", peopleParmList)
                            End If
                            ' People placeholders are bound in both sub-branches, so this loop
                            ' sits after the inner If.
                            For i As Integer = 0 To peopleParms.Length - 1
                                cm.Parameters.Add(CreateParameterCheckValue(peopleParms(i), Enums.DbDataType.UniqueIdentifier, peopleIDs(i)))
                            Next
                        Else
                            If credentialIDs.Count > 0 Then
                                sql &= String.Format("AND Credential_ID IN ({0}) ", credentialParmList)
                            End If
                            ' When credentials are empty this loop runs zero times, leaving the
                            ' query with no person or credential condition.
                            For i As Integer = 0 To credentialParms.Length - 1
                                cm.Parameters.Add(CreateParameterCheckValue(credentialParms(i), Enums.DbDataType.UniqueIdentifier, credentialIDs(i)))
                            Next
                        End If

                    End If

                    ' Now the common parameters.
                    If transactionTypes.Count > 0 Then
                        ' The type condition is appended after the person/credential part on both
                        ' paths, so it also applies when temp tables are used.
                        sql &= String.Format("AND TransType IN ({0}) ", transactionTypeParmList)
                        For i As Integer = 0 To transactionTypeParms.Length - 1
                            cm.Parameters.Add(CreateParameterCheckValue(transactionTypeParms(i), Enums.DbDataType.Int, transactionTypes(i)))
                        Next
                    End If

                    ' Panels and access units combine as follows. Panels alone keep only
                    ' panel-level rows, those with a null AccessType_ID. Panels plus units keep
                    ' rows from those units OR panel-level rows of the chosen panels. Units alone
                    ' keep only rows from those units. Neither leaves location unfiltered.
                    If panelIDs.Count > 0 Then

                        For i As Integer = 0 To panelParms.Length - 1
                            cm.Parameters.Add(CreateParameterCheckValue(panelParms(i), Enums.DbDataType.UniqueIdentifier, panelIDs(i)))
                        Next

                        If accessUnitIDs.Count = 0 Then

                            ' Rows raised by a device on a selected panel have a non-null
                            ' AccessType_ID, so they are excluded here.
                            sql &= String.Format("AND Panel_ID IN ({0}) AND AccessType_ID IS NULL ", panelParmList)

                        Else

                            For i As Integer = 0 To accessTypeDeviceParms.Length - 1
                                cm.Parameters.Add(CreateParameterCheckValue(accessTypeDeviceParms(i), Enums.DbDataType.UniqueIdentifier, accessUnitIDs(i)))
                            Next

                            ' The parentheses keep the OR from escaping the preceding AND
                            ' conditions on site, date and type.
                            sql &= String.Format("AND (AccessType_ID IN ({0}) OR (Panel_ID IN ({1}) AND AccessType_ID IS NULL)) ", accessTypeDeviceParmList, panelParmList)

                        End If

                    Else

                        If accessUnitIDs.Count > 0 Then

                            For i As Integer = 0 To accessTypeDeviceParms.Length - 1
                                cm.Parameters.Add(CreateParameterCheckValue(accessTypeDeviceParms(i), Enums.DbDataType.UniqueIdentifier, accessUnitIDs(i)))
                            Next

                            ' Without panels, the access-unit IDs alone decide which rows pass.
                            sql &= String.Format("AND AccessType_ID IN ({0}) ", accessTypeDeviceParmList)

                        End If

                    End If

                    ' The date parameters are bound last for every path. They serve both the
                    ' BETWEEN window and, when selectedTimeOnly is set, the DATEPART comparisons.
                    cm.Parameters.Add(CreateParameterWithValue("@StartDate", Enums.DbDataType.DateTime, localStartDate))
                    cm.Parameters.Add(CreateParameterWithValue("@EndDate", Enums.DbDataType.DateTime, localEndDate))

                    sql &=
                        "ORDER BY [DateTime] DESC;" ' Ensure the newest records are returned first.

                    ' ReportTimeout is the default; the large-list path replaces it just below.
                    cm.CommandTimeout = ReportTimeout

                    If peopleIDs.Count > 1000 Or credentialIDs.Count > 1000 Then 'see WO 47483
                        ' Each drop is guarded by OBJECT_ID because only one of the two tables may
                        ' exist, for example when only credentials were chosen. The graph query
                        ' below creates the same table names on this same connection.
                        sql &= "IF OBJECT_ID('tempdb..#PeopleIDs') IS NOT NULL DROP TABLE #PeopleIDs;IF OBJECT_ID('tempdb..#CredentialIDs') IS NOT NULL DROP TABLE #CredentialIDs;"
                        ' A CommandTimeout of 0 removes the time limit for the slower temp-table
                        ' batch.
                        cm.CommandTimeout = 0
                    End If

                    cm.CommandText = sql
                    cm.Connection = cn
                    Using da As System.Data.Common.DbDataAdapter = GetNewDataAdapter(cm)
                        ' Fill loads the SELECT's rows into returnTable; the connection is already
                        ' open and stays open for the lookups that follow.
                        da.Fill(returnTable)
                    End Using

                End Using

                ' Get site names
                siteNamesDataTable = GetAllSiteNames(cn)
                Dim siteNames As New List(Of String)
                For Each selectedSiteID As Guid In siteIDs
                    ' Indexing the query with (0) takes the first matching Name. The row value is
                    ' compared with the Guid through late binding.
                    Dim siteNameQuery = From row In siteNamesDataTable Where row("Guid") = selectedSiteID Select row("Name")
                    ' Names are added in siteIDs order, so the settings text lists sites in the
                    ' order they were selected.
                    siteNames.Add(siteNameQuery(0))
                Next

                ' Get panel names
                panelNamesDataTable = GetPanelNames(cn)
                ' This single device-name table serves every device-like list in the settings text
                ' (doors, readers, schedules, outputs, inputs, floors, intrusion items) and also
                ' the Device column of each report row.
                deviceNamesDataTable = GetAllDeviceNames(cn)

                ' Get transaction names
                transactionNamesDataTable = GetTransactionNames(cn)

                ' Get optional field names
                Dim commonOptionalFieldNames As New List(Of String)
                If commonOptionalFieldIDs.Count > 0 Then
                    ' commonOptionalFieldNames is passed in so that the call can add to it, and
                    ' the settings text joins whatever it holds. The returned table is added to
                    ' the DataSet before any other table.
                    Dim optionalFieldNamesDataTable As DataTable = GetOptionalFieldNames(cn, commonOptionalFieldIDs, commonOptionalFieldNames)
                    returnDataSet.Tables.Add(optionalFieldNamesDataTable)
                End If

                ' Populate report settings if selected
                If includeReportSettings Then
                    ' The settings text is built line by line from localized resource labels, in a
                    ' fixed order of sections.
                    Dim sb As New StringBuilder
                    ' The original startDate and endDate are printed here, not the converted ones.
                    ' The lower-cased "To1" resource joins them.
                    sb.AppendLine(String.Format("{0}: {1} {2} {3}", Utils.GetResource("DateRange"), startDate, Utils.GetResource("To1").ToLower, endDate))
                    If selectedTimeOnly Then
                        ' The time-only line appears only when that option was used, with no hours
                        ' printed.
                        sb.AppendLine(String.Format("{0}", Utils.GetResource("SelectedTimeOnly")))
                    End If
                    sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Sites"), String.Join(", ", siteNames)))

                    If commonOptionalFieldIDs.Count > 0 Then
                        ' Field names appear in the order GetOptionalFieldNames left them in the
                        ' list.
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("IncludeOptionalFields"), String.Join(", ", commonOptionalFieldNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("IncludeOptionalFields"), Utils.GetResource("NotSelected")))
                    End If

                    ' Append rather than AppendLine keeps the label and its Selected/NotSelected
                    ' value on one line.
                    sb.Append(String.Format("{0}: ", Utils.GetResource("IncludeGraph")))
                    If includeGraph Then
                        sb.AppendLine(Utils.GetResource("Selected"))
                    Else
                        sb.AppendLine(Utils.GetResource("NotSelected"))
                    End If

                    sb.Append(String.Format("{0}: ", Utils.GetResource("SelectedTransactionTypes")))
                    ' Each selected type is looked up in transactionNamesDataTable by ID. An empty
                    ' list prints the "All" resource, which matches the query applying no type
                    ' filter.
                    If transactionTypes.Count > 0 Then
                        Dim transactionTypeDescriptions As New List(Of String)
                        For Each transactionTypeID As Enums.TransactionType In transactionTypes
                            Dim typeNameQuery = From row In transactionNamesDataTable Where row("ID") = transactionTypeID Select row("Description")
                            transactionTypeDescriptions.Add(typeNameQuery(0))
                        Next
                        sb.AppendLine(String.Join(", ", transactionTypeDescriptions))
                    Else
                        sb.AppendLine(Utils.GetResource("All"))
                    End If

                    ' The TimeZoneInfo value is formatted as its display name here.
                    sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("RegionalTimeZone"), regionalTimeZoneInfo))

                    If peopleIDs.Count > 0 Then

                        ' Above 1000 people the text shows only the count. This uses the same
                        ' threshold as the temp-table switch, so no per-person query with that
                        ' many placeholders is run.
                        If peopleIDs.Count > 1000 Then 'see WO 47483
                            sb.AppendLine(String.Format("{0} #: {1}", Utils.GetResource("SelectedPeople"), peopleIDs.Count))
                        Else

                            Dim peopleNames As New List(Of String)
                            Using cm As System.Data.Common.DbCommand = GetNewCommand(ReportTimeout)
                                ' GetPersonName(printMiddleName) supplies the SQL expression
                                ' selected as Name. printMiddleName therefore affects only this
                                ' list, not the Person column of report rows, which is always
                                ' built from GivenName and Surname.
                                Dim sql As String = String.Format("SELECT {0} AS Name FROM Person WHERE ID IN ({1}) ORDER BY Name",
                                                                          GetPersonName(printMiddleName), peopleParmList)

                                ' This is a separate command, so the people placeholders are bound
                                ' again even though the main query also used them.
                                For i As Integer = 0 To peopleParms.Length - 1
                                    cm.Parameters.Add(CreateParameterCheckValue(peopleParms(i), Enums.DbDataType.UniqueIdentifier, peopleIDs(i)))
                                Next
                                cm.CommandText = sql
                                cm.Connection = cn
                                Using dr As System.Data.Common.DbDataReader = cm.ExecuteReader
                                    If dr.HasRows Then
                                        Do While dr.Read
                                            peopleNames.Add(dr.Item("Name"))
                                        Loop
                                    End If
                                End Using
                            End Using
                            ' Names arrive sorted by the SQL ORDER BY, not in selection order.
                            sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedPeople"), String.Join(", ", peopleNames)))

                        End If

                    Else
                        ' No people selected means the query applied no person filter, so "All" is
                        ' printed.
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedPeople"), Utils.GetResource("All")))
                    End If

                    If credentialIDs.Count > 0 Then

                        If credentialIDs.Count > 1000 Then 'see WO 47483
                            ' As with people, more than 1000 credentials are reported by count
                            ' only.
                            sb.AppendLine(String.Format("{0} #: {1}", Utils.GetResource("SelectedCredentials"), credentialIDs.Count))
                        Else

                            Dim credentialNumbers As New List(Of String)
                            Using cm As System.Data.Common.DbCommand = GetNewCommand(ReportTimeout)
                                ' Credential numbers are read from the Credential table and sorted
                                ' by Number in SQL.
                                Dim sql As String = String.Format("SELECT Number FROM [Credential] WHERE ID IN ({0}) ORDER BY Number",
                                                                          credentialParmList)

                                For i As Integer = 0 To credentialParms.Length - 1
                                    cm.Parameters.Add(CreateParameterCheckValue(credentialParms(i), Enums.DbDataType.UniqueIdentifier, credentialIDs(i)))
                                Next
                                cm.CommandText = sql
                                cm.Connection = cn
                                Using dr As System.Data.Common.DbDataReader = cm.ExecuteReader
                                    If dr.HasRows Then
                                        Do While dr.Read
                                            credentialNumbers.Add(dr.Item("Number"))
                                        Loop
                                    End If
                                End Using
                            End Using
                            ' Numbers are joined with ", " in the sorted order.
                            sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedCredentials"), String.Join(", ", credentialNumbers)))

                        End If

                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedCredentials"), Utils.GetResource("All")))
                    End If

                    If panelIDs.Count > 0 Then
                        Dim panelNames As New List(Of String)
                        For Each selectedPanelID As Guid In panelIDs
                            ' Panel names come from panelNamesDataTable by "Guid", in panelIDs
                            ' order.
                            Dim panelNameQuery = From row In panelNamesDataTable Where row("Guid") = selectedPanelID Select row("Name")
                            panelNames.Add(panelNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedAccessControlUnits"), String.Join(", ", panelNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedAccessControlUnits"), Utils.GetResource("All")))
                    End If

                    ' Doors and each section after them follow one pattern: every selected ID is
                    ' looked up by "Guid" in deviceNamesDataTable and the names are joined in
                    ' selection order, or "All" is printed when the list is empty.
                    If doorIDs.Count > 0 Then
                        Dim doorNames As New List(Of String)
                        For Each selectedDoorID As Guid In doorIDs
                            Dim doorNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedDoorID Select row("Name")
                            doorNames.Add(doorNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedDoors"), String.Join(", ", doorNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedDoors"), Utils.GetResource("All")))
                    End If


                    If readerIDs.Count > 0 Then
                        Dim readerNames As New List(Of String)
                        For Each selectedReaderID As Guid In readerIDs
                            Dim readerNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedReaderID Select row("Name")
                            ' Unlike the other sections, an unmatched reader ID is skipped here
                            ' instead of being added.
                            If readerNameQuery(0) IsNot Nothing Then
                                ' Reader names also pass through Utils.GetResource, so a stored
                                ' name that is a resource key is shown localized.
                                readerNames.Add(Utils.GetResource(readerNameQuery(0)))
                            End If
                        Next
                        'WO 19360 EVENTS TOTALS REPORT
                        'Added check to prevent local variables with no value
                        'errors and updated to use resource for "All" option
                        readerNames.Sort()
                        ' Sorting here puts reader names in alphabetical order, while the other
                        ' sections keep selection order. The line uses the elevator-cab label.
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedElevatorCabs"), String.Join(", ", readerNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedElevatorCabs"), Utils.GetResource("All")))
                    End If

                    If bestDoorIDs.Count > 0 Then
                        Dim doorNames As New List(Of String)
                        For Each selectedDoorID As Guid In bestDoorIDs
                            Dim doorNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedDoorID Select row("Name")
                            doorNames.Add(doorNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedBestDoors"), String.Join(", ", doorNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedBestDoors"), Utils.GetResource("All")))
                    End If

                    If eplexDoorIDs.Count > 0 Then
                        Dim doorNames As New List(Of String)
                        For Each selectedDoorID As Guid In eplexDoorIDs
                            Dim doorNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedDoorID Select row("Name")
                            doorNames.Add(doorNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedEplexDoors"), String.Join(", ", doorNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedEplexDoors"), Utils.GetResource("All")))
                    End If

                    If auxiliaryOutputIDs.Count > 0 Then
                        Dim auxiliaryOutputNames As New List(Of String)
                        For Each selectedBoardID As Guid In auxiliaryOutputIDs
                            Dim auxiliaryOutputNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedBoardID Select row("Name")
                            auxiliaryOutputNames.Add(auxiliaryOutputNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedAuxiliaryOutputs"), String.Join(", ", auxiliaryOutputNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedAuxiliaryOutputs"), Utils.GetResource("All")))
                    End If

                    If inputIDs.Count > 0 Then
                        Dim inputNames As New List(Of String)
                        For Each selectedInputID As Guid In inputIDs
                            Dim inputNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedInputID Select row("Name")
                            inputNames.Add(inputNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedInputs"), String.Join(", ", inputNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedInputs"), Utils.GetResource("All")))
                    End If

                    If iocbIDs.Count > 0 Then
                        Dim iocbNames As New List(Of String)
                        For Each selectedIOCBID As Guid In iocbIDs
                            Dim iocbNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedIOCBID Select row("Name")
                            iocbNames.Add(iocbNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIOCBs"), String.Join(", ", iocbNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIOCBs"), Utils.GetResource("All")))
                    End If

                    If floorIDs.Count > 0 Then
                        Dim floorNames As New List(Of String)
                        For Each selectedFloorID As Guid In floorIDs
                            Dim floorNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedFloorID Select row("Name")
                            floorNames.Add(floorNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedFloors"), String.Join(", ", floorNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedFloors"), Utils.GetResource("All")))
                    End If

                    If partitionIDs.Count > 0 Then
                        Dim partitionNames As New List(Of String)
                        For Each selectedPartitionID As Guid In partitionIDs
                            Dim partitionNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedPartitionID Select row("Name")
                            partitionNames.Add(partitionNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionPartitions"), String.Join(", ", partitionNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionPartitions"), Utils.GetResource("All")))
                    End If

                    If zoneIDs.Count > 0 Then
                        Dim zoneNames As New List(Of String)
                        For Each selectedZoneID As Guid In zoneIDs
                            Dim zoneNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedZoneID Select row("Name")
                            zoneNames.Add(zoneNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionZones"), String.Join(", ", zoneNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionZones"), Utils.GetResource("All")))
                    End If

                    If areaIDs.Count > 0 Then
                        Dim areaNames As New List(Of String)
                        For Each selectedAreaID As Guid In areaIDs
                            Dim areaNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedAreaID Select row("Name")
                            areaNames.Add(areaNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionAreas"), String.Join(", ", areaNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedIntrusionAreas"), Utils.GetResource("All")))
                    End If

                    If scheduleIDs.Count > 0 Then
                        Dim scheduleNames As New List(Of String)
                        For Each selectedScheduleID As Guid In scheduleIDs
                            Dim scheduleNameQuery = From row In deviceNamesDataTable Where row("Guid") = selectedScheduleID Select row("Name")
                            ' Schedule IDs are looked up in the same device-name table, since they
                            ' also join the access-unit filter.
                            scheduleNames.Add(scheduleNameQuery(0))
                        Next
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedSchedules"), String.Join(", ", scheduleNames)))
                    Else
                        sb.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedSchedules"), Utils.GetResource("All")))
                    End If

                    ' Send back report settings populated as string.
                    reportSettings = sb.ToString

                Else

                    ' Without settings, the caller gets an empty string rather than its original
                    ' value.
                    reportSettings = String.Empty

                End If

                ' Check if graph is selected and if rows exist, otherwise create empty table
                ' WO 28083
                ' Sets count of transactions grouped by transaction type 
                ' for graph on Transactions report. 
                If includeGraph AndAlso returnTable.Rows.Count > 0 Then

                    Using cm As System.Data.Common.DbCommand = GetNewCommand()
                        ' The count query groups matching rows by TransType into TransNo. It
                        ' repeats the main query's site, date, type, people/credential and
                        ' panel/access conditions on its own command. It runs only when the main
                        ' query returned at least one row.
                        Dim sql As String = String.Format("SELECT COUNT(TransType) AS TransNo, TransType FROM Alarm WITH (NOLOCK) " &
                                                          "WHERE (Type = 1 OR Type = 2) AND Site_ID IN ({0}) " &
                                                          "AND ([DateTime] BETWEEN @StartDate AND @EndDate) ", siteParmList)

                        ' Parameters for the site.
                        For i As Integer = 0 To siteParms.Length - 1
                            cm.Parameters.Add(CreateParameterCheckValue(siteParms(i), Enums.DbDataType.UniqueIdentifier, siteIDs(i)))
                        Next

                        ' Type placeholders are rebound because this is a new command with an
                        ' empty parameter collection.
                        If transactionTypes.Count > 0 Then
                            sql &= String.Format("AND TransType IN ({0}) ", transactionTypeParmList)
                            For i As Integer = 0 To transactionTypeParms.Length - 1
                                cm.Parameters.Add(CreateParameterCheckValue(transactionTypeParms(i), Enums.DbDataType.Int, transactionTypes(i)))
                            Next
                        End If

                        ' This is the same temp-table switch as the main query. The tables are
                        ' created again here because this command is a new batch.
                        If peopleIDs.Count > 1000 Or credentialIDs.Count > 1000 Then 'see WO 47483

                            If peopleIDs.Count > 0 Then
                                Dim peopleIDsCreateTempTable As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
                                For Each peopleID In peopleIDs
                                    peopleIDsCreateTempTable += "INSERT INTO #PeopleIDs (ID) VALUES ('" & peopleID.ToString & "');"
                                Next

                                If credentialIDs.Count > 0 Then

                                    Dim credentialIDsCreateTempTable As String = "CREATE TABLE #CredentialIDs (ID uniqueidentifier NOT NULL);"
                                    For Each credentialID In credentialIDs
                                        credentialIDsCreateTempTable += "INSERT INTO #CredentialIDs (ID) VALUES ('" & credentialID.ToString & "');"
                                    Next

                                    ' As in the main query, the people and credential conditions
                                    ' are joined by OR.
                                    sql = peopleIDsCreateTempTable & credentialIDsCreateTempTable & sql & "AND (Person_ID IN (SELECT ID FROM #PeopleIDs) OR Credential_ID IN (SELECT ID FROM #CredentialIDs)) "

                                Else

                                    sql = peopleIDsCreateTempTable & sql & "AND Person_ID IN (SELECT ID FROM #PeopleIDs) "

                                End If

                            Else

                                If credentialIDs.Count > 0 Then

                                    Dim credentialIDsCreateTempTable As String = "CREATE TABLE #CredentialIDs (ID uniqueidentifier NOT NULL);"
                                    For Each credentialID In credentialIDs
                                        credentialIDsCreateTempTable += "INSERT INTO #CredentialIDs (ID) VALUES ('" & credentialID.ToString & "');"
                                    Next

                                    sql = credentialIDsCreateTempTable & sql & "AND Credential_ID IN (SELECT ID FROM #CredentialIDs) "

                                End If

                            End If

                        Else

                            ' Combinations of people and credentials.
                            If peopleIDs.Count > 0 Then
                                ' Person and credential placeholders are bound again on this
                                ' command in the same way as in the main query.
                                If credentialIDs.Count > 0 Then
                                    sql &= String.Format("AND (Person_ID IN ({0}) OR Credential_ID IN ({1})) ", peopleParmList, credentialParmList)
                                    For i As Integer = 0 To credentialParms.Length - 1
                                        cm.Parameters.Add(CreateParameterCheckValue(credentialParms(i), Enums.DbDataType.UniqueIdentifier, credentialIDs(i)))
                                    Next
                                Else
                                    sql &= String.Format("AND Person_ID IN ({0}) ", peopleParmList)
                                End If
                                For i As Integer = 0 To peopleParms.Length - 1
                                    cm.Parameters.Add(CreateParameterCheckValue(peopleParms(i), Enums.DbDataType.UniqueIdentifier, peopleIDs(i)))
                                Next
                            Else
                                If credentialIDs.Count > 0 Then
                                    sql &= String.Format("AND Credential_ID IN ({0}) ", credentialParmList)
                                End If
                                For i As Integer = 0 To credentialParms.Length - 1
                                    cm.Parameters.Add(CreateParameterCheckValue(credentialParms(i), Enums.DbDataType.UniqueIdentifier, credentialIDs(i)))
                                Next
                            End If

                        End If

                        ' The panel and access-unit combinations match the main query, so the
                        ' counts follow the same location rules.
                        If panelIDs.Count > 0 Then

                            For i As Integer = 0 To panelParms.Length - 1
                                cm.Parameters.Add(CreateParameterCheckValue(panelParms(i), Enums.DbDataType.UniqueIdentifier, panelIDs(i)))
                            Next

                            If accessUnitIDs.Count > 0 Then

                                For i As Integer = 0 To accessTypeDeviceParms.Length - 1
                                    cm.Parameters.Add(CreateParameterCheckValue(accessTypeDeviceParms(i), Enums.DbDataType.UniqueIdentifier, accessUnitIDs(i)))
                                Next

                                sql &= String.Format("AND (AccessType_ID IN ({0}) OR (Panel_ID IN ({1}) AND AccessType_ID IS NULL)) ", accessTypeDeviceParmList, panelParmList)

                            Else

                                sql &= String.Format("AND Panel_ID IN ({0}) AND AccessType_ID IS NULL ", panelParmList)

                            End If

                        Else

                            If accessUnitIDs.Count > 0 Then

                                For i As Integer = 0 To accessTypeDeviceParms.Length - 1
                                    cm.Parameters.Add(CreateParameterCheckValue(accessTypeDeviceParms(i), Enums.DbDataType.UniqueIdentifier, accessUnitIDs(i)))
                                Next

                                sql &= String.Format("AND AccessType_ID IN ({0}) ", accessTypeDeviceParmList)

                            End If

                        End If

                        ' The date bounds are the converted values used by the main query.
                        cm.Parameters.Add(CreateParameterWithValue("@StartDate", Enums.DbDataType.DateTime, localStartDate))
                        cm.Parameters.Add(CreateParameterWithValue("@EndDate", Enums.DbDataType.DateTime, localEndDate))

                        ' GROUP BY has to follow every WHERE addition, so nothing may be appended
                        ' to the filter after this point.
                        sql &=
                            " GROUP BY TransType;"

                        cm.CommandTimeout = ReportTimeout

                        ' The temp tables are dropped again at the end of this batch, and the time
                        ' limit is lifted for the larger batch.
                        If peopleIDs.Count > 1000 Or credentialIDs.Count > 1000 Then 'see WO 47483
                            sql &= "IF OBJECT_ID('tempdb..#PeopleIDs') IS NOT NULL DROP TABLE #PeopleIDs;IF OBJECT_ID('tempdb..#CredentialIDs') IS NOT NULL DROP TABLE #CredentialIDs;"
                            cm.CommandTimeout = 0
                        End If

                        cm.CommandText = sql
                        cm.Connection = cn

                        Using da As System.Data.Common.DbDataAdapter = GetNewDataAdapter(cm)
                            ' The table is named "TransactionCounter" so callers can find it by
                            ' name; its columns are TransNo and TransType.
                            da.Fill(returnDataSet, "TransactionCounter")
                        End Using
                    End Using

                End If

            End Using

            ' Create table relevant to java applet (same table design).
            Dim transactionsTable As New DataTable("Transactions")
            ' Build table columns.
            transactionsTable.Columns.Add(New DataColumn("Site", GetType(String)))
            ' Column names and types are fixed. DeviceID, PersonID and CredentialID are Guid, and
            ' TransactionDate is a String column even though it can receive a DateTime below.
            transactionsTable.Columns.Add(New DataColumn("Panel", GetType(String)))
            transactionsTable.Columns.Add(New DataColumn("DeviceID", GetType(System.Guid)))
            transactionsTable.Columns.Add(New DataColumn("Device", GetType(String)))
            transactionsTable.Columns.Add(New DataColumn("Transaction", GetType(String)))
            transactionsTable.Columns.Add(New DataColumn("TransactionType", GetType(Integer)))
            transactionsTable.Columns.Add(New DataColumn("PersonID", GetType(Guid)))
            transactionsTable.Columns.Add(New DataColumn("Person", GetType(String)))
            transactionsTable.Columns.Add(New DataColumn("CredentialID", GetType(Guid)))
            transactionsTable.Columns.Add(New DataColumn("Credential", GetType(String)))
            transactionsTable.Columns.Add(New DataColumn("TransactionDate", GetType(String)))
            ' One chosen field adds OptionalField1, and two add OptionalField2 as well. The
            ' mapping loop checks the same counts before writing these cells.
            If commonOptionalFieldIDs.Count > 0 Then
                transactionsTable.Columns.Add(New DataColumn("OptionalField1", GetType(String)))
                If commonOptionalFieldIDs.Count = 2 Then
                    transactionsTable.Columns.Add(New DataColumn("OptionalField2", GetType(String)))
                End If
            End If
            If includeCategory Then
                ' AlarmType and PersonType exist only under their flags, and the loop writes them
                ' under the same flags, so column creation and row filling must stay in step.
                transactionsTable.Columns.Add(New DataColumn("AlarmType", GetType(Integer)))
            End If

            If includePersonType Then
                transactionsTable.Columns.Add(New DataColumn("PersonType", GetType(String)))
            End If

            ' Populate it from the existing table.
            Dim newRow As DataRow = Nothing

            'TFS 25790
            Dim isAmazonLicense = SoftwareRegistration.IsAmazonLicense

            'TFS 27328
            Dim timeFormat As Boolean = False
            ' timeFormat turns true only when AppSettings exists and TransactionReportTimeFormat
            ' is set. A missing settings object leaves the default date output.
            If Not Global.Valvivio.ApplicationSettings.AppSettings Is Nothing Then
                If Global.Valvivio.ApplicationSettings.AppSettings.TransactionReportTimeFormat = True Then
                    timeFormat = True
                End If
            End If

            For Each row As DataRow In returnTable.Rows
                ' newRow is reused as the variable for each freshly created row, and each row is
                ' added to the table at the end of its iteration.
                newRow = transactionsTable.NewRow

                ' Every row scans the site, panel, device and transaction name tables for its IDs,
                ' so the work grows with the row count times the table sizes. (0) takes the first
                ' match.
                Dim siteName = From r In siteNamesDataTable Where r.Item("Guid") = row("Site_ID") Select r("Name")
                newRow("Site") = siteName(0)

                Dim panelName = From r In panelNamesDataTable Where r.Item("Guid") = row("Panel_ID") Select r("Name")
                newRow("Panel") = panelName(0)

                ' Device text prefers the row's Location. Only when Location is null is the name
                ' looked up by AccessType_ID, and with neither value the cell is empty.
                If IsDBNull(row.Item("Location")) Then

                    If IsDBNull(row.Item("AccessType_ID")) Then

                        newRow("Device") = String.Empty

                    Else

                        Dim deviceName = From r In deviceNamesDataTable Where r.Item("Guid") = row.Item("AccessType_ID") Select r("Name")
                        newRow("Device") = deviceName(0)

                    End If

                Else

                    newRow("Device") = row.Item("Location")

                End If

                If IsDBNull(row.Item("AccessType_ID")) Then
                    ' Guid.Empty marks "no device", so DeviceID never holds DBNull, unlike
                    ' PersonID and CredentialID.
                    newRow("DeviceID") = Guid.Empty
                Else
                    newRow("DeviceID") = row.Item("AccessType_ID")
                End If

                ' The numeric type is kept next to its description so callers can group or match
                ' on the value.
                newRow("TransactionType") = row.Item("TransType")

                Dim transactionTypeName = From r In transactionNamesDataTable Where r.Item("ID") = row.Item("TransType") Select r("Description")
                newRow("Transaction") = transactionTypeName(0)

                ' PersonID and CredentialID stay DBNull when the alarm row has none.
                If Not IsDBNull(row.Item("Person_ID")) Then newRow("PersonID") = row.Item("Person_ID")

                ' Person is the row's own GivenName and Surname joined by one space. If either
                ' part is null, the whole cell is empty.
                If IsDBNull(row.Item("GivenName")) OrElse IsDBNull(row.Item("Surname")) Then
                    newRow("Person") = String.Empty
                Else
                    newRow("Person") = row.Item("GivenName") & " " & row.Item("Surname")
                End If

                If Not IsDBNull(row.Item("Credential_ID")) Then newRow("CredentialID") = row.Item("Credential_ID")

                ' A credential number of "0" is treated the same as a missing credential and shown
                ' as an empty cell.
                If IsDBNull(row.Item("Credential_Number")) OrElse row.Item("Credential_Number").ToString = "0" Then
                    newRow("Credential") = String.Empty
                Else
                    newRow("Credential") = row.Item("Credential_Number")
                End If

                ' Convert dates to regional timezone
                Dim d1 As DateTime = Utils.ConvertDateFromUTCDate(CType(row.Item("DateTime"), DateTime), regionalTimeZoneInfo)


                'TFS 25790
                If isAmazonLicense Then
                    ' With the license flag, the date uses Utils.DateFormatWithMilliseconds,
                    ' replaced by "yyyy-MM-dd HH:mm:ss:fff" when timeFormat is also on. timeFormat
                    ' alone gives "yyyy-MM-dd HH:mm:ss". Otherwise the DateTime is stored and the
                    ' String column turns it into text.
                    newRow("TransactionDate") = d1.ToString(Utils.DateFormatWithMilliseconds)
                    'TFS 27328
                    If timeFormat = True Then
                        ' Format with an empty pattern leaves the already formatted string as it
                        ' is, so the ToString pattern alone shapes the text. Note that the
                        ' milliseconds follow a colon.
                        newRow("TransactionDate") = Format(d1.ToString("yyyy-MM-dd HH:mm:ss:fff"), "")
                    End If
                ElseIf timeFormat = True Then
                    newRow("TransactionDate") = Format(d1.ToString("yyyy-MM-dd HH:mm:ss"), "")
                Else
                    newRow("TransactionDate") = d1
                End If

                If commonOptionalFieldIDs.Count > 0 Then
                    If IsDBNull(row.Item("OptionalField1")) Then
                        newRow("OptionalField1") = String.Empty
                    Else
                        newRow("OptionalField1") = row.Item("OptionalField1")
                    End If
                    ' OptionalField2 is written only when exactly two fields were chosen, matching
                    ' the column added above.
                    If commonOptionalFieldIDs.Count = 2 Then
                        If IsDBNull(row.Item("OptionalField2")) Then
                            newRow("OptionalField2") = String.Empty
                        Else
                            newRow("OptionalField2") = row.Item("OptionalField2")
                        End If
                    End If
                End If

                If includeCategory Then
                    If IsDBNull(row.Item("Type")) Then
                        ' A null Type becomes 0 so that the Integer column never holds DBNull.
                        newRow("AlarmType") = 0
                    Else
                        newRow("AlarmType") = row.Item("Type")
                    End If
                End If

                If includePersonType Then
                    If IsDBNull(row.Item("PersonType")) Then
                        newRow("PersonType") = String.Empty
                    ElseIf row.Item("PersonType").ToString.Equals("Employee") Or row.Item("PersonType").ToString.Equals("Visitor") Then
                        newRow("PersonType") = Utils.GetResource(CType(row.Item("PersonType"), String))

                    Else
                        newRow("PersonType") = row.Item("PersonType")
                    End If
                End If

                ' Rows are added in returnTable's order, so the SQL's newest-first ordering
                ' carries through to the report.
                transactionsTable.Rows.Add(newRow)
            Next

            ' The Transactions table goes in last, after any optional-field names table and the
            ' TransactionCounter table.
            returnDataSet.Tables.Add(transactionsTable)

            ' The same DataSet collects every table, and reportSettings was already set inside the
            ' connection block.
            Return returnDataSet

        End Function

#End Region

    End Class

End Namespace
