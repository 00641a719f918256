' Keeps the shared in-memory table of report filter rows in step with the database, one report at
' a time. The shared constructor builds a single adapter: a parameterized SELECT per report,
' stored procedures for insert and update, and a text DELETE keyed on the original ID. Populate
' fills a scratch copy from the server, removes local rows the server no longer has, and merges
' server rows whose RowVersion is newer into Common.ds, raising ReportFilterAdded and
' ReportFilterRemoved along the way. GetReportFilters runs Populate before querying, and the row
' helpers hand off to Common, with Save using the same adapter.
Imports System.Data.Common

Namespace DAL
    Friend Class TransactionReportFilter

        Private Shared tableName As String = "TransactionReportFilter"

        ''' <summary>
        ''' Only used to test whether the schema has loaded; rows are read and merged through
        ''' Common.ds.Tables(tableName), not this table.
        ''' </summary>
        Private Shared table As DataTable
        ''' <summary>
        ''' Shared by every caller, which is why Populate locks its SelectCommand while setting the
        ''' report parameter and filling.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter

        ''' <summary>
        ''' Runs once, before the class is first used, so the adapter and schema exist before
        ''' Populate or Save touch them.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateReportFilterDataAdapter()

            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

        Private Shared Function CreateReportFilterDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter

            adapter = Common.GetNewDataAdapter

            Dim spCmd As DbCommand

            'SelectCommand

            spCmd = Common.GetNewCommand

            spCmd.CommandText = "SELECT * FROM " + tableName + " WHERE TransactionReport_ID = @TransactionReport_ID"
            ' Only the select command gets its own connection here; the other commands reach the
            ' database through Common.Save along with the transaction passed to Save.
            spCmd.Connection = Common.GetNewConnection
            spCmd.Parameters.Add(Common.CreateParameter("@TransactionReport_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionReport_ID", DataRowVersion.Current, False, ParameterDirection.Input))

            adapter.SelectCommand = spCmd


            'INSERT cmd
            spCmd = Common.GetNewCommand
            spCmd.CommandText = "InsertTransactionReportFilter"
            spCmd.CommandType = CommandType.StoredProcedure

            spCmd.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@TransactionReport_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionReport_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@FilterType", Enums.DbDataType.Int, 4, "FilterType", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Filter_ID and TransactionType are the only insert parameters passed True in the
            ' sixth argument; Filter_ID may be DBNull, which the Transaction case in
            ' GetReportFilters relies on.
            spCmd.Parameters.Add(Common.CreateParameter("@Filter_ID", Enums.DbDataType.UniqueIdentifier, 16, "Filter_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@TransactionType", Enums.DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, True, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

            adapter.InsertCommand = spCmd


            'UPDATE cmd
            spCmd = Common.GetNewCommand
            spCmd.CommandText = "UpdateTransactionReportFilter"
            spCmd.CommandType = CommandType.StoredProcedure

            spCmd.Parameters.Add(Common.CreateParameter("@TransactionReport_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionReport_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@FilterType", Enums.DbDataType.Int, 4, "FilterType", DataRowVersion.Current, False, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@Filter_ID", Enums.DbDataType.UniqueIdentifier, 16, "Filter_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@TransactionType", Enums.DbDataType.Int, 4, "TransactionType", DataRowVersion.Current, True, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            spCmd.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The update identifies its row by the ID in the row's Original version, so it has no
            ' separate @ID parameter.
            spCmd.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))

            adapter.UpdateCommand = spCmd

            spCmd = Common.GetNewCommand

            spCmd.CommandText = "DELETE FROM " + tableName + " WHERE ID = @Original_ID"
            ' Uses the Original version because a deleted DataRow has no Current version to read.
            spCmd.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))

            adapter.DeleteCommand = spCmd
            Return adapter
        End Function

        ''' <summary>
        ''' With keepChanges False, server rows are merged over local rows, preserveChanges off;
        ''' with True, local edits on modified rows survive the merge.
        ''' </summary>
        Friend Shared Sub Populate(ByVal reportID As Guid, Optional ByVal keepChanges As Boolean = False)
            If DbExtensions.DatabaseState.CanConnect Then

                ' If the schema failed to load earlier, it is retried here; without columns
                ' nothing can be merged, so the sub returns.
                If table.Columns.Count = 0 Then

                    If Not Common.FillSchema(table) Then

                        Exit Sub

                    End If

                End If

                ' Clone copies columns and key but no rows, so the fill lands in a scratch table
                ' and Rows.Find can look up by primary key.
                Dim tempDataTable As DataTable = Common.ds.Tables(tableName).Clone

                SyncLock theAdapter.SelectCommand

                    theAdapter.SelectCommand.Parameters("@TransactionReport_ID").Value = reportID

                    ' If the connection cannot open, local rows stay exactly as they were.
                    If Not Common.OpenConnection(theAdapter.SelectCommand.Connection) Then
                        Exit Sub
                    End If

                    Try

                        ' Any fill error is logged and the sub returns before touching local rows;
                        ' the Finally closes the connection on every path, including the Exit Sub.
                        theAdapter.Fill(tempDataTable)

                    Catch ex As System.Exception
                        ErrorManagement.LogError(ex.ToString)
                        Exit Sub
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try

                End SyncLock

                ' The query is lazy and re-reads the table on each use, so the later max-version
                ' check and FirstOrDefault lookup no longer see rows removed below.
                Dim existsLocally = From inMemoryRow In Common.ds.Tables(tableName)
                    Where inMemoryRow.RowState <> DataRowState.Deleted AndAlso Object.Equals(inMemoryRow("TransactionReport_ID"), reportID)

                ' ToArray takes a snapshot so removing rows does not break the enumeration.
                For Each locallyPresentrow In existsLocally.ToArray

                    ' Rows added locally and not yet saved are missing on the server by nature, so
                    ' they are kept.
                    If tempDataTable.Rows.Find(locallyPresentrow("ID")) Is Nothing And Not locallyPresentrow.RowState = DataRowState.Added Then

                        ' The event fires before the row is removed from the shared table.
                        RaiseEvent ReportFilterRemoved(locallyPresentrow("ID"), locallyPresentrow("TransactionReport_ID"))

                        SyncLock Common.ds.Tables(tableName)
                        Common.ds.Tables(tableName).Rows.Remove(locallyPresentrow)
                        End SyncLock

                    End If

                Next

                ' Only server rows newer than the highest local RowVersion for this report are
                ' merged: with a local maximum of 12, server rows at 12 and 14 give just the row
                ' at 14.
                Dim maxRowVersion As Long = Common.GetMaxRowVersion(existsLocally)

                Dim rowsToMerge = New List(Of DataRow)(
                          From stillExistsRemotely In tempDataTable
                          Where TimestampOperators.Compare(stillExistsRemotely("RowVersion"), maxRowVersion) > 0
                )

                Dim rowsWithChanges As New List(Of DataRow)

                ' Iterates a copy because rowsToMerge can shrink inside the loop.
                For Each serverRow In rowsToMerge.ToArray()

                    Dim localRow = existsLocally.FirstOrDefault(Function(x) Object.Equals(x("ID"), serverRow("ID")))

                    If localRow Is Nothing And Object.Equals(CType(serverRow("TransactionReport_ID"), Guid), reportID) Then

                        RaiseEvent ReportFilterAdded(serverRow)

                    ElseIf keepChanges AndAlso localRow.RowState = DataRowState.Unchanged Then
                        ' Unchanged local rows are moved to a separate list so they are merged
                        ' with preserveChanges off and take the server values, while the remaining
                        ' rows follow keepChanges.
                        rowsWithChanges.Add(serverRow)
                        rowsToMerge.Remove(serverRow)
                    End If

                Next


                ' Same lock as the removal above, so merges and removals on the shared table do
                ' not interleave.
                SyncLock Common.ds.Tables(tableName)
                    If rowsWithChanges.Count > 0 Then
                        ' MissingSchemaAction.Ignore drops any server column the local table
                        ' lacks; rows match by primary key.
                        Common.ds.Merge(rowsWithChanges.ToArray, False, MissingSchemaAction.Ignore)
                    End If

                    If rowsToMerge.Count > 0 Then
                        Common.ds.Merge(rowsToMerge.ToArray, keepChanges, MissingSchemaAction.Ignore)
                    End If
                End SyncLock

            End If

        End Sub

        Public Shared Event ReportFilterAdded(row As DataRow)

        Public Shared Event ReportFilterRemoved(ID As Guid, Report_ID As Guid)

        ''' <summary>
        ''' Refreshes the report's rows through Populate, then returns a deferred query: the table
        ''' is read when the result is enumerated, and each enumeration builds new
        ''' TransactionReportFilter objects.
        ''' </summary>
        Public Shared Function GetReportFilters(ByVal reportID As Guid, ByVal filterType As Enums.ReportFilterType) As IEnumerable(Of Valvivio.TransactionReportFilter)

            If DbExtensions.DatabaseState.CanConnect Then

                Populate(reportID)

                ' Populate leaves the table without columns when the schema never loaded; the
                ' filters below need those columns.
                If table.Columns.Count = 0 Then
                    Return Enumerable.Empty(Of Valvivio.TransactionReportFilter)
                End If

                Select Case filterType

                    ' These types match on FilterType alone.
                    Case Enums.ReportFilterType.Site, Enums.ReportFilterType.Person, Enums.ReportFilterType.Door, Enums.ReportFilterType.Reader, Enums.ReportFilterType.CommonOptionalField

                        Return From row In Common.ds.Tables(tableName)
                               Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("TransactionReport_ID"), reportID) AndAlso row("FilterType") = filterType
                               Select New Valvivio.TransactionReportFilter(row)

                    ' Transaction filters are picked by a null Filter_ID, whatever their
                    ' FilterType.
                    Case Enums.ReportFilterType.Transaction

                        Return From row In Common.ds.Tables(tableName)
                               Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("TransactionReport_ID"), reportID) AndAlso IsDBNull(row("Filter_ID"))
                               Select New Valvivio.TransactionReportFilter(row)

                    Case Else

                        ' Keeps FilterType 3 through 11 plus 15, 17 and 18; a value of 12 is
                        ' excluded, 15 is included.
                        Return From row In Common.ds.Tables(tableName)
                               Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("TransactionReport_ID"), reportID) AndAlso row("FilterType") > 2 AndAlso
                               (row("FilterType") < 12 Or row("FilterType") = 15 Or row("FilterType") = 17 Or row("FilterType") = 18)
                               Select New Valvivio.TransactionReportFilter(row)

                End Select

            Else
                Return Enumerable.Empty(Of Valvivio.TransactionReportFilter)
            End If

        End Function

        Public Shared Function Create() As DataRow

            Return Common.CreateRow(tableName)

        End Function

        Public Shared Sub Delete(row As DataRow)

            Common.DeleteRow(row)

        End Sub

        Public Shared Sub Add(row As DataRow)

            Common.AddRow(row, tableName)

        End Sub

        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)

            ' Goes through the shared adapter, so new and changed rows are written by the stored
            ' procedures and deletions by the text DELETE.
            Common.Save(row, theAdapter, transaction)

        End Sub

        Public Shared Sub AcceptChanges(row As DataRow)

            Common.AcceptChanges(row)

        End Sub

        Public Shared Sub RejectChanges(ID As Guid)

            ' Finds the row by primary key; an ID not in the table is ignored.
            Dim aRow As DataRow = Common.ds.Tables(tableName).Rows.Find(ID)
            If aRow IsNot Nothing Then
                aRow.RejectChanges()
            End If

        End Sub


    End Class
End Namespace
