' Keeps the VideoDevice rows of a shared in-memory DataSet in step with the database, one site at
' a time, and hands those rows to the rest of the program. A shared constructor builds one
' DbDataAdapter. Its select reads a site's undeleted devices through the SiteVideoDevices link
' table, and its insert, update and delete commands call stored procedures. Populate fills a
' scratch copy of the table and removes local rows the server no longer returns. It then merges in
' rows whose row version is newer than the newest one held locally, raising events for added and
' removed rows. GetVideoDevices refreshes the link table and then this table before joining them,
' while Save, Delete and AcceptChanges pass rows to shared helpers along with the same adapter.
Imports Valvivio.Enums
Imports System.Text
Imports System.Data.Common
Imports System.Threading

Namespace DAL
''' <summary>
''' Every member is Shared, so the adapter, its commands and the table are single instances for the
''' whole process, and concurrent callers share them.
''' </summary>
Friend Class VideoDevice

#Region "Read database calls" 

#Region "Member fields"

  Private Const tableName As String = "VideoDevice"
  ''' <summary>
  ''' Created in the shared constructor; Populate treats zero columns as a schema not yet loaded and
  ''' retries FillSchema before reading.
  ''' </summary>
  Private Shared table As DataTable
  ''' <summary>
  ''' One adapter serves every call; the select's site parameter and the delete's principal
  ''' parameter are set just before use, so their values carry over between calls.
  ''' </summary>
  Private Shared theAdapter As DbDataAdapter
  ''' <summary>
  ''' Raised from Populate for a fetched row that matches no local row of that site, before the row
  ''' is merged into the DataSet.
  ''' </summary>
  Public Shared Event RowAddedEvent(row As DataRow, siteID As Guid)
  ''' <summary>
  ''' Raised from Populate just before a local row is removed because the site query no longer
  ''' returns it.
  ''' </summary>
  Public Shared Event RowDeletedEvent(id As Guid, siteID As Guid)
  ''' <summary>
  ''' Raised for an ID from the caller's modified list that the site query did not return; that row
  ''' is then fetched directly by ID.
  ''' </summary>
  Public Shared Event ModifiedRowDeletedEvent(id As Guid)

#End Region

  ''' <summary>
  ''' Runs once, before the first use of any shared member, so the other methods can assume the
  ''' adapter and table objects exist.
  ''' </summary>
  Shared Sub New()
    theAdapter = CreateDataAdapter()
    table = CreateTableAndFillSchema(tableName)
  End Sub


  Private Shared Function CreateDataAdapter() As DbDataAdapter

    ' The function name serves as its return variable; each command is attached to it once its
    ' parameters are in place.
    CreateDataAdapter = GetNewDataAdapter()
    Dim selectCommand As DbCommand = GetNewCommand()
    Dim insertCommand As DbCommand = GetNewCommand()
    Dim updateCommand As DbCommand = GetNewCommand()
    Dim deleteCommand As DbCommand = GetNewCommand()

    'Create the select command
    selectCommand.CommandText = "SELECT VideoDevice.* " &
                                "FROM   VideoDevice INNER JOIN SiteVideoDevices " &
                                "ON VideoDevice.ID = SiteVideoDevices.VideoDevice_ID " &
                                "WHERE  SiteVideoDevices.Site_ID = @Site_ID " &
                                "AND VideoDevice.Deleted = 0 " &
                                "ORDER BY VideoDevice.Name"
    ' Only the select gets a connection here; Populate opens and closes it around each fill.
    selectCommand.Connection = GetNewConnection()
    ' Populate overwrites this parameter's Value with the requested site before every fill.
    selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    CreateDataAdapter.SelectCommand = selectCommand

    'Create the insert command
    insertCommand.CommandText = "InsertVideoDevice"
    insertCommand.CommandType = CommandType.StoredProcedure
    ' Insert sends every column except RowVersion, using current values.
    insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@Host", DbDataType.NVarChar, 50, "Host", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@Port", DbDataType.Int, 4, "Port", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@UserName", DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, True, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@Password", DbDataType.NVarChar, 50, "Password", DataRowVersion.Current, True, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@Authentication", DbDataType.Int, 4, "Authentication", DataRowVersion.Current, True, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@Settings", DbDataType.Image, 4, "Settings", DataRowVersion.Current, True, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
    CreateDataAdapter.InsertCommand = insertCommand

    'Create the update command
    updateCommand.CommandText = "UpdateVideoDevice"
    updateCommand.CommandType = CommandType.StoredProcedure
    updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Host", DbDataType.NVarChar, 50, "Host", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Port", DbDataType.Int, 4, "Port", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@UserName", DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, True, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Password", DbDataType.NVarChar, 50, "Password", DataRowVersion.Current, True, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Authentication", DbDataType.Int, 4, "Authentication", DataRowVersion.Current, True, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Settings", DbDataType.Image, 4, "Settings", DataRowVersion.Current, True, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
    ' ID and RowVersion are bound to the Original version, so the procedure receives the key and
    ' row version as they were loaded, even if the row was edited since.
    updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
    CreateDataAdapter.UpdateCommand = updateCommand

    deleteCommand.CommandText = "sp_deleteVideoDevice"
    deleteCommand.CommandType = CommandType.StoredProcedure
    ' Gives the delete procedure five minutes instead of the provider's default timeout.
    deleteCommand.CommandTimeout = 300
    deleteCommand.Parameters.Add(CreateParameter("@videoDeviceID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    ' Bound to no column; Delete fills it from the current thread principal before the row is
    ' marked deleted.
    deleteCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
    CreateDataAdapter.DeleteCommand = deleteCommand

  End Function

  ''' <summary>
  ''' Brings the in-memory rows of one site up to date with the server. With keepChanges, unchanged
  ''' local rows take the server values while edited ones keep their edits, and IDs in modifiedIDs
  ''' that the site query drops are re-read by ID. Does nothing when CanConnect is False or the
  ''' schema cannot be loaded, and sets CanConnect to False when a connection cannot be opened.
  ''' </summary>
  Public Shared Sub Populate(siteID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
    If DatabaseState.CanConnect Then
      If table.Columns.Count <> 0 OrElse FillSchema(table) Then

        'Fill a temporary table using the adapter
        Dim tempTable As DataTable = ds.Tables(tableName).Clone

        ' Serializes use of the shared select command, whose parameter value and connection a
        ' concurrent Populate for another site would otherwise overwrite.
        SyncLock theAdapter.SelectCommand
          theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
          Try
            theAdapter.SelectCommand.Connection.Open()
          Catch ex As Exception
            LogError(ex.ToString)
            DatabaseState.CanConnect = False
            ' Returns before any removal or merge, so the DataSet is left exactly as it was when
            ' the server cannot be reached.
            Exit Sub
          End Try
          Try
            theAdapter.Fill(tempTable)
          Finally
            theAdapter.SelectCommand.Connection.Close()
          End Try
        End SyncLock

        ' commonRows below is a deferred query that re-runs each time it is enumerated, so after
        ' the removal loop it no longer yields the removed rows.
        Dim databaseTable = ds.Tables(tableName)
        Dim linkTable = ds.Tables("SiteVideoDevices")

        'An inner join for all the common rows
        Dim commonRows = From row In databaseTable
                         Join svdRow In linkTable
                         On row("ID", Common.LoadedVersion(row)) Equals svdRow("VideoDevice_ID", Common.LoadedVersion(svdRow))
                         Where row.RowState <> DataRowState.Deleted AndAlso
                               svdRow.RowState <> DataRowState.Deleted AndAlso
                               Object.Equals(svdRow("Site_ID"), siteID)
                         Select row

        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
          'See if any of the modified rows are no longer returned from the server
          Dim updatedIDs As New StringBuilder
          Dim deletedIDs As New List(Of Guid)
          For Each id In modifiedIDs
            ' Rows.Find works on tempTable because Clone copies the primary key of the DataSet
            ' table.
            If tempTable.Rows.Find(id) Is Nothing Then
              'We use a string builder here to make one trip to the database to get the deleted rows out sooner rather than later
              updatedIDs.Append(String.Format("@ID{0},", deletedIDs.Count))
              ' Builds numbered placeholders: with two missing IDs the text becomes "@ID0,@ID1,"
              ' and, once the trailing comma is removed, the query reads WHERE ID IN (@ID0,@ID1),
              ' each bound to the ID at the same index.
              deletedIDs.Add(id)
              RaiseEvent ModifiedRowDeletedEvent(id)
            End If
          Next

          'Get any deleted rows so that we don't have to do a call for each one
          If updatedIDs.Length > 0 Then
            'Take off the last comma and fill the temp table with the deleted rows
            updatedIDs.Remove(updatedIDs.Length - 1, 1)
            Using conn As DbConnection = GetNewConnection()
              ' This query has no Deleted or site filter, so rows re-read here land in tempTable
              ' and therefore survive the removal loop below.
              Using adapter = GetNewDataAdapter(String.Format("SELECT * FROM VideoDevice WHERE ID IN ({0})", updatedIDs.ToString), conn)
                For index = 0 To deletedIDs.Count - 1
                  Dim parameter = CreateParameter(String.Format("@ID{0}", index), DbDataType.UniqueIdentifier, 16)
                  parameter.Value = deletedIDs(index)
                  adapter.SelectCommand.Parameters.Add(parameter)
                Next
                Try
                  conn.Open()
                Catch ex As Exception
                  LogError(ex.ToString)
                  DatabaseState.CanConnect = False
                  Exit Sub
                End Try
                ' The Using blocks close and dispose the connection and adapter, including when
                ' the open fails and the method exits early.
                adapter.Fill(tempTable)

              End Using
            End Using

          End If

        End If

        'Remove the common rows that are no longer on the server
        For Each row In commonRows.ToArray
          ' Locally added rows are kept because they have not been saved yet and so cannot appear
          ' in the server result.
          If tempTable.Rows.Find(row("ID")) Is Nothing AndAlso row.RowState <> DataRowState.Added Then
            RaiseEvent RowDeletedEvent(row("ID"), siteID)
            SyncLock ds.Tables(tableName)
            ds.Tables(tableName).Rows.Remove(row)
            End SyncLock
          End If
        Next
        ' Taken after the removals because commonRows is re-evaluated. For example, if the
        ' remaining local rows reach version 500 and the server returns versions 480 and 510, only
        ' the 510 row counts as changed.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(commonRows)

        '***************************************************
        'THIS IS THE START OF CODE USED TO GET THE NEW ITEMS
        Dim changedRows As New List(Of DataRow)(From r In tempTable
                                                Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)

        Dim changesOnly As New List(Of DataRow)
        For Each row In changedRows.ToArray
          Dim rowID As Guid = row("ID")
          ' A linear search over the re-run join for each changed row.
          Dim result = commonRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), rowID))
          If result Is Nothing Then
            'This is a new row
            RaiseEvent RowAddedEvent(row, siteID)
          Else
            ' An unchanged local row has no edits to protect, so with keepChanges it moves to
            ' changesOnly and takes the server values outright; edited local rows stay in
            ' changedRows.
            If keepChanges AndAlso result.RowState = DataRowState.Unchanged Then
              changesOnly.Add(row)
              changedRows.Remove(row)
            End If
          End If
        Next

        '***************************************************
        'THIS IS THE START OF CODE USED TO ADD/MERGE ITEMS INTO THE DATATABLE
        SyncLock ds.Tables(tableName)
          If changesOnly.Count > 0 Then
            ' preserveChanges False replaces the current values of the matching local rows with
            ' the server's.
            ds.Merge(changesOnly.ToArray, False, MissingSchemaAction.Ignore)
          End If
          If changedRows.Count > 0 Then
            ' With keepChanges True, Merge keeps the current values of edited local rows and
            ' stores the server values as their Original version; rows absent locally are added
            ' either way.
            ds.Merge(changedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
          End If
        End SyncLock

        ' Runs after the merge so the flag is reset on the rows now in the DataSet; a changed
        ' value leaves each row modified for the next save.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
          'We always need to set deleted back to false as it can't be set to true from a different device and if it is changed here then it has come from here meaning we must push the change back to the database
          Dim updatedRows = From row In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso (modifiedIDs.Contains(row("ID")) And row("Deleted") = True)
          For Each row As DataRow In updatedRows
            row("Deleted") = False
          Next
        End If

      End If
    End If
  End Sub


  ''' <summary>
  ''' Refreshes the link table and this table for the site, then returns a deferred sequence that
  ''' wraps each linked, undeleted row in a Valvivio.VideoDevice each time it is enumerated, against
  ''' the tables as they are then. Returns an empty sequence while either schema is missing, such as
  ''' after a failed connection.
  ''' </summary>
  Public Shared Function GetVideoDevices(site As Valvivio.Site) As IEnumerable(Of Valvivio.VideoDevice)
    'Get the most up to date data
    JoinSiteVideoDevices.Populate(site.ID, False, False)
    VideoDevice.Populate(site.ID, False, Nothing)

    If table.Columns.Count = 0 OrElse ds.Tables("SiteVideoDevices").Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.VideoDevice)

    Dim databaseTable = ds.Tables(tableName)
    Dim linkTable = ds.Tables("SiteVideoDevices")

    'An inner join for all the common rows
    Dim commonRows = From row In databaseTable
                     Join svdRow In linkTable
                     On row("ID", Common.LoadedVersion(row)) Equals svdRow("VideoDevice_ID", Common.LoadedVersion(svdRow))
                     Where row.RowState <> DataRowState.Deleted AndAlso
                           svdRow.RowState <> DataRowState.Deleted AndAlso
                           Object.Equals(svdRow("Site_ID"), site.ID)
                     Select New Valvivio.VideoDevice(row, site)

    Return commonRows
  End Function

  Public Shared Function Create() As DataRow
    Return CreateRow(tableName)
  End Function

  Public Shared Sub Add(row As DataRow)
    AddRow(row, tableName, True)
  End Sub

  Public Shared Sub Delete(row As DataRow)
    ' The cast throws if the current principal is not a ValvivioPrincipal. The parameter sits on
    ' the shared command, so it holds the principal from the most recent Delete call.
    theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
    DeleteRow(row)
  End Sub

  Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
    ' The shared adapter carries the stored-procedure commands built in CreateDataAdapter, so
    ' saved rows go through those procedures.
    Common.Save(row, theAdapter, transaction)
  End Sub

  Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
    Common.Save(rows, theAdapter, transaction)
  End Sub

  Public Shared Sub AcceptChanges(row As DataRow)
    Common.AcceptChanges(row)
  End Sub

  Public Shared Sub AcceptChanges(rows() As DataRow)
    Common.AcceptChanges(rows)
  End Sub

  Public Shared Function Find(ID As System.Guid) As DataRow
    ' Searches only rows already loaded into the DataSet, by primary key, and returns Nothing when
    ' the ID is not there.
    Return ds.Tables(tableName).Rows.Find(ID)
  End Function

  ''' <summary>
  ''' Repeats Populate's site join without a server call, giving the newest row version among the
  ''' loaded, undeleted rows linked to the site.
  ''' </summary>
  Public Shared Function GetMaxRowVersion(siteID As Guid) As Long
    Dim databaseTable = ds.Tables(tableName)
    Dim linkTable = ds.Tables("SiteVideoDevices")

    'An inner join for all the common rows
    Dim commonRows = From row In databaseTable
                     Join svdRow In linkTable
                     On row("ID", Common.LoadedVersion(row)) Equals svdRow("VideoDevice_ID", Common.LoadedVersion(svdRow))
                     Where row.RowState <> DataRowState.Deleted AndAlso
                           svdRow.RowState <> DataRowState.Deleted AndAlso
                           Object.Equals(svdRow("Site_ID"), siteID)
                     Select row

    Return Common.GetMaxRowVersion(commonRows)
  End Function

#End Region 'Read database calls

End Class
End Namespace
