' Keeps an in-memory DataTable of site-to-time-zone links in step with the SiteTimeZones database
' table. A shared data adapter, built once, loads one site at a time through Populate, which
' GetSiteTimeZones calls. Create, Add and Delete edit rows in memory, and Save writes them through
' the adapter's stored procedures inside a transaction the caller supplies. Rows that are loaded
' or committed, and rows that Populate finds gone from the database, are announced through the
' shared SiteTimeZonesChanged event. Other methods query the database directly to count schedules,
' pick a free time zone number or check whether a link still exists.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    ''' <summary>
    ''' Event data that carries a list of changed IDs.
    ''' </summary>
    Friend Class SiteChangedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The list reference is stored as given, so later edits the caller makes to that list show
        ''' through ChangedIDs.
        ''' </summary>
        Public Sub New(ids As List(Of Guid))
            ChangedIDs = ids
        End Sub

        Public Property ChangedIDs As List(Of Guid)
    End Class

    ''' <summary>
    ''' TimeZoneSettingsBySite data access class.
    ''' </summary>
    ''' <remarks>TimeZoneSettings is actually the join table holding the information for
    ''' which cards/groups/users have access.</remarks>
    Friend Class JoinSiteTimeZones

        ''' <summary>
        ''' Table name shared by the schema fill, the dataset lookups and the Select filters in
        ''' Populate.
        ''' </summary>
        Protected Shared tableName As String = "SiteTimeZones"
        Private Shared table As DataTable
        ''' <summary>
        ''' Built by the initializer, which VB runs before the shared constructor body, so every
        ''' method sees a ready adapter.
        ''' </summary>
        Protected Shared theAdapter As DbDataAdapter = CreateSiteTimeZonesDataAdapter()

        ''' <summary>
        ''' Listeners receive both real DataTable row events (forwarded by Row_Changed) and
        ''' synthetic Delete events that Populate raises.
        ''' </summary>
        Public Shared Event SiteTimeZonesChanged(e As DataRowChangeEventArgs)

        Shared Sub New()
            table = CreateTableAndFillSchema(tableName)
            ' Hooking RowChanged here means every row event on the cached table passes through the
            ' filter in Row_Changed.
            AddHandler table.RowChanged, AddressOf Row_Changed
        End Sub

        ''' <summary>
        ''' Only the select command gets its own connection, so Populate can open it directly; the
        ''' other three commands are run through Common.Save with a transaction.
        ''' </summary>
        Private Shared Function CreateSiteTimeZonesDataAdapter() As DbDataAdapter
            Dim dataAdapter As DbDataAdapter = GetNewDataAdapter()
            Dim selectCommand As DbCommand = GetNewCommand()
            Dim insertCommand As DbCommand = GetNewCommand()
            Dim updateCommand As DbCommand = GetNewCommand()
            Dim deleteCommand As DbCommand = GetNewCommand()

            ' build select command for TimeZoneSettingsBySite
            selectCommand.CommandText = "SELECT * FROM SiteTimeZones WHERE Site_ID = @Site_ID ORDER BY TimeZoneNumber"
            selectCommand.Connection = GetNewConnection()
            ' The site parameter has no fixed value here; Populate writes the Site_ID it needs
            ' before each fill.
            selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            dataAdapter.SelectCommand = selectCommand

            ' build insert command for TimeZoneSettingsBySite
            insertCommand.CommandText = "InsertSiteTimeZones"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@TimeZoneNumber", DbDataType.Int, 4, "TimeZoneNumber", DataRowVersion.Current, False, ParameterDirection.Input))
            dataAdapter.InsertCommand = insertCommand

            ' build update command for TimeZoneSettingsBySite
            updateCommand.CommandText = "UpdateSiteTimeZones"
            updateCommand.CommandType = CommandType.StoredProcedure
            ' Current key values are sent alongside the Original key and RowVersion, so an edited
            ' key reaches the procedure both as it was and as it is now.
            updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            dataAdapter.UpdateCommand = updateCommand

            deleteCommand.CommandText = "sp_deleteTimeZoneSettingBySite"
            deleteCommand.CommandType = CommandType.StoredProcedure
            ' CommandTimeout is measured in seconds.
            deleteCommand.CommandTimeout = 300
            ' Delete parameters read the Original version because a deleted DataRow has no Current
            ' values to bind.
            deleteCommand.Parameters.Add(CreateParameter("@siteID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@timeZoneID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            dataAdapter.DeleteCommand = deleteCommand

            Return dataAdapter
        End Function

        ''' <summary>
        ''' Loads one site's rows into a scratch clone, reports cached rows that the database no
        ''' longer has, then merges the fresh rows into the shared table. When keepChanges is set,
        ''' pending local edits are folded into the fresh data first so they survive the reload.
        ''' </summary>
        Public Shared Sub Populate(siteID As Guid, Optional keepChanges As Boolean = False)
            Dim additionalDataTable As DataTable
            Dim changesToKeep As DataTable = Nothing
            If DatabaseState.CanConnect Then
                ' An empty column set means the schema was never loaded; if FillSchema also fails,
                ' nothing is loaded.
                If table.Columns.Count <> 0 OrElse FillSchema(table) Then
                    additionalDataTable = ds.Tables(tableName).Clone()
                    ' The shared select command and its connection are locked so another caller
                    ' cannot change @Site_ID or close the connection during this fill.
                    SyncLock theAdapter.SelectCommand
                        theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                        Try
                            theAdapter.SelectCommand.Connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            ' A failed open marks the database unreachable for other callers and
                            ' leaves the cache untouched.
                            DatabaseState.CanConnect = False
                            Return
                        End Try
                        Try
                            theAdapter.Fill(additionalDataTable)
                        Finally
                            theAdapter.SelectCommand.Connection.Close()
                        End Try
                    End SyncLock
                    ' GetChanges returns copies, so the edits below change only the snapshot, not
                    ' the rows in the cache.
                    If keepChanges Then
                        changesToKeep = table.GetChanges()
                    End If
                    ' Takes unchanged and modified rows as seen before editing, then adds deleted
                    ' rows, leaving out the three special time zone IDs.
                    Dim leftovers As New List(Of DataRow)(table.[Select](String.Format("Site_ID='{0}' AND TimeZone_ID<>'{1}' AND TimeZone_ID<>'{2}' AND TimeZone_ID<>'{3}'", siteID, TimeZone.AllDayTimeZoneID, TimeZone.NATimeZoneID, TimeZone.AlwaysTimeZoneID), Nothing, DataViewRowState.Unchanged Or DataViewRowState.ModifiedOriginal))
                    leftovers.AddRange(table.[Select](String.Format("Site_ID='{0}' AND TimeZone_ID<>'{1}' AND TimeZone_ID<>'{2}' AND TimeZone_ID<>'{3}'", siteID, TimeZone.AllDayTimeZoneID, TimeZone.NATimeZoneID, TimeZone.AlwaysTimeZoneID), Nothing, DataViewRowState.Deleted))
                    For Each theLeftover As DataRow In leftovers
                        If theLeftover.HasVersion(DataRowVersion.Original) Then
                            ' Deleted and modified rows are looked up by their Original key
                            ' because their current key may be missing or edited.
                            Dim version As DataRowVersion = If(theLeftover.RowState = DataRowState.Deleted Or theLeftover.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                            ' A cached row whose key the fresh fetch lacks has been removed from
                            ' the database since it was last loaded.
                            If additionalDataTable.Rows.Find(New Object() {theLeftover("Site_ID", version), theLeftover("TimeZone_ID", version)}) Is Nothing Then
                                If Not CType(theLeftover("TimeZone_ID", DataRowVersion.Original), Guid) = TimeZone.NATimeZoneID AndAlso Not CType(theLeftover("TimeZone_ID", DataRowVersion.Original), Guid) = TimeZone.AllDayTimeZoneID AndAlso Not CType(theLeftover("TimeZone_ID", DataRowVersion.Original), Guid) = TimeZone.AlwaysTimeZoneID Then
                                    ' only need to raise the event if the row was not N/A or All Day or AlwaysTimeZone
                                    RaiseEvent SiteTimeZonesChanged(New DataRowChangeEventArgs(theLeftover, DataRowAction.Delete))
                                End If
                            End If
                        End If
                    Next
                    If changesToKeep IsNot Nothing Then
                        For Each row As DataRow In changesToKeep.Rows
                            If row.RowState = DataRowState.Added Then
                                ' Pending additions carry TimeZoneNumber -1 into the merges below.
                                row("TimeZoneNumber") = -1
                            End If
                        Next
                        ' preserveChanges True keeps the snapshot's pending values where they
                        ' collide with freshly fetched rows.
                        additionalDataTable.Merge(changesToKeep, True, MissingSchemaAction.Ignore)
                    End If
                    SyncLock table
                        ' preserveChanges False lets the fetched values overwrite the cached ones.
                        ' Merge never removes rows, so rows missing from the database stay cached
                        ' and the Delete event above is their only signal.
                        table.Merge(additionalDataTable, False, MissingSchemaAction.Ignore)
                    End SyncLock
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reloads the site first, then wraps each remaining join row for that site, skipping the
        ''' three special time zone IDs.
        ''' </summary>
        Public Shared Function GetSiteTimeZones(site As Global.Valvivio.Site) As IEnumerable(Of TimeZoneSettingsBySite)
            Populate(site.ID)
            ' No columns means the schema could not be loaded, so there are no rows to enumerate.
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of TimeZoneSettingsBySite)
            End If
            ' The query is deferred: rows are read and wrapped only when the caller enumerates the
            ' result.
            Return From joinTableRow As DataRow In ds.Tables(tableName)
                   Where Equals(joinTableRow("Site_ID"), site.ID) AndAlso Not Equals(joinTableRow("TimeZone_ID"), TimeZone.AllDayTimeZoneID) AndAlso Not Equals(joinTableRow("TimeZone_ID"), TimeZone.NATimeZoneID) AndAlso Not Equals(joinTableRow("TimeZone_ID"), TimeZone.AlwaysTimeZoneID)
                   Select New TimeZoneSettingsBySite(joinTableRow, site)
        End Function

        ''' <summary>
        ''' Returns a detached row that stays out of the table until Add is called.
        ''' </summary>
        Public Shared Function Create(siteID As Guid, timeZoneID As Guid, timeZoneNumber As UInteger) As DataRow
            Dim row As DataRow = ds.Tables(tableName).NewRow()
            row("Site_ID") = siteID
            row("TimeZone_ID") = timeZoneID
            ' The UInteger is converted to the column's type on assignment.
            row("TimeZoneNumber") = timeZoneNumber
            Return row
        End Function

        ''' <summary>
        ''' Looks up by the two-part primary key (Site_ID, TimeZone_ID); returns Nothing when no row
        ''' matches.
        ''' </summary>
        Public Shared Function Find(siteID As Guid, timeZoneID As Guid) As DataRow
            Return ds.Tables(tableName).Rows.Find(New Object() {siteID, timeZoneID})
        End Function

        ''' <summary>
        ''' Leaves TimeZoneNumber at the column's default, unlike the three-argument overload.
        ''' </summary>
        Public Shared Function Create(siteID As Guid, timeZoneID As Guid) As DataRow
            Dim row As DataRow = ds.Tables(tableName).NewRow()
            row("Site_ID") = siteID
            row("TimeZone_ID") = timeZoneID
            Return row
        End Function

        Public Shared Sub Delete(row As DataRow)
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Both Save overloads hand the shared adapter to Common.Save, so inserts, updates and
        ''' deletes go through the procedures set up above.
        ''' </summary>
        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(rowsToSave As DataRow(), transaction As DbTransaction)
            Common.Save(rowsToSave, theAdapter, transaction)
        End Sub

        Public Shared Sub Add(row As DataRow)
            ' A row that is already attached, or whose key is already present, is ignored without
            ' raising an error.
            If CBool(row.RowState = DataRowState.Detached) And Not ds.Tables(tableName).Rows.Contains(New Object() {row("Site_ID"), row("TimeZone_ID")}) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        End Sub

        Public Shared Sub AcceptChanges(row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(rows As DataRow())
            Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' Counts schedules not flagged Deleted whose time zone is linked to the site and has Type
        ''' 0. Returns 0 when the database is unreachable or the connection cannot be opened.
        ''' </summary>
        Public Shared Function GetNumberOfSchedules(siteID As Guid) As Integer
            If DatabaseState.CanConnect Then
                Dim toReturn As Integer = 0
                Using readerConnection As DbConnection = GetNewConnection()
                    Using readerCommand As DbCommand = GetNewCommand()
                        readerCommand.CommandText = "Select COUNT(*) As NumberOfSchedules From SiteTimeZones Join Schedule ON SiteTimeZones.TimeZone_ID = Schedule.TimeZone_ID Join [TimeZone] ON [TimeZone].ID = SiteTimeZones.TimeZone_ID WHERE SiteTimeZones.Site_ID = @SiteID AND Schedule.Deleted=0 AND [TimeZone].Type = 0"
                        readerCommand.Connection = readerConnection
                        readerCommand.Parameters.Add(CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, 16, siteID))
                        Try
                            readerConnection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                            Return 0
                        End Try
                        Using readerSchedule As DbDataReader = readerCommand.ExecuteReader()
                            If readerSchedule.HasRows Then
                                ' COUNT(*) yields one row, so the loop assigns once.
                                While readerSchedule.Read()
                                    toReturn = CInt(readerSchedule("NumberOfSchedules"))
                                End While
                            End If
                        End Using
                    End Using
                End Using
                Return toReturn
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Returns the next free TimeZoneNumber for the site among time zones of the given type, or
        ''' -1 when type 0 has no free number from 1 to 255.
        ''' </summary>
        Public Shared Function GetNextTimeZoneNumber(siteID As Guid, type As ScheduleTypes) As Integer
            Dim result As Integer = -1 ' default to -1
            Dim reservedNumbers As New List(Of Integer)()
            Using readerConnection As DbConnection = GetNewConnection()
                Using readerCommand As DbCommand = GetNewCommand()
                    readerCommand.CommandText = "Select TimeZoneNumber As TimeZoneNumber From SiteTimeZones INNER JOIN [TimeZone] ON [TimeZone].ID = SiteTimeZones.TimeZone_ID WHERE SiteTimeZones.Site_ID = @SiteID AND [TimeZone].Type = @Type Order By TimeZoneNumber"
                    readerCommand.Connection = readerConnection
                    readerCommand.Parameters.Add(CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, 16, siteID))
                    readerCommand.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, type))
                    ' There is no Try around this Open, so a connection failure reaches the caller
                    ' as an exception.
                    readerConnection.Open()
                    Using readerSchedule As DbDataReader = readerCommand.ExecuteReader()
                        If readerSchedule.HasRows Then
                            While readerSchedule.Read()
                                reservedNumbers.Add(CInt(readerSchedule("TimeZoneNumber")))
                            End While
                        Else
                            ' found no entries in the SiteTimeZones table for the specified site
                            If type = 0 Then
                                ' With no rows for the site and type, the first number of the
                                ' range is returned as is: 1, 4001 or 1001.
                                result = 1
                            ElseIf type = ScheduleTypes.BestSchedule Then
                                result = 4001
                            Else
                                result = 1001
                            End If
                        End If
                    End Using
                End Using
            End Using
            If reservedNumbers.Count > 0 Then
                If type = 0 Then
                    ' Type 0 takes the lowest gap; reserved {1,2,4} gives 3, and all of 1 to 255
                    ' taken leaves -1.
                    For i As Integer = 1 To 255
                        If (Not reservedNumbers.Contains(i)) Then
                            result = i
                            Exit For
                        End If
                    Next
                ElseIf type = ScheduleTypes.BestSchedule Then
                    result = 4001
                    ' The increment runs before the first check, so reserved {4001} gives 4002 and
                    ' reserved {4002,4003} gives 4004.
                    Do
                        result = result + 1
                    Loop While reservedNumbers.Contains(result)
                Else
                    result = 1001
                    Do
                        result = result + 1
                    Loop While reservedNumbers.Contains(result)
                End If
            End If
            Return result
        End Function

        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
            ' And binds tighter than OrElse, so the test reads (Add with an Unchanged row) or
            ' Rollback or Commit. A row added and left Unchanged comes from a fill or merge; plain
            ' local edits are held back until they are committed or rolled back.
            If e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged OrElse e.Action = DataRowAction.Rollback OrElse e.Action = DataRowAction.Commit Then
                RaiseEvent SiteTimeZonesChanged(e)
            End If
        End Sub

        ''' <summary>
        ''' Check if a timezone has been deleted
        ''' </summary>
        ''' <param name="tzid">ID of timezone to check</param>
        ''' <param name="siteid">ID of site to check</param>
        ''' <returns>Returns boolean -> TRUE and the timezone has been deleted</returns>
        Friend Shared Function TimeZoneSettingHasBeenDeleted(ByVal tzid As Guid, ByVal siteid As Guid) As Boolean
            ' Returns True when no SiteTimeZones row links the time zone to the site.
            Using cn As DbConnection = GetNewConnection()
                Using cm As DbCommand = GetNewCommand("SELECT * FROM SiteTimeZones WHERE [TimeZone_ID] = @TimeZone_ID AND [Site_ID] = @Site_ID", cn)
                    cm.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", tzid))
                    cm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", siteid))
                    Try
                        cn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        ' An unreachable database reports False, the same answer as a link that
                        ' still exists.
                        Return False
                    End Try
                    ' CloseConnection closes cn together with the reader, and SingleRow is enough
                    ' because only the presence of a row matters.
                    Using reader As DbDataReader = cm.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                        If Not reader.HasRows Then
                            Return True
                        Else
                            Return False
                        End If
                    End Using
                End Using
            End Using
        End Function
    End Class
End Namespace
