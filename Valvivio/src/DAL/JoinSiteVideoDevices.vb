' Keeps an in-memory copy of the site-to-video-device link rows in step with the database, one
' site at a time. Populate reads the links for a site through the shared adapter's select command.
' It drops in-memory rows the database no longer holds and merges in rows that are new, raising
' RowDeletedEvent or RowAddedEvent for each. Create, Add and Delete change rows in memory; Save
' and AcceptChanges pass them to Common with the adapter built once in CreateDataAdapter.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Valvivio.Enums

Namespace DAL
Friend Class JoinSiteVideoDevices
    Protected Const tableName = "SiteVideoDevices"

    Private Shared table As DataTable
    ''' <summary>
    ''' Built by a field initializer, so it exists before the Shared Sub New body runs; every caller
    ''' shares this adapter and its commands.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>
    ''' Raised by Populate for each database row that is merged in and was not already in memory for
    ''' that site and device.
    ''' </summary>
    Friend Shared Event RowAddedEvent(ByVal siteID As Guid, ByVal videoDeviceID As Guid)
    Friend Shared Event RowDeletedEvent(ByVal siteID As Guid, ByVal videoDeviceID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        ' tableName is a constant, so only the Site_ID value varies, and it is passed as a
        ' parameter.
        selectCommand.CommandText = "SELECT * FROM " & tableName & " WHERE Site_ID = @Site_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertSiteVideoDevices"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@VideoDevice_ID", DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateSiteVideoDevices"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@VideoDevice_ID", DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The update locates the existing row by its Original key values, so a row whose Site_ID
        ' or VideoDevice_ID was edited still matches its database row.
        updateCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_VideoDevice_ID", DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.UpdateCommand = updateCommand

        ' Deleted rows expose only their Original version in ADO.NET, so the delete filters on the
        ' original key values.
        deleteCommand.CommandText = "DELETE FROM " & tableName & _
        " WHERE Site_ID = @Original_Site_ID AND VideoDevice_ID = @Original_VideoDevice_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_VideoDevice_ID", DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        da.DeleteCommand = deleteCommand

        Return da
    End Function

    ''' <summary>
    ''' With keepChanges and wasModified both True, nothing is reloaded; any other combination
    ''' refreshes from the database.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
        If DatabaseState.CanConnect Then
            ' A table with no columns has no schema yet; if FillSchema fails, Populate returns and
            ' leaves memory unchanged.
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return
                End If
            End If

            If Not (keepChanges And wasModified) Then
                Dim sqlTable As DataTable = ds.Tables(tableName).Clone()
                ' The parameter value and the connection belong to the shared command, so the lock
                ' stops another caller from changing the site ID between setting it and Fill.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return
                    End Try
                    Try
                        theAdapter.Fill(sqlTable)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                Dim inMemoryRows As DataRow()

                ' This query is deferred, so each later enumeration re-reads the current table,
                ' including after rows are removed below.
                Dim inMemoryQuery = (From row In ds.Tables(tableName)
                                     Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Site_ID"), siteID)
                                     Select row)
                inMemoryRows = inMemoryQuery.ToArray

                For Each row In inMemoryRows
                    ' Find needs the primary key the clone copies from the source table. For
                    ' example, with memory holding devices A and B for site S and the database
                    ' returning A and C, B is not found here, so it is reported and removed.
                    If sqlTable.Rows.Find(New Object() {row("Site_ID"), row("VideoDevice_ID")}) Is Nothing Then
                        RaiseEvent RowDeletedEvent(row("Site_ID"), row("VideoDevice_ID"))
                        SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                        End SyncLock
                    End If
                Next

                ' Continuing that example, only C has no in-memory row with a matching
                ' VideoDevice_ID, so C is the only row raised and merged.
                Dim rows As New List(Of DataRow)(From row As DataRow In sqlTable.Rows
                                                 Where inMemoryQuery.FirstOrDefault(Function(x) Object.Equals(x("VideoDevice_ID"), row("VideoDevice_ID"))) Is Nothing
                                                 Select row)

                For Each row In rows
                    RaiseEvent RowAddedEvent(row("Site_ID"), row("VideoDevice_ID"))
                Next

                SyncLock ds.Tables(tableName)
                    ' keepChanges is passed as preserveChanges, and columns the target lacks are
                    ' ignored rather than added.
                    ds.Merge(rows.ToArray(), keepChanges, System.Data.MissingSchemaAction.Ignore)
                End SyncLock
            End If
        End If
    End Sub

    Public Shared Function Create(siteID As Guid, videoDeviceID As Guid) As DataRow
        Return CreateRow(tableName, "Site_ID", siteID, "VideoDevice_ID", videoDeviceID)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        ' If the site-device pair is already present, the row is silently not added, so duplicates
        ' never reach AddRow.
        If ds.Tables(tableName).Rows.Contains(New Object() {row("Site_ID"), row("VideoDevice_ID")}) = False Then
            AddRow(row, tableName)
        End If
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub
    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub
    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Function Find(ByVal siteID As Guid, ByVal videoDeviceID As Guid) As DataRow
        ' Finds by the two-part key, in the order Site_ID then VideoDevice_ID.
        Return ds.Tables(tableName).Rows.Find(New Object() {siteID, videoDeviceID})
    End Function
End Class
End Namespace
