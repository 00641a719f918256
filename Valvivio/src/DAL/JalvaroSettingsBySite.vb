Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Xml.Serialization
Imports Valvivio.Enums


Namespace DAL
    ''' <summary>
    ''' Keeps the shared copy of the JalvaroSettingsBySite table in Common.ds in sync with the
    ''' database one site at a time. Rows are keyed by Site_ID.
    ''' </summary>
    Friend Class JalvaroSettingsBySite
#Region " Constructor "
        ''' <summary>
        ''' Runs once, before first use, so later Clone and NewRow calls have columns to copy.
        ''' </summary>
        Shared Sub New()
            ' Get the table schema so that we can create new rows, 
            ' even when through a deserialization.
            table = CreateTableAndFillSchema(tableName)
        End Sub
#End Region

#Region " Data Updating "
        ''' <summary>
        ''' Only select and update commands are set. Saves go through the stored procedure
        ''' UpdateJalvaroSettingsBySite.
        ''' </summary>
        Private Shared Function CreateDataAdapter() As DbDataAdapter
            Dim da As DbDataAdapter = GetNewDataAdapter()
            Dim selectCommand As DbCommand = GetNewCommand()
            Dim updateCommand As DbCommand = GetNewCommand()

            selectCommand.CommandText = "SELECT * FROM JalvaroSettingsBySite WHERE Site_ID = @Site_ID"
            selectCommand.Connection = GetNewConnection()
            selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            da.SelectCommand = selectCommand

            updateCommand.CommandText = "UpdateJalvaroSettingsBySite"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@APIUrl", DbDataType.NVarChar, -1, "APIUrl", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@CertificateData", DbDataType.Image, -1, "CertificateData", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@CredentialIdentity", DbDataType.Int, 4, "CredentialIdentity", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Takes the Original version of RowVersion, so the value last read from the database
            ' is sent rather than the current value.
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            da.UpdateCommand = updateCommand

            Return da
        End Function

        Public Shared Sub Populate(
                    ByVal siteID As Guid,
                    Optional ByVal keepChanges As Boolean = False,
                    Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

            ' Once a failed open has set CanConnect to False, Populate returns here and the cached
            ' rows stay as they are.
            If Not DatabaseState.CanConnect Then Exit Sub
            ' Retries loading the schema if it failed earlier. Without columns, Clone and
            ' Rows.Find have nothing to work on.
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

            ' Get a copy of the table with no data in it but with all of the same settings as Common.Connections.ds.Tables(tableName).
            ' We will Fill this table instead because it is faster this way.
            Dim newTable As DataTable = Common.ds.Tables(tableName).Clone

            ' SqlAdapter will clear the table by default before filling and we don't want this.
            ' So first Fill newTable with no data then Merge it into Common.Connections.ds.Tables(tableName).

            SyncLock theAdapter.SelectCommand
                ' The adapter and its command are shared, so the parameter is set inside the lock.
                ' Otherwise two sites could overwrite each other's value before Fill.
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    ' On failure the error is logged and the database is marked unreachable, and
                    ' the cache is not touched.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(newTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Typed wrapper for the DataRowCollection.

            Dim qDataRows As EnumerableRowCollection(Of DataRow) =
                Common.ds.Tables(tableName).
                    AsEnumerable.
                    Where(Function(row) row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), siteID)).
                    Select(Function(row) row)

            ' qDataRows is deferred and would see its own removals, so it is snapshotted with
            ' ToArray. Cached rows for this site that the database no longer returns are dropped.
            ' Rows that are still Added locally are kept, since they were never saved.
            SyncLock Common.ds.Tables(tableName)
            For Each deletedRow In qDataRows.ToArray
                ' Find works because Clone carries over the primary key on Site_ID.
                Dim fm As DataRow = newTable.Rows.Find(deletedRow("Site_ID"))

                If fm Is Nothing And deletedRow.RowState <> DataRowState.Added Then
                    Common.ds.Tables(tableName).Rows.Remove(deletedRow)
                End If
            Next
            End SyncLock

            ' Get the highest RowVersion.

            Dim maxRowVersion As Long = Common.GetMaxRowVersion(qDataRows)

            ' Get all of the added and modified rows as a list that can be modified.

            Dim addedModifiedRows As New List(Of DataRow)(
                newTable.AsEnumerable.
                    Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))

            ' Find each row that has been added or modified and add or update it in the table.

            Dim refreshedRows As New List(Of DataRow)

            ' The highest RowVersion is taken from this site's cached rows after the removals.
            ' Only fetched rows above it count as new or changed. For example, with a cached
            ' maximum of 1000 and fetched rows at 1000 and 1005, only the 1005 row is kept.
            If keepChanges Then
                For Each srcRow In addedModifiedRows.ToArray
                    Dim modelID As Object = srcRow("Site_ID")
                    Dim destRow As DataRow = qDataRows.FirstOrDefault(Function(x)
                                                                          Return Equals(x("Site_ID"), modelID)
                                                                      End Function)
                    ' Fetched rows whose cached copy has pending edits stay in addedModifiedRows,
                    ' where merging with preserveChanges True keeps those edits.
                    If destRow IsNot Nothing AndAlso destRow.RowState = DataRowState.Unchanged Then
                        refreshedRows.Add(srcRow)
                        addedModifiedRows.Remove(srcRow)
                    End If
                Next
            End If

            ' Merge the newly retrieved rows into the table.

            ' Lock the table while we merge.

            SyncLock Common.ds.Tables(tableName)

                If refreshedRows.Count > 0 Then
                    ' Neither modified or added, so should be refreshed and has no changes, so we can set them back to Unchanged (AcceptChanges).
                    Common.ds.Merge(refreshedRows.ToArray, False, MissingSchemaAction.Ignore)
                End If

                ' Without keepChanges every new or changed row lands here, and merging with False
                ' lets fetched values replace pending local edits.
                If addedModifiedRows.Count > 0 Then
                    ' Merge modified and added rows but don't clear changes because other people may still be editing these rows.
                    Common.ds.Merge(addedModifiedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
                End If

            End SyncLock

        End Sub
#End Region

#Region " Data Access "
        ' Database table name. Used in populating and saving.
        Private Shared tableName As String = "JalvaroSettingsBySite"

        ' Table to hold schema so that we can safely clone the table to send through remoting.
        Private Shared table As DataTable

        ' SqlDataAdapter used to fill this table. 
        Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

        ''' <summary>
        ''' Returns the Jalvaro settings of a Site.
        ''' </summary>
        Public Shared Function GetJalvaroSettingsBySite(ByVal site As Valvivio.Site) As Valvivio.JalvaroSettingsBySite

            ' Only this site's rows are refreshed. If the database is unreachable, the cached row,
            ' if any, is still returned.
            Populate(site.ID)

            ' Without a schema, Field would fail on the missing Site_ID column.
            If table.Columns.Count = 0 Then Return Nothing

            ' Returns Nothing when the site has no settings row.
            Return (
                Common.ds.Tables(tableName).
                    AsEnumerable.
                    Where(Function(row) row.RowState <> DataRowState.Deleted AndAlso row.Field(Of Guid)("Site_ID") = site.ID).
                    Select(Function(row) New Valvivio.JalvaroSettingsBySite(row, site))).
                    FirstOrDefault

        End Function

        ''' <summary>
        ''' Creates and returns a new DataRow in the table.
        ''' </summary>
        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        ''' <summary>
        ''' Use this method if a row is not added through the constructor.
        ''' </summary>
        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName)
        End Sub

        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)

        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

            Common.Save(row, theAdapter, transaction)

        End Sub

        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' Looks up by Site_ID and returns Nothing when no row matches.
        ''' </summary>
        Public Shared Function Find(ByVal ID As Guid) As DataRow
            Return ds.Tables(tableName).Rows.Find(ID)
        End Function

        Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long
            Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
        End Function

#End Region

    End Class
End Namespace
