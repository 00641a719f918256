' Keeps an in-memory table of recent alarm transactions for each site and keeps it in step with
' the Alarm database table. GetSiteTransactions fills a site's table on first use and creates its
' SiteTimer, and once started, that timer calls SiteTransPopulate repeatedly to fetch the newest
' rows and merge them in. The refresh keeps local unsaved edits. Row events from the cached
' tables, and status differences found during a refresh, are passed on through the shared
' Transaction events. The other Retrieve methods query the database directly and do not touch the
' cache.
Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.DAL.Common

Namespace DAL
Friend Class SiteTransactions

#Region "Class Declarations"

    ''' <summary>
    ''' The three event delegates receive the affected cached DataRow. The events are Shared, so a
    ''' subscriber hears about rows from every site's table.
    ''' </summary>
    Delegate Sub TransactionDeletedEventHandler(ByVal row As DataRow)
    Delegate Sub TransactionAddedEventHandler(ByVal row As DataRow)
    Delegate Sub TransactionStatusChangedEventHandler(ByVal row As DataRow)
    Public Shared Event TransactionDeleted As TransactionDeletedEventHandler
    Public Shared Event TransactionAdded As TransactionAddedEventHandler
    Public Shared Event TransactionStatusChanged As TransactionStatusChangedEventHandler

    ''' <summary>
    ''' Periodically refreshes one site's cached table on a thread-pool timer and raises
    ''' RefreshedEvent after each refresh that does not throw.
    ''' </summary>
    Friend Class SiteTimer

        Delegate Sub RefreshedEventEventHandler()
        Event RefreshedEvent As RefreshedEventEventHandler

#Region "Class Properties"

        Protected Property SiteID() As Guid
            Get
                Return _SiteID
            End Get
            Set(ByVal Value As Guid)
                _SiteID = Value
            End Set
        End Property
        Private _SiteID As Guid
        Protected Property Timer() As Timers.Timer
            Get
                Return _Timer
            End Get
            Set(ByVal Value As Timers.Timer)
                _Timer = Value
            End Set
        End Property
        Private _Timer As Timers.Timer

#End Region

#Region "Class Procedure"

        Public Sub New(timerSiteID As Guid)
            Me.SiteID = timerSiteID
            ' The interval is 100 ms, and the timer is created stopped, so no refresh runs until
            ' ResumeRefresh is called.
            Me.Timer = New Timers.Timer(100) ' the refresh timer
            AddHandler Timer.Elapsed, AddressOf AutoRefresh
        End Sub

#End Region

#Region "Class Methods"

        ''' <summary>
        ''' The flag, guarded by refreshLock, lets only one refresh run at a time. If a tick arrives
        ''' while a refresh is still running, that tick does nothing instead of queueing behind it.
        ''' </summary>
        Private stillRefreshing As Boolean = False
        Private ReadOnly refreshLock As New Object
        Private Sub AutoRefresh(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
            Dim startRefresh As Boolean = False
            ' The flag is tested and set under the lock, but the slow populate runs outside it, so
            ' other ticks are never blocked waiting.
            SyncLock refreshLock
                If Not stillRefreshing Then
                    stillRefreshing = True
                    startRefresh = True
                End If
            End SyncLock
            If startRefresh Then
                Try
                    ' KeepChanges is True here so that edits made to the cached rows and not yet
                    ' saved survive the periodic merge.
                    SiteTransPopulate(SiteID, True)
                    RaiseEvent RefreshedEvent()
                Finally
                    SyncLock refreshLock
                        stillRefreshing = False
                    End SyncLock
                End Try
            End If
        End Sub

        Public Sub PauseRefresh()
            Me.Timer.Stop()
        End Sub

        Public Sub ResumeRefresh()
            Me.Timer.Start()
        End Sub

#End Region

    End Class

#End Region

#Region "Shared Properties"

    ''' <summary>
    ''' This is the single adapter used by Save to write row changes back. The refresh builds its
    ''' own adapter on each call instead.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter
    ''' <summary>
    ''' Maps each site ID to its cached table. The dictionary itself is the lock object for creating
    ''' entries and for looking them up.
    ''' </summary>
    Private Shared SiteTables As Dictionary(Of Guid, DataTable) = New Dictionary(Of Guid, DataTable)
    ''' <summary>
    ''' GetSiteTransactions creates a site's timer. PauseRefresh and ResumeRefresh look timers up
    ''' here.
    ''' </summary>
    Friend Shared SiteTimers As Dictionary(Of Guid, SiteTimer) = New Dictionary(Of Guid, SiteTimer)

#End Region

#Region "Shared Methods"

    Shared Sub New()
        theAdapter = CreateTransDataAdapter()
    End Sub

    ''' <summary>
    ''' Builds an adapter whose select returns at most 50 of the site's latest alarms, ordered by
    ''' TransNumber from newest down. The rows are limited to the last 45 days and exclude status
    ''' 'R' and two TransType ranges. Its update writes back only Status, OperatorDone and
    ''' DateTimeDone, matched on the row's original ID.
    ''' </summary>
    Private Shared Function CreateTransDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCmd As DbCommand = GetNewCommand()
        Dim updateCmd As DbCommand = GetNewCommand()

        ' Select Command
        selectCmd.CommandText = "SELECT Top 50 * FROM Alarm WITH (NOLOCK)" &
                               " WHERE Site_ID = @Site_ID" &
                               " AND [DateTime] > GETUTCDATE()-45" &
                               " AND Status <> 'R'" &
                               " AND TransType NOT BETWEEN 386 AND 388" &
                               " AND TransType NOT BETWEEN 403 AND 405" &
                               " ORDER BY TransNumber DESC "
        ' The select and update commands each get their own connection, and callers open and close
        ' these explicitly.
        selectCmd.Connection = GetNewConnection()
        selectCmd.Parameters.Add(
            CreateParameter(
                "@Site_ID", DbDataType.UniqueIdentifier,
                16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCmd

        ' Update Command
        updateCmd.CommandText = "UPDATE Alarm SET " &
                                "   Status = @Status, " &
                                "OperatorDone = @OperatorDone, " &
                                "DateTimeDone = @DateTimeDone " &
                                "WHERE  ID = @Original_ID "
        updateCmd.Connection = GetNewConnection()
        updateCmd.Parameters.Add(CreateParameter("@Status", DbDataType.NVarChar, 1, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@OperatorDone", DbDataType.NVarChar, 50, "OperatorDone", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@DateTimeDone", DbDataType.DateTime, 8, "DateTimeDone", DataRowVersion.Current, False, ParameterDirection.Input))
        ' This parameter uses the Original row version, so the WHERE clause still finds the
        ' database row even if the ID column was edited in memory.
        updateCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.UpdateCommand = updateCmd

        Return da
    End Function

    ''' <summary>
    ''' Refreshes one site's cached table from the database. It fetches the latest rows into a copy,
    ''' drops cached rows older than the fetched window, and optionally folds pending local edits
    ''' into the fetched copy. It then merges the copy into the cache and raises
    ''' TransactionStatusChanged for rows whose Status differed. It returns silently when the
    ''' database is unavailable or the fetch fails.
    ''' </summary>
    Public Shared Sub SiteTransPopulate(ByVal SiteID As Guid, Optional ByVal KeepChanges As Boolean = False)

        If Not DatabaseState.CanConnect Then Exit Sub

        Dim siteTable As DataTable
        ' Lookup and creation happen under one lock, so two threads cannot both create a table for
        ' the same site or attach its handlers twice.
        SyncLock SiteTables
        If SiteTables.ContainsKey(SiteID) Then
            siteTable = SiteTables(SiteID)
        Else
            siteTable = CreateTableAndFillSchema(SiteID.ToString, "Alarm")
            SiteTables.Add(SiteID, siteTable)
            ' Attach change event handler to this DataTable 
            AddHandler siteTable.RowChanged, AddressOf Row_Changed
            AddHandler siteTable.RowDeleted, AddressOf Row_Changed
        End If
        End SyncLock

        ' If data columns are missing (i.e. a previously failed query) try to fill the schema
        If siteTable.Columns.Count = 0 AndAlso Not FillSchema(siteTable, "Alarm") Then Exit Sub
        ' Clone gives an empty table with the same columns and primary key, so the fetched rows
        ' can be matched and merged against the cache.
        Dim dbTable As DataTable = siteTable.Clone()

        ' Retrieve the new news from the server
        Using da As DbDataAdapter = CreateTransDataAdapter()
            da.SelectCommand.Parameters("@Site_ID").Value = SiteID
            Try
                da.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' A failed open marks the database as unreachable, and later populates then return
                ' at the first check while the flag stays False.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                da.Fill(dbTable)
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                Exit Sub
            Finally
                da.SelectCommand.Connection.Close()
            End Try
        End Using

        Dim latestAlarmNumber As Long
        ' Rows arrive newest first, so the last row holds the smallest TransNumber in the window.
        ' For example, if the fetch returns TransNumbers 150 down to 101, the value is 101. If
        ' nothing is returned, the value is 0 and no cached row qualifies for removal below.
        If dbTable.Rows.Count = 0 Then latestAlarmNumber = 0 Else latestAlarmNumber = dbTable.Rows(dbTable.Rows.Count - 1).Field(Of Long)("TransNumber")

        Dim deletedRows As List(Of DataRow) = New List(Of DataRow)
        ' Cached rows are compared on their Original TransNumber. Rows below the window are
        ' collected from parallel threads, so the shared list is locked on each Add.
        Parallel.ForEach(siteTable.AsEnumerable,
                         Sub(row As DataRow)
                             If row.Field(Of Long)("TransNumber", DataRowVersion.Original) < latestAlarmNumber Then
                                 SyncLock deletedRows
                                     deletedRows.Add(row)
                                 End SyncLock
                             End If
                         End Sub)
        For i As Integer = deletedRows.Count - 1 To 0 Step -1
            ' Delete raises RowDeleted, which becomes a TransactionDeleted event. AcceptChanges
            ' then removes the row outright, so it never shows up as a pending delete.
            deletedRows(i).Delete()
            deletedRows(i).AcceptChanges()
        Next i

        ' Check for changes to the Status field which changes with confirmation and silencing
        Dim changedStatusRows As List(Of DataRow) = New List(Of DataRow)
        ' This uses the cached rows' current values, before the merge overwrites them, to find IDs
        ' whose Status differs from the database copy. The resulting rows are only announced after
        ' the merge.
        For Each changedRow As DataRow In (From row In siteTable.AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted)
                                    Join DBTableRow In dbTable.AsEnumerable()
                                    On row("ID") Equals DBTableRow("ID")
                                    Where row("Status") <> DBTableRow("Status")
                                    Select row)
            changedStatusRows.Add(changedRow)
        Next

        ' GetChanges returns a separate table of rows with pending edits, or Nothing when there
        ' are none.
        Dim changes As DataTable = siteTable.GetChanges()
        If KeepChanges And changes IsNot Nothing Then
            Parallel.ForEach(changes.AsEnumerable,
                             Sub(row As DataRow)
                                 ' The lock on dbTable serializes the parallel lookups and writes
                                 ' against the fetched table.
                                 SyncLock dbTable
                                 If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                     ' Find looks up the row by the primary key that Clone copied,
                                     ' using the original ID. This also works for a deleted row,
                                     ' whose current values cannot be read.
                                     Dim origRow As DataRow = dbTable.Rows.Find(row("ID", DataRowVersion.Original))
                                     If origRow IsNot Nothing Then
                                         If row.RowState = DataRowState.Modified Then
                                             For i As Integer = 0 To row.ItemArray.Count - 1
                                                 ' Copying the local edits onto the fetched row means
                                                 ' the merge below writes them back rather than
                                                 ' replacing them with the database values. Read-only
                                                 ' columns are skipped because they cannot be
                                                 ' assigned.
                                                 If Not row.Table.Columns(i).ReadOnly Then origRow(i) = row(i)
                                             Next i
                                         Else ' deleted in the database
                                             ' Removing the fetched copy of a locally deleted row
                                             ' stops the merge from bringing it back.
                                             dbTable.Rows.Remove(origRow)
                                         End If
                                     End If
                                 End If
                                 End SyncLock
                             End Sub)
        End If

        ' merge changes (additions, updates, deletions)
        siteTable.Merge(dbTable, False)

        For Each row As DataRow In changedStatusRows
            RaiseEvent TransactionStatusChanged(row)
        Next

    End Sub

    ''' <summary> Call to get a list of transactions. </summary>
    Public Shared Function RetrieveSiteTransactions(ByVal siteID As Guid, ByVal startDateTime As Date, ByVal endDateTime As Date) As List(Of Transaction)
        ' Queries the database directly for up to 50 of the newest site alarms between the two
        ' local times. Both times are converted to UTC first, and statuses 'D' and 'R' are
        ' excluded. On an unreachable database or a failed open, it returns an empty list.
        Dim transList As New List(Of Transaction)
        If Not DatabaseState.CanConnect Then Return transList
        Dim startConv = Utils.ConvertDateToUTCDate(startDateTime)
        Dim endConv = Utils.ConvertDateToUTCDate(endDateTime)

        Dim command As String = "SELECT Top 50 * FROM Alarm" & _
                                " WHERE Site_ID = @Site_ID" &
                                " AND [DateTime] >= @startDate" &
                                " AND [DateTime] <= @endDate" &
                                " AND [Status] <> 'D'" &
                                " AND [Status] <> 'R'" &
                                " ORDER BY TransNumber DESC "
        Using ds As New DataSet
            Using connection As DbConnection = GetNewConnection()
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, connection)
                    adapter.SelectCommand.Parameters.Add(
                        CreateParameter(
                            "@Site_ID", DbDataType.UniqueIdentifier,
                            16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                    adapter.SelectCommand.Parameters.Add(
                        CreateParameter(
                            "@startDate", DbDataType.DateTime,
                            8, "[DateTime]", DataRowVersion.Current, False, ParameterDirection.Input))
                    adapter.SelectCommand.Parameters.Add(
                        CreateParameter(
                            "@endDate", DbDataType.DateTime,
                            8, "[DateTime]", DataRowVersion.Current, False, ParameterDirection.Input))
                    adapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                    adapter.SelectCommand.Parameters("@startDate").Value = startConv
                    adapter.SelectCommand.Parameters("@endDate").Value = endConv
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                    End Try
                    If connection.State = ConnectionState.Open Then
                        Try
                            adapter.Fill(ds)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                        End Try
                        ' If Fill throws, the DataSet may have no tables, and the empty list is
                        ' then returned. Rows are checked against siteID again as they are
                        ' converted.
                        If ds.Tables.Count > 0 Then
                            transList = (From row In ds.Tables(0).Rows
                                         Where CBool(row.Item("Site_ID") = siteID)
                                         Select New Transaction(row)).ToList()
                        End If
                    End If
                End Using
            End Using
        End Using

        Return transList
    End Function

    Public Shared Function RetrieveNewestSiteTransactionDate(ByVal siteID As Guid) As Date
        ' Date.MinValue is the result when the database is unavailable or the site has no
        ' qualifying alarm. Otherwise, it returns the newest alarm time, converted from UTC to
        ' local time.
        Dim Rtn As Date = Date.MinValue
        If Not DatabaseState.CanConnect Then Return Rtn

        Dim command As String = "SELECT Top 1 * FROM Alarm" & _
                                " WHERE Site_ID = @Site_ID" &
                                " AND [Status] <> 'D'" &
                                " AND [Status] <> 'R'" &
                                " ORDER BY [DateTime] DESC "
        Using ds As New DataSet
            Using connection As DbConnection = GetNewConnection()
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, connection)
                    adapter.SelectCommand.Parameters.Add(
                        CreateParameter(
                            "@Site_ID", DbDataType.UniqueIdentifier,
                            16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                    adapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                    End Try
                    If connection.State = ConnectionState.Open Then
                        Try
                            adapter.Fill(ds)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                        End Try
                        If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                            Rtn = Utils.ConvertDateFromUTCDate(CDate(ds.Tables(0).Rows(0).Item("DateTime")))
                        End If
                    End If
                End Using
            End Using
        End Using

        Return Rtn
    End Function

    Public Shared Function GetSiteTransactions(ByVal site As Global.Valvivio.Site) As IEnumerable(Of Transaction)
        SyncLock SiteTables
        ' The first call for a site fills its table. SiteTransPopulate takes the same SiteTables
        ' lock, which this thread already holds and can re-enter.
        If Not SiteTables.ContainsKey(site.ID) Then SiteTransPopulate(site.ID)
        ' The timer is only created here, not started, so the site's table does not refresh
        ' automatically until ResumeRefresh is called.
        If Not SiteTimers.ContainsKey(site.ID) Then SiteTimers.Add(site.ID, New SiteTimer(site.ID))
        ' A table with no columns means its schema could not be loaded, so an empty sequence is
        ' returned instead.
        If SiteTables.ContainsKey(site.ID) AndAlso SiteTables(site.ID).Columns.Count <> 0 Then
            Dim rows As IEnumerable(Of DataRow) = From row As DataRow In SiteTables(site.ID).Rows Where Not row.RowState = DataRowState.Deleted
            ' The query is lazy, so Transaction objects are built only when the caller enumerates
            ' the result, and they reflect the rows at that time.
            Return (From row As DataRow In rows Select New Transaction(row))
        Else
            Return Enumerable.Empty(Of Transaction)
        End If
        End SyncLock
    End Function

    Public Shared Function RetrieveTransaction(ByVal transactionID As Guid) As Transaction
        ' Returns Nothing when the ID is not found or the query fails. Unlike the other Retrieve
        ' methods, it does not check DatabaseState.CanConnect before trying to connect.
        Dim trans As Transaction = Nothing
        Dim command As String = "SELECT * FROM Alarm WHERE ID = @Transaction_ID"
        Using ds As New DataSet
            Using connection As DbConnection = GetNewConnection()
                Using adapter As DbDataAdapter = GetNewDataAdapter(command, connection)
                    adapter.SelectCommand.Parameters.Add(
                        CreateParameter(
                            "@Transaction_ID", DbDataType.UniqueIdentifier,
                            16, "Transaction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                    adapter.SelectCommand.Parameters("@Transaction_ID").Value = transactionID
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                    End Try
                    If connection.State = ConnectionState.Open Then
                        Try
                            adapter.Fill(ds)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                        End Try
                        If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                            trans = New Transaction(ds.Tables(0).Rows(0))
                        End If
                    End If
                End Using
            End Using
        End Using
        Return trans
    End Function

    ''' <summary>
    ''' Handles RowChanged and RowDeleted on every cached table. An Add raises TransactionAdded only
    ''' when the row already carries an Original version, and every Delete raises
    ''' TransactionDeleted.
    ''' </summary>
    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Add
                If e.Row.HasVersion(DataRowVersion.Original) Then RaiseEvent TransactionAdded(e.Row) ' Raise event to anyone who is listening...
            Case DataRowAction.Delete
                RaiseEvent TransactionDeleted(e.Row)
        End Select
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal trans As DbTransaction)
        ' Writes the row through the shared adapter's update command inside the caller's
        ' transaction.
        Common.Save(row, theAdapter, trans)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub RejectChanges(ByVal row As DataRow)
        ' Only rows with pending edits are rolled back. Detached and Unchanged rows are left as
        ' they are.
        If Not (row.RowState = DataRowState.Detached Or row.RowState = DataRowState.Unchanged) Then row.RejectChanges()
    End Sub

    Public Shared Sub PauseRefresh(ByVal siteID As Guid)
        ' The site must already have a timer from GetSiteTransactions, or the dictionary lookup
        ' throws. The same applies to ResumeRefresh.
        SiteTimers(siteID).PauseRefresh()
    End Sub

    Public Shared Sub ResumeRefresh(ByVal siteID As Guid)
        SiteTimers(siteID).ResumeRefresh()
    End Sub

#End Region

End Class
End Namespace
