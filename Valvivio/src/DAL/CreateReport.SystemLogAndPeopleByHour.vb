' Builds two report tables from the database with parameterised SQL that is assembled at run time.
' SystemLog adds one filter clause for each enabled search flag to a base query over system
' transactions, then fills a DataTable through a data adapter, newest first. TotalPeopleByHour
' pre-fills 24 hourly rows for today and counts matching Alarm rows per local hour for a set of
' readers. It can also list the doors of those readers as a settings text. Both methods open their
' own connection and return Nothing when it cannot be opened, and both bind lists of IDs as
' numbered @ID parameters joined into an IN list.
Imports Valvivio.Enums
Imports System.Data.Common

Namespace DAL
Partial Class CreateReport

    ''' <summary>
    ''' The flags decide which filters apply, and an optional value is only read when its flag is
    ''' set. Date range, updated-by and transaction type are applied whenever their flag is on, even
    ''' if the value was left at its default. Workstation, name and details are skipped when the
    ''' text is blank. Returns Nothing if the connection fails, otherwise a table that may be empty.
    ''' </summary>
    Friend Shared Function SystemLog(ByVal siteIDs As List(Of Guid), ByVal includeSystemLogsAcrossSites As Boolean, ByVal searchByDateRange As Boolean, ByVal searchByUpdatedBy As Boolean, ByVal searchByWorkstation As Boolean, ByVal searchByTransactionType As Boolean, _
                                     ByVal searchByObjectType As Boolean, ByVal searchByName As Boolean, ByVal searchByDetails As Boolean, ByVal maxNumber As Integer, _
                                     Optional ByVal startTime As DateTime = Nothing, Optional ByVal endTime As DateTime = Nothing, _
                                     Optional ByVal updatedByID As Guid = Nothing, Optional ByVal workstation As String = Nothing, Optional ByVal transactionType As Integer = -1, _
                                     Optional ByVal objectType As Global.Valvivio.Enums.ObjectType = Global.Valvivio.Enums.ObjectType.All, Optional ByVal name As String = Nothing, Optional ByVal details As String = Nothing) As DataTable

        Dim dt As New DataTable   'Stores the data

        Using connection As DbConnection = Common.GetNewConnection
            If Not Common.OpenConnection(connection) Then
                Return Nothing
            End If

            Using command As DbCommand = Common.GetNewCommand()

                ' TOP is filled in from maxNumber as text, and together with the final ORDER BY it
                ' keeps the newest maxNumber rows. The inner join drops transactions whose
                ' principal row is missing. The left join keeps rows without a site, and their
                ' SiteName is then null.
                Dim query As String = String.Format("SELECT TOP {0} SystemTransaction.*, [Site].Name AS SiteName, ValvivioPrincipal.GivenName + ' ' + ValvivioPrincipal.Surname AS UserName " & _
                                                    "FROM SystemTransaction WITH (NOLOCK) " & _
                                                    "LEFT OUTER JOIN [Site] ON [Site].ID = SystemTransaction.Site_ID " & _
                                                    "INNER JOIN ValvivioPrincipal ON ValvivioPrincipal.ID = SystemTransaction.ValvivioPrincipal_ID ", maxNumber)

                ' Each site ID gets its own parameter, @ID0, @ID1 and so on, in list order, so the
                ' placeholder at index i is bound to siteIDs(i). For two sites with
                ' includeSystemLogsAcrossSites the clause reads WHERE (SystemTransaction.Site_ID
                ' IN (@ID0,@ID1) OR SystemTransaction.Site_ID Is NULL).
                If siteIDs.Count > 0 Then
                    Dim parameters As String() = siteIDs.Select(Function(s, i) "@ID" & i.ToString).ToArray
                    Dim siteIDsFilter As String = String.Join(",", parameters)
                    For i As Integer = 0 To parameters.Length - 1
                        command.Parameters.Add(Common.CreateParameterCheckValue(parameters(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next
                    query &= String.Format("WHERE (SystemTransaction.Site_ID IN ({0}) ", siteIDsFilter)
                    ' The parentheses group the OR, so the AND filters appended later apply to
                    ' both site branches.
                    If includeSystemLogsAcrossSites Then
                        query &= "OR SystemTransaction.Site_ID Is NULL) "
                    Else
                        query &= ") "
                    End If
                Else
                    ' With no sites given, only transactions not tied to any site are returned.
                    ' The AND clauses appended later rely on a WHERE always being present.
                    query &= "WHERE SystemTransaction.Site_ID Is NULL "
                End If

                If searchByDateRange Then
                    query &= "AND (TransactionDate BETWEEN @StartDate AND @EndDate) "
                    ' Both bounds are converted to UTC before the comparison, and BETWEEN includes
                    ' rows that fall exactly on either end.
                    command.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startTime)))
                    command.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endTime)))
                End If

                If searchByUpdatedBy Then
                    query &= "AND ValvivioPrincipal_ID = @Principal_ID "
                    command.Parameters.Add(Common.CreateParameterCheckValue("@Principal_ID", DbDataType.UniqueIdentifier, updatedByID))
                End If

                ' The surrounding percent signs make this a contains match, so 'desk' finds
                ' 'FrontDesk01'. The same pattern is used for name and details below.
                If searchByWorkstation AndAlso Not String.IsNullOrWhiteSpace(workstation) Then
                    query &= "AND Workstation LIKE @Workstation "
                    command.Parameters.Add(Common.CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 257, "%" & workstation & "%"))
                End If

                If searchByTransactionType Then
                    query &= "AND Type = @TransactionType "
                    command.Parameters.Add(Common.CreateParameterCheckValue("@TransactionType", DbDataType.Int, transactionType))
                End If

                If searchByObjectType Then
                    ' Filtering on ValvivioPrincipal also returns rows logged as ValvivioIdentity.
                    ' ObjectType is compared against the enum name, which is why ToString is used.
                    If objectType = Global.Valvivio.Enums.ObjectType.ValvivioPrincipal Then
                        query &= "AND ObjectType IN (@ObjectType, @OtherType) "
                        command.Parameters.Add(Common.CreateParameterWithValue("@OtherType", DbDataType.NVarChar, 255, Global.Valvivio.Enums.ObjectType.ValvivioIdentity.ToString))
                    Else
                        query &= "AND ObjectType = @ObjectType "
                    End If
                    ' @ObjectType is added after the branch because both forms of the clause need
                    ' it.
                    command.Parameters.Add(Common.CreateParameterWithValue("@ObjectType", DbDataType.NVarChar, 255, objectType.ToString))
                End If

                If searchByName AndAlso Not String.IsNullOrWhiteSpace(name) Then
                    query &= "AND ObjectString LIKE @ObjectString "
                    command.Parameters.Add(Common.CreateParameterWithValue("@ObjectString", DbDataType.NVarChar, 257, "%" & name & "%"))
                End If

                If searchByDetails AndAlso Not String.IsNullOrWhiteSpace(details) Then
                    query &= "AND DescriptionFormat LIKE @DescriptionFormat "
                    command.Parameters.Add(Common.CreateParameterWithValue("@DescriptionFormat", DbDataType.NVarChar, -1, "%" & details & "%"))
                End If

                query &= "ORDER BY TransactionDate DESC"

                command.CommandText = query
                command.Connection = connection
                ' ReportTimeout is passed to the adapter, and Fill creates the result columns in
                ' the empty table.
                Using dataAdapter As DbDataAdapter = Common.GetNewDataAdapter(command, ReportTimeout)
                    dataAdapter.Fill(dt)
                End Using
            End Using
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' startDate and endDate are always overwritten with today's bounds and handed back to the
    ''' caller. When readerIDs is empty it is filled in place, so the caller's list ends up holding
    ''' the loaded IDs. reportSettings is only assigned when includeReportSettings is True. Returns
    ''' Nothing if the connection fails or no readers are found.
    ''' </summary>
    Friend Shared Function TotalPeopleByHour(siteID As Guid, siteName As String, readerIDs As List(Of Guid), ByRef startDate As DateTime, ByRef endDate As DateTime, includeReportSettings As Boolean, ByRef reportSettings As String) As DataTable
        Dim dtReport As New DataTable("TotalPeople")

        ' Rows are later addressed by position, so row index h must stand for local hour h.
        dtReport.Columns.Add(New DataColumn("ID", GetType(Integer)))
        dtReport.Columns.Add(New DataColumn("GrantedHour", GetType(String)))
        dtReport.Columns.Add(New DataColumn("GrantedCounter", GetType(Integer)))
        dtReport.Columns.Add(New DataColumn("SiteID", GetType(Guid)))
        dtReport.Columns.Add(New DataColumn("SiteName", GetType(String)))

        'Sets the date range
        startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
        endDate = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)

        ' The range starts at 00:00, so entries from midnight onwards are
        ' counted.
        Dim utcStartDate As DateTime = Utils.ConvertDateToUTCDate(startDate)
        ' Whole-hour UTC offset, added back in SQL to get local hours. For example, at UTC+2 the
        ' UTC start is 22:00 and the local start is 00:00, giving 2. Today's offset is used for
        ' the whole day.
        Dim startHour As Integer = CInt(DateDiff(DateInterval.Hour, utcStartDate, startDate))

        Using connection As DbConnection = Common.GetNewConnection(True)
            If Not Common.OpenConnection(connection) Then
                Return Nothing
            End If

            'Gets the Reader IDs from the settings for this report
            If readerIDs.Count = 0 Then
                ' An empty readerIDs means the readers saved for this site are used instead.
                Using command As DbCommand = Common.GetNewCommand("SELECT Reader_ID FROM TotalPeopleByHourReportReaders WHERE Site_ID = @Site_ID", connection, ReportTimeout)
                    command.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Using reader As DbDataReader = command.ExecuteReader
                        If reader.HasRows Then
                            While reader.Read
                                readerIDs.Add(DirectCast(reader("Reader_ID"), Guid))
                            End While
                        End If
                    End Using
                End Using
            End If

            ' With no readers the IN list would be empty, so no table is produced.
            If readerIDs.Count = 0 Then
                Return Nothing
            End If

            Dim parameters As String() = readerIDs.Select(Function(r, i) "@ID" & i.ToString).ToArray
            Dim readerIDsFilter As String = String.Join(",", parameters)

            ' Only the local copy of siteName is replaced, and the looked-up name is written into
            ' every row.
            If siteName.Length = 0 Then
                siteName = Site.GetName(siteID, connection)
            End If

            'Populates the datatable with every hour
            For i As Integer = 1 To 24
                Dim dr As DataRow = dtReport.NewRow()
                dr("ID") = i
                ' ID runs from 1 to 24 while the label starts at the hour before. For example, i =
                ' 1 gives '00 - 01' at row index 0.
                dr("GrantedHour") = String.Format("{0:00} - {1:00}", i - 1, i)
                dr("GrantedCounter") = 0
                dr("SiteID") = siteID
                dr("SiteName") = siteName
                dtReport.Rows.Add(dr)
            Next

            'Gets the Total number of People entering the building by hour for this Site
            Using command As DbCommand = Common.GetNewCommand(String.Format("SELECT DATEPART(HOUR, DATEADD(hh, {0}, [DateTime])) AS GrantedHour, COUNT(AccessType_ID) AS GrantedCounter " & _
                                        "FROM Alarm " & _
                                        "WHERE AccessType_ID IN ({1}) AND TransType IN (1, 61, 79, 80) AND ([DateTime] BETWEEN @StartDate AND @EndDate) " & _
                                        "GROUP BY DATEPART(HOUR, DATEADD(hh, {0}, [DateTime]))", startHour, readerIDsFilter), connection, ReportTimeout)

                ' The query shifts each stored UTC time by startHour before taking its hour, so
                ' counts are grouped by local hour 0 to 23. Only Alarm rows for the listed
                ' readers, with the listed TransType values and inside today's range, are counted.
                ' Each command has its own parameter collection, so the @ID names are bound again
                ' here.
                For i As Integer = 0 To parameters.Length - 1
                    command.Parameters.Add(Common.CreateParameterCheckValue(parameters(i), DbDataType.UniqueIdentifier, readerIDs(i)))
                Next
                command.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, utcStartDate))
                command.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                Using reader As DbDataReader = command.ExecuteReader
                    If reader.HasRows Then
                        While reader.Read
                            ' The local hour is used directly as the row index. A UTC 07:30 entry
                            ' at UTC+2 becomes hour 9 and lands in row index 9, labelled '09 -
                            ' 10'. Hours with no rows keep their preset count of 0.
                            dtReport.Rows(CInt(reader("GrantedHour")))("GrantedCounter") = reader("GrantedCounter")
                        End While
                    End If
                End Using
            End Using

            If includeReportSettings Then
                'Gets the list of Doors included in this report
                Dim readerSettings As New Text.StringBuilder
                Dim readers As New List(Of String)
                ' Reuses the same @ID placeholder names, rebound to the same reader IDs for this
                ' new command.
                Using command As DbCommand = Common.GetNewCommand(String.Format("SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID WHERE DoorReaders.Reader_ID IN ({0})", readerIDsFilter), connection, ReportTimeout)
                    For i As Integer = 0 To parameters.Length - 1
                        command.Parameters.Add(Common.CreateParameterCheckValue(parameters(i), DbDataType.UniqueIdentifier, readerIDs(i)))
                    Next
                    Using reader As DbDataReader = command.ExecuteReader
                        If reader.HasRows Then
                            While reader.Read
                                readers.Add(CStr(reader("Name")))
                            End While
                        End If
                    End Using
                End Using
                ' The label comes from a resource string and the door names are joined with
                ' commas. A door linked to several of the selected readers appears once per
                ' reader. With no matching doors the list part is empty.
                readerSettings.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedReaders"), String.Join(", ", readers)))

                reportSettings = readerSettings.ToString
            End If
        End Using

        ' When this line is reached the table always has 24 rows, whether or not any entries
        ' matched.
        Return dtReport
    End Function

End Class
End Namespace
