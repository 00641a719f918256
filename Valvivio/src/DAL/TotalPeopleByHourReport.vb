' Keeps the shared dataset's TotalPeopleByHourReport table in step with the database per site,
' with rows keyed by Site_ID. The shared constructor builds an adapter with select, insert, update
' and delete commands and loads the table schema. Populate fetches one site's rows into a scratch
' table and reconciles them into ds, and GetTotalPeopleByHourReport refreshes the data before
' wrapping the site's row. The remaining members pass this table's name or adapter to the shared
' helpers.
Imports System.Guid
Imports System.Data.Common

Namespace DAL
	Friend Class TotalPeopleByHourReport

#Region "Fields"
		Private Shared theAdapter As DbDataAdapter
		Private Shared tableName As String = "TotalPeopleByHourReport"
		''' <summary>
		''' Set by the shared constructor; a column count of zero means the schema could not be
		''' loaded, and both Populate and GetTotalPeopleByHourReport check for that.
		''' </summary>
		Private Shared table As DataTable

#End Region


#Region "Constructors"

		''' <summary>
		''' Runs once before any shared member is used; no row events are hooked here, so changes to
		''' this table raise nothing from this class.
		''' </summary>
		Shared Sub New()
			theAdapter = CreateTotalPeopleByHourReportDataAdapter()
			table = CreateTableAndFillSchema(tableName)
		End Sub
#End Region

#Region "Methods"

		''' <summary>
		''' Insert and update go through stored procedures, while select and delete use inline SQL;
		''' each parameter binds to a table column by source column name and row version.
		''' </summary>
		Private Shared Function CreateTotalPeopleByHourReportDataAdapter() As DbDataAdapter
			Dim tdapt As DbDataAdapter = GetNewDataAdapter()

			'Select Command
			Dim tcmdSELECT As DbCommand = GetNewCommand()
            tcmdSELECT.CommandText = "SELECT * FROM TotalPeopleByHourReport WHERE Site_ID = @Site_ID"
            tcmdSELECT.Connection = GetNewConnection()
            tcmdSELECT.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

            tdapt.SelectCommand = tcmdSELECT

            'INSERT Command
            Dim cmdINSERT As DbCommand = GetNewCommand()
            cmdINSERT.CommandText = "InsertTotalPeopleByHourReport"
            cmdINSERT.CommandType = CommandType.StoredProcedure

            ' The insert sends only Site_ID and Active, so no other column value is passed to the
            ' procedure.
            cmdINSERT.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdINSERT.Parameters.Add(CreateParameter("@Active", Enums.DbDataType.Bit, 1, "Active", DataRowVersion.Current, False, ParameterDirection.Input))

            tdapt.InsertCommand = cmdINSERT


            'UPDATE Command
            Dim cmdUPDATE As DbCommand = GetNewCommand()
            cmdUPDATE.CommandText = "UpdateTotalPeopleByHourReport"
            cmdUPDATE.CommandType = CommandType.StoredProcedure

            cmdUPDATE.Parameters.Add(CreateParameter("@Email", Enums.DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUPDATE.Parameters.Add(CreateParameter("@Active", Enums.DbDataType.Bit, 1, "Active", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUPDATE.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUPDATE.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            cmdUPDATE.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' @Original_ID reads the Original version of Site_ID, so the update matches the row by
            ' the key it was loaded with, even if that key was edited locally.
            cmdUPDATE.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' The original RowVersion is sent with the update so the procedure receives the
            ' version that was read.
            cmdUPDATE.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            tdapt.UpdateCommand = cmdUPDATE


            'DELETE Command
            Dim cmdDELETE As DbCommand = GetNewCommand()
            ' Deletes only while the server RowVersion still equals the one that was read; if
            ' another writer has changed the row, nothing matches and nothing is deleted.
            cmdDELETE.CommandText = "DELETE FROM TotalPeopleByHourReport WHERE Site_ID = @Original_ID AND [RowVersion] = @Original_RowVersion"

            cmdDELETE.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            cmdDELETE.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            tdapt.DeleteCommand = cmdDELETE

            Return tdapt

        End Function

		''' <summary>
		''' Follows the same reconciliation as Router.Populate but is scoped by Site_ID, which also
		''' matches local rows to server rows; no event is raised when a row is removed.
		''' </summary>
		Public Shared Sub Populate(ByVal siteID As Global.System.Guid, Optional ByVal keepChanges As Boolean = False)

			Dim rowVersion As Int64

            If DbExtensions.DatabaseState.CanConnect Then
                ' If the schema is still missing and cannot be loaded, nothing is fetched.
                If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

                'Database fetch
                Dim dbTable As DataTable = ds.Tables(tableName).Clone
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        ' Marks the database as unreachable, so later Populate calls skip the
                        ' fetch entirely.
                        DbExtensions.DatabaseState.CanConnect = False
                        Return
                    End Try

                    Try
                        theAdapter.Fill(dbTable)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                'Rows deleted site side to be deleted here....
                Dim Changes = From row In ds.Tables(tableName) Where row("Site_ID").Equals(siteID)
                                Select row

                ' The lock is held across the whole loop, so any other code locking this table
                ' waits until every stale row is gone.
                SyncLock ds.Tables(tableName)
                For Each row In Changes.ToArray
                    ' Rows still in the Added state are local inserts that have not been saved, so
                    ' they are kept even though the server lacks them.
                    If dbTable.Rows.Find(row("Site_ID")) Is Nothing AndAlso row.RowState <> DataRowState.Added Then
                        'this row has been deleted from the database
                        ds.Tables(tableName).Rows.Remove(row)
                    End If
                Next
                End SyncLock

                ' Example: if the local maximum is 700 and the server returns rows at 650 and 720,
                ' only the 720 row passes the filter below; an equal version is skipped.
                rowVersion = Common.GetMaxRowVersion(Changes)

                'for all the rows in the dbtable (server)
                Dim changesList As IList(Of DataRow) = New List(Of DataRow)(From r In dbTable Where TimestampOperators.Compare(r("RowVersion"), rowVersion) > 0)

                Dim unchangedModifiedList As IList(Of DataRow) = New List(Of DataRow)

                ' Only when keepChanges is True, server rows whose local copy is Unchanged are
                ' split off and merged with preserveChanges False, so they take the server values.
                For Each changeRow As DataRow In changesList.ToArray
                    Dim dsRow = (From row In Changes Where Object.Equals(row("Site_ID"), changeRow("Site_ID"))).FirstOrDefault
                    If dsRow IsNot Nothing Then
                        If keepChanges AndAlso dsRow.RowState = DataRowState.Unchanged Then
                            unchangedModifiedList.Add(changeRow)
                            changesList.Remove(changeRow)
                        End If
                    End If
                Next

                SyncLock ds.Tables(tableName)
                    If unchangedModifiedList.Count > 0 Then
                        ds.Merge(unchangedModifiedList.ToArray, False, MissingSchemaAction.Ignore)
                    End If

                    If changesList.Count > 0 Then
                        ' With keepChanges False this merge overwrites local values; with True it
                        ' keeps pending local edits on the remaining rows.
                        ds.Merge(changesList.ToArray, keepChanges, MissingSchemaAction.Ignore)
                    End If

                End SyncLock

			End If


		End Sub

		''' <summary>
		''' This function gets this totalPeopleByHourReport's totalPeopleByHourReport from a site.
		''' It updates the data source with these elements...
		''' </summary>
        Public Shared Function GetTotalPeopleByHourReport(ByVal reportSite As Valvivio.Site) As Valvivio.TotalPeopleByHourReport

			' Refreshes the site's rows first, so the result reflects the latest fetch whenever
			' the database is reachable.
			Call Populate(reportSite.ID)

            ' Returns Nothing when there is no schema; otherwise it wraps only the first
            ' non-deleted row for the site.
            Return If(table.Columns.Count = 0,
               Nothing,
               (From row In ds.Tables(tableName) _
               Where row.RowState <> DataRowState.Deleted AndAlso row("Site_ID").Equals(reportSite.ID) _
               Select New Valvivio.TotalPeopleByHourReport(row, reportSite))(0))

		End Function

		Public Shared Function Create(ByVal Site_ID As Guid) As DataRow
			' Passes the Site_ID column name and the site's Guid along with the table name to
			' CreateRow; Site_ID is this table's primary key.
			Return CreateRow(tableName, "Site_ID", Site_ID)
		End Function

		Public Shared Sub Delete(ByVal row As DataRow)
			DeleteRow(row)
		End Sub

		Public Shared Sub Add(ByVal row As DataRow)
			AddRow(row, tableName)
		End Sub

		Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
			' Passes this class's adapter, whose update and delete commands carry the original
			' Site_ID and RowVersion.
			Common.Save(row, theAdapter, transaction)
		End Sub

		Public Shared Sub AcceptChanges(ByVal row As DataRow)
			Common.AcceptChanges(row)
		End Sub

		Public Shared Function GetMaxRowVersion() As Int64

			Return Common.GetMaxRowVersion(tableName)

		End Function

		''' <summary>
		''' This is the Find method.
		''' Because of my current work with LINQ I find the use
		''' of Lambda expressions to be more suited to O/R mapping.
		''' Besides - learning is good and we never stop.
		''' </summary>
		Public Shared Function Find(ByVal Name As String) As DataRow

			' Name must hold a Guid in string form, otherwise New Guid throws a FormatException.
			' Rows.Find searches the Site_ID primary key and returns Nothing when no row has that
			' key.
			Return ds.Tables(tableName).Rows.Find(New Guid(Name))

		End Function
#End Region

	End Class
End Namespace
