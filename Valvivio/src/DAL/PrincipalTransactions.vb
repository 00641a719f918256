' Keeps a per-principal, in-memory cache of recent alarm rows and refreshes it from the database,
' raising shared events as rows are removed, added or change status. Populate fetches the latest
' rows for a principal and session into a clone, drops cached rows that fell out of that window,
' optionally carries local edits onto the fetched rows, and then merges them into the cached
' table. GetTransactions builds the cache on first use and creates a PrincipalTimer, whose timer
' calls Populate again in the background once ResumeRefresh starts it. PauseRefresh and
' ResumeRefresh need that timer to exist first.
Imports System.Data.SqlClient

Namespace DAL

    Friend Class PrincipalTransactions
        ''' <summary>
        ''' Built once by the shared constructor. Populate builds and disposes its own adapter on
        ''' each call instead.
        ''' </summary>
        Private Shared theAdapter As System.Data.Common.DbDataAdapter
        ''' <summary>
        ''' Cached alarm tables keyed by principal ID; every read or write of the dictionary itself
        ''' is done under a lock on it.
        ''' </summary>
        Private Shared PrincipalTables As New Generic.Dictionary(Of Guid, DataTable)
        ''' <summary>
        ''' One refresh timer per principal, added by GetTransactions the first time that
        ''' principal's table is missing.
        ''' </summary>
        Friend Shared PrincipalTimers As New Generic.Dictionary(Of Global.Valvivio.ValvivioPrincipal, PrincipalTimer)

        ''' <summary>
        ''' Raised through Row_Changed when a row is deleted from a cached table, including the rows
        ''' Populate drops.
        ''' </summary>
        Public Shared Event TransactionRemoved(ByVal row As DataRow)
        Public Shared Event TransactionAdded(ByVal row As DataRow)
        Public Shared Event TransactionStatusChanged(ByVal row As DataRow)

        Shared Sub New()
            theAdapter = CreatePrincipalTransactionsDataAdapter()
        End Sub

        ''' <summary>
        ''' The select returns at most 50 alarms for the principal's sites in this session, newest
        ''' TransNumber first. The update uses optimistic concurrency, so a row whose RowVersion
        ''' changed in the database matches nothing and the adapter reports a concurrency violation.
        ''' </summary>
        Private Shared Function CreatePrincipalTransactionsDataAdapter() As System.Data.Common.DbDataAdapter
            Dim adapter As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter()

            ' Create the SelectCommand.
            Dim command As System.Data.Common.DbCommand = Common.GetNewCommand()
            Dim updateCommand As System.Data.Common.DbCommand = Common.GetNewCommand()
            ' GETUTCDATE()-45 subtracts days in SQL Server, so only alarms from the last 45 days
            ' are read.
            command.CommandText = "SELECT TOP 50 Alarm.* FROM Alarm WITH (NOLOCK) " & _
                                  "JOIN ValvivioPrincipalWorkingSites kps WITH (NOLOCK) " & _
                                        "ON Alarm.Site_ID = kps.Site_ID " & _
                                  "WHERE kps.ValvivioPrincipal_ID = @ValvivioPrincipal_ID " & _
                                    " AND kps.Session_ID = @Session_ID" & _
                                    " AND [DateTime] > " & "GETUTCDATE()-45" & _
                                    " AND [Status] <> 'R'" & _
                                    " AND TransType NOT BETWEEN 386 AND 388" & _
                                    " AND TransType NOT BETWEEN 403 AND 405" & _
                                  " ORDER BY TransNumber DESC"
            command.Connection = Common.GetNewConnection()

            ' The values are set per call by Populate. The source columns are only used when the
            ' adapter maps parameters from rows.
            command.Parameters.Add(Common.CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))

            ' Assign the SelectCommand property of the DataAdapter.
            adapter.SelectCommand = command

            ' Create the UpdateCommand.
            updateCommand.CommandText = "UPDATE Alarm SET " & _
                                     "   Status = @Status, " & _
                                     "OperatorDone = @OperatorDone, " & _
                                     "DateTimeDone = @DateTimeDone " & _
                                  "WHERE  ID = @Original_ID " & _
                                  "AND [RowVersion] = @Original_RowVersion"

            updateCommand.Connection = Common.GetNewConnection()

            updateCommand.Parameters.Add(Common.CreateParameter("@Status", Enums.DbDataType.NVarChar, 1, "Status", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@OperatorDone", Enums.DbDataType.NVarChar, 50, "OperatorDone", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@DateTimeDone", Enums.DbDataType.DateTime, 8, "DateTimeDone", DataRowVersion.Current, False, ParameterDirection.Input))
            ' ID and RowVersion are bound to the row's Original version, so the WHERE clause
            ' matches the record as it was read, not as it was edited.
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            ' Assign the UpdateCommand property of the DataAdapter.
            adapter.UpdateCommand = updateCommand

            Return adapter
        End Function

        ' 17/05/2012  Need to be able to force a Refresh, so split this off as an override. 
        Friend Shared Sub Populate(ByVal principal As Global.Valvivio.ValvivioPrincipal, ByVal preserveChanges As Boolean)
            ' When no connection is possible, the method does nothing and the cached table, if
            ' any, is left as it was.
            If DbExtensions.DatabaseState.CanConnect Then

                Dim theTable As DataTable
                SyncLock PrincipalTables
                If PrincipalTables.ContainsKey(principal.ID) Then
                    theTable = PrincipalTables(principal.ID)
                Else
                    ' Created and registered inside the lock, so concurrent callers for the same
                    ' principal share one table and attach the handlers once.
                    theTable = Common.CreateTableAndFillSchema(principal.ID.ToString, "Alarm")
                    PrincipalTables.Add(principal.ID, theTable)

                    ' 21/05/2010  We need to determine if changes are made to the table. 
                    AddHandler theTable.RowChanged, AddressOf Row_Changed
                    AddHandler theTable.RowDeleted, AddressOf Row_Changed
                End If
                End SyncLock

                ' A table whose schema could not be read earlier has no columns; it is retried
                ' here, and the refresh is abandoned if the retry fails.
                If theTable.Columns.Count = 0 Then
                    If Not Common.FillSchema(theTable, "Alarm") Then
                        Exit Sub
                    End If
                End If

                ' Fetched rows go into a clone with the same schema and key. The cached table is
                ' therefore only touched after a fetch succeeds.
                Dim dr As DataTable = theTable.Clone
                With dr
                    Using da As System.Data.Common.DbDataAdapter = CreatePrincipalTransactionsDataAdapter()

                        da.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principal.ID
                        da.SelectCommand.Parameters("@Session_ID").Value = principal.SessionID

                        If Not Common.OpenConnection(da.SelectCommand.Connection) Then
                            Exit Sub
                        End If
                        ' On a fill error the error is logged and the method returns before any
                        ' cached row is removed or merged.
                        Try
                            da.Fill(dr)
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            Exit Sub
                        Finally
                            da.SelectCommand.Connection.Close()
                        End Try
                    End Using
                End With
                ' Rows arrive in descending TransNumber order, so the last row holds the smallest
                ' number fetched. For example, if TransNumbers 120 down to 71 come back, the
                ' threshold is 71. An empty result gives 0.
                Dim maxTransNumber As Long = If(dr.Rows.Count = 0, 0, dr.Rows(dr.Rows.Count - 1).Field(Of Long)("TransNumber"))

                Dim deleteTransactions As New List(Of DataRow)
                Parallel.ForEach(theTable.AsEnumerable, Sub(row)
                                                            ' Cached rows whose original TransNumber is below
                                                            ' the threshold have left the 50-row window. Any row
                                                            ' at or above it stays, and the merge then updates
                                                            ' it.
                                                            If row.Field(Of Long)("TransNumber", DataRowVersion.Original) < maxTransNumber Then
                                                                SyncLock deleteTransactions
                                                                    deleteTransactions.Add(row)
                                                                End SyncLock
                                                            End If
                                                        End Sub)
                ' Delete followed by AcceptChanges detaches each row from the table completely.
                ' RowDeleted still fires first, so TransactionRemoved is raised for every dropped
                ' row.
                For i As Integer = deleteTransactions.Count - 1 To 0 Step -1
                    deleteTransactions(i).Delete()
                    deleteTransactions(i).AcceptChanges()
                Next

                ' Now that we have determined which rows are to be deleted, record the rows that have been modified. 

                ' 30/03/2013  The transaction may no longer be of interest to the current user as we lost a site. 
                ' We will delete the transaction in the table, but we must also raise the TransactionStatusChanged event to the clients. 
                Dim changedRows As New List(Of DataRow)()
                ' Compares each surviving cached row with the fetched row of the same ID. Rows are
                ' collected before the merge, so that afterwards they are the cached rows already
                ' holding the new Status.
                For Each changedRow In (From row In theTable.AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted) Join DBTableRow In dr.AsEnumerable On row("ID") Equals DBTableRow("ID") Where row("Status") <> DBTableRow("Status") Select row)
                    changedRows.Add(changedRow)
                Next

                ' GetChanges returns Nothing when the cached table has no pending edits, in which
                ' case the fetched values are merged as they are.
                Dim changes As DataTable = theTable.GetChanges
                If preserveChanges And changes IsNot Nothing Then
                    Parallel.ForEach(changes.AsEnumerable, Sub(row)
                                                               ' http://msdn.microsoft.com/en-us/library/system.data.datarowversion.aspx
                                                               ' The DataRowVersion.Proposed value is available only while an edit is in progress.
                                                               ' Therefore, calling AcceptChanges on a DataRow while an edit is in progress removes the proposed value.
                                                               ' The next AcceptChanges will promote the proposed value to the original value.
                                                               If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                                                   ' Serializes the parallel workers' access to the
                                                                   ' fetched table while they look up and edit its
                                                                   ' rows.
                                                                   SyncLock dr
                                                                   ' Rows.Find depends on the primary key that the
                                                                   ' clone copied from the cached table. The original
                                                                   ' ID is used because a deleted row has no current
                                                                   ' values.
                                                                   Dim rowDB As DataRow = dr.Rows.Find(row.Item("ID", DataRowVersion.Original))
                                                                   If rowDB IsNot Nothing Then
                                                                       If row.RowState = DataRowState.Modified Then
                                                                           For i As Integer = 0 To row.ItemArray.Count - 1
                                                                               ' Copying local values onto the fetched row means
                                                                               ' the merge below writes them back instead of the
                                                                               ' database values, so local edits survive a refresh.
                                                                               If Not row.Table.Columns(i).ReadOnly Then
                                                                                   ' 03/02/2012  This generates an error if one of the changed columns is marked read-only, like ID. 
                                                                                   rowDB.Item(i) = row.Item(i)
                                                                               End If
                                                                           Next

                                                                       Else
                                                                           ' Removing the fetched row keeps the merge from
                                                                           ' restoring a row that was deleted locally.
                                                                           dr.Rows.Remove(rowDB)
                                                                       End If
                                                                   End If
                                                                   End SyncLock
                                                               End If
                                                           End Sub)
                End If
                ' With preserveChanges False, incoming values overwrite the cached rows' current
                ' values, and rows not yet cached are added.
                theTable.Merge(dr, False)

                ' 30/03/2013  The transaction may no longer be of interest to the current user as we lost a site. 
                For Each changedRow In changedRows
                    RaiseEvent TransactionStatusChanged(changedRow)
                Next

            End If ' CanConnect
        End Sub

        ''' <summary>
        ''' The first call for a principal fills the cache synchronously without preserving edits
        ''' and sets up the timer. Later calls only read the cache.
        ''' </summary>
        Friend Shared Function GetTransactions(ByVal principal As Global.Valvivio.ValvivioPrincipal) As IEnumerable(Of Transaction)
            Dim hasTable As Boolean
            SyncLock PrincipalTables
                hasTable = PrincipalTables.ContainsKey(principal.ID)
            End SyncLock
            If Not hasTable Then
                Populate(principal, False)
                If Not PrincipalTimers.ContainsKey(principal) Then
                    PrincipalTimers.Add(principal, New PrincipalTimer(principal))
                End If
            End If
            Dim table As DataTable = Nothing
            SyncLock PrincipalTables
                If Not PrincipalTables.TryGetValue(principal.ID, table) Then
                    ' The table is missing only if Populate could not create it, for example when
                    ' no connection was possible.
                    Return Enumerable.Empty(Of Transaction)()
                End If
            End SyncLock
            ' The query is deferred, so it runs against the live cached table each time the result
            ' is enumerated, and it skips rows pending deletion.
            Return From row As DataRow In table _
                   Where row.RowState <> DataRowState.Deleted _
                   Select New Transaction(row)
        End Function

        ''' <summary>
        ''' Handles both RowChanged and RowDeleted on every cached table. Other actions, such as
        ''' Change, raise nothing here.
        ''' </summary>
        Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
            Select Case e.[Action]
                Case DataRowAction.Delete
                    RaiseEvent TransactionRemoved(e.Row)
                Case DataRowAction.Add
                    ' Only rows that arrive already accepted, as filled and merged rows do, carry
                    ' an Original version. Rows added locally and not yet accepted raise no event.
                    If e.Row.HasVersion(DataRowVersion.Original) Then
                        RaiseEvent TransactionAdded(e.Row)
                    End If
            End Select
        End Sub

        ' 17/05/2012  Keep the refresh process inside PrincipalTransactions. 
        Public Shared Sub PauseRefresh(ByVal principal As Global.Valvivio.ValvivioPrincipal)
            ' Indexing throws KeyNotFoundException if GetTransactions has not yet created a timer
            ' for this principal.
            PrincipalTimers(principal).PauseRefresh()
        End Sub
        Public Shared Sub ResumeRefresh(ByVal principal As Global.Valvivio.ValvivioPrincipal)
            PrincipalTimers(principal).ResumeRefresh()
        End Sub

        Friend Class PrincipalTimer
            Protected Property Principal As Global.Valvivio.ValvivioPrincipal
            Protected Property Timer As System.Timers.Timer

            Public Sub New(ByVal principal As Global.Valvivio.ValvivioPrincipal)
                Me.Principal = principal

                ' Use a timer instead of handle Pending so that the refresh occurs in a separate thread and not on the UserInterface thread. 
                Timer = New System.Timers.Timer(100)
                AddHandler Timer.Elapsed, AddressOf AutoRefresh
            End Sub

            Private stillRefreshing As Boolean = False
            Private ReadOnly refreshLock As New Object
            ''' <summary>
            ''' System.Timers.Timer raises Elapsed on pool threads, so ticks can overlap. The flag,
            ''' checked and set under the lock, makes a tick that arrives during a refresh return at
            ''' once.
            ''' </summary>
            Private Sub AutoRefresh(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
                SyncLock refreshLock
                    If stillRefreshing Then
                        Return
                    End If
                    stillRefreshing = True
                End SyncLock
                Try
                    ' Refreshes preserve local edits, unlike the initial fill in GetTransactions.
                    PrincipalTransactions.Populate(Principal, True)
                    RaiseEvent RefreshedEvent()
                Finally
                    ' Resetting the flag in Finally means a failing Populate does not stop later
                    ' ticks from refreshing.
                    SyncLock refreshLock
                        stillRefreshing = False
                    End SyncLock
                End Try
            End Sub

            Public Sub PauseRefresh()
                Timer.Stop()
            End Sub
            Public Sub ResumeRefresh()
                Timer.Start()
            End Sub

            ''' <summary>
            ''' Raised after each refresh that the overlap guard let through and that completed
            ''' without an exception.
            ''' </summary>
            Public Event RefreshedEvent()
        End Class
    End Class
End Namespace
