' Loads, caches and saves the alarm watch settings row for each site. A single shared
' DbDataAdapter holds the SQL select and delete commands and the stored-procedure insert and
' update commands, and a shared schema table holds the column layout. Populate reads one site's
' rows from the server and updates the shared dataset table ds.Tables("AlarmWatch") to match. It
' drops local rows the server no longer has and merges only server rows whose RowVersion is newer
' than the local maximum. GetAlarmWatch calls Populate before reading, and Save reuses the same
' adapter under a caller-supplied transaction.
Imports System.Data.Common

Namespace DAL
Friend Class AlarmWatch

    Private Shared ReadOnly tableName As String = "AlarmWatch"
    ''' <summary>
    ''' Built once for the whole process, so every caller shares its commands and the select
    ''' connection; Populate locks on its SelectCommand for that reason.
    ''' </summary>
    Private Shared ReadOnly theAdapter As DbDataAdapter = CreateAlarmWatchDataAdapter()
    ''' <summary>
    ''' If the schema could not be read, this table has zero columns, which Populate and
    ''' GetAlarmWatch both check before going on.
    ''' </summary>
    Private Shared ReadOnly table As DataTable = CreateTableAndFillSchema(tableName)

    Private Shared Function CreateAlarmWatchDataAdapter() As DbDataAdapter

        Dim da As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM AlarmWatch WHERE Site_ID = @Site_ID"
        ' Only the select command gets a connection in this function; the insert, update and
        ' delete commands are given none here.
        selectCommand.Connection = GetNewConnection()
        ' The value is left empty here and is set on each call inside Populate's lock.
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand

        Dim insertCommand As DbCommand = GetNewCommand()
        insertCommand.CommandText = "InsertAlarmWatch"
        insertCommand.CommandType = CommandType.StoredProcedure
        ' The insert sends ten columns, and Site_ID doubles as the row key.
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Delay", Enums.DbDataType.Int, 4, "Delay", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Direction", Enums.DbDataType.Int, 4, "Direction", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ActiveOnly", Enums.DbDataType.Bit, 1, "ActiveOnly", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@NotUsedReader", Enums.DbDataType.Bit, 1, "NotUsedReader", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IncludeReportSettings", Enums.DbDataType.Bit, 1, "IncludeReportSettings", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SeparatePagesBySurname", Enums.DbDataType.Bit, 1, "SeparatePagesBySurname", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IncludePersonType", Enums.DbDataType.Bit, 1, "IncludePersonType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@OptionalField1_ID", Enums.DbDataType.UniqueIdentifier, 16, "OptionalField1_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@OptionalField2_ID", Enums.DbDataType.UniqueIdentifier, 16, "OptionalField2_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.InsertCommand = insertCommand

        Dim updateCommand As DbCommand = GetNewCommand()
        updateCommand.CommandText = "UpdateAlarmWatch"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Delay", Enums.DbDataType.Int, 4, "Delay", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Email", Enums.DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Direction", Enums.DbDataType.Int, 4, "Direction", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ActiveOnly", Enums.DbDataType.Bit, 1, "ActiveOnly", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@NotUsedReader", Enums.DbDataType.Bit, 1, "NotUsedReader", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IncludeReportSettings", Enums.DbDataType.Bit, 1, "IncludeReportSettings", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SeparatePagesBySurname", Enums.DbDataType.Bit, 1, "SeparatePagesBySurname", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Input_ID", Enums.DbDataType.UniqueIdentifier, 16, "Input_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Bound to the Original version, so the row is identified by the key as it was last read,
        ' even if the current Site_ID was edited.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' RowVersion is passed as an 8-byte binary value taken from the original row, for the
        ' concurrency check on the server side.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IncludePersonType", Enums.DbDataType.Bit, 1, "IncludePersonType", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@OptionalField1_ID", Enums.DbDataType.UniqueIdentifier, 16, "OptionalField1_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@OptionalField2_ID", Enums.DbDataType.UniqueIdentifier, 16, "OptionalField2_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Not bound to any column; every update sends the constant True.
        updateCommand.Parameters.Add(CreateParameterWithValue("@OptionalFieldsExist", Enums.DbDataType.Bit, True))
        da.UpdateCommand = updateCommand

        Dim deleteCommand As DbCommand = GetNewCommand()
        ' Matching on the original RowVersion as well as the key means that a row changed on the
        ' server since it was read is left untouched, with zero rows affected.
        deleteCommand.CommandText = "DELETE FROM AlarmWatch WHERE Site_ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        da.DeleteCommand = deleteCommand

        Return da

    End Function

    Public Shared Sub Populate(Site_ID As Guid, Optional KeepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)

        If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

        ' The schema is filled lazily on the first call; if that fails, nothing is loaded.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Clone copies the columns and the primary key but no rows; Rows.Find below depends on
        ' that key.
        Dim exists As DataTable = ds.Tables(tableName).Clone

        ' The shared parameter and connection must not be changed by two callers at once.
        SyncLock theAdapter.SelectCommand

            theAdapter.SelectCommand.Parameters("@Site_ID").Value = Site_ID

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' Clearing this flag makes later Populate calls return at the first check without
                ' trying to connect.
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Try
                theAdapter.Fill(exists)
            Finally
                ' Closing in Finally releases the connection even when Fill throws; the exception
                ' itself still reaches the caller.
                theAdapter.SelectCommand.Connection.Close()
            End Try

        End SyncLock

        ' A deferred query, so it is evaluated again each time it is enumerated: here, after the
        ' removals at GetMaxRowVersion, and in the KeepChanges loop.
        Dim remainingRecords = (From row In ds.Tables(tableName)
                                Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Site_ID"), Site_ID)
                                Select row)

        SyncLock ds.Tables(tableName)
        For Each row In remainingRecords.ToArray()
            ' A local row the server no longer returns is removed outright, not marked Deleted, so
            ' no delete is sent for it later. Rows Added locally but not yet saved are kept.
            If exists.Rows.Find(row("Site_ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                ds.Tables(tableName).Rows.Remove(row)
            End If
        Next
        End SyncLock

        ' Server rows count as updated only if their RowVersion exceeds the highest local one. For
        ' example, with local rows at 5, a server row at 7 is merged and one at 5 is skipped.
        Dim lastUpdateCheck As Long = GetMaxRowVersion(remainingRecords)

        Dim updatedRecords = New List(Of DataRow)(exists.AsEnumerable().Where(Function(r) TimestampOperators.Compare(r("RowVersion"), lastUpdateCheck) > 0))
        Dim unchangedRecords As New List(Of DataRow)

        ' A server row whose local copy is Unchanged goes to a separate merge that overwrites it.
        ' Rows with local edits, or with no local copy, stay in the list that is merged with
        ' KeepChanges as preserveChanges.
        If KeepChanges Then

            ' If KeepChanges, "conflict" rows will remain changed,
            ' so they should be removed from the Merge set.
            For Each row In updatedRecords.ToArray
                Dim rowID = row("Site_ID")
                Dim localRow = remainingRecords.FirstOrDefault(Function(x) Object.Equals(x("Site_ID"), rowID))
                If localRow IsNot Nothing AndAlso localRow.RowState = DataRowState.Unchanged Then
                    unchangedRecords.Add(row)
                    updatedRecords.Remove(row)
                End If
            Next

        End If

        SyncLock ds.Tables(tableName)

            ' Merge unchanged records manually to prevent
            ' firing AcceptChanges in the main Merge.
            If unchangedRecords.Count > 0 Then
                ' preserveChanges False lets the server values replace the local current and
                ' original values of these untouched rows.
                ds.Merge(unchangedRecords.ToArray(), False, MissingSchemaAction.Ignore)
            End If

            ' Merge all other records with appropriate PreserveChanges.
            If updatedRecords.Count > 0 Then
                ' With KeepChanges True, locally edited rows keep their current values and take
                ' the server values only as originals. With False, the server values replace both.
                ds.Merge(updatedRecords.ToArray(), KeepChanges, MissingSchemaAction.Ignore)
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns Nothing when the schema is unavailable or when the site has no non-deleted row.
    ''' Otherwise it wraps the first matching row.
    ''' </summary>
    Public Shared Function GetAlarmWatch(alarmWatchSite As Global.Valvivio.Site) As Global.Valvivio.AlarmWatch

        Populate(alarmWatchSite.ID)

        If table.Columns.Count = 0 Then Return Nothing

        ' ElementAtOrDefault(0) yields Nothing for an empty result instead of throwing.
        Return (From row In ds.Tables(tableName)
                Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Site_ID"), alarmWatchSite.ID)
                Select New Global.Valvivio.AlarmWatch(row, alarmWatchSite)).ElementAtOrDefault(0)

    End Function

    Public Shared Function Create(siteID As Guid) As DataRow
        ' Creates a row keyed by the site's ID; it is not part of the shared table until Add is
        ' called.
        Return CreateRow(tableName, "Site_ID", siteID)
    End Function

    Public Shared Sub Delete(row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Add(row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        ' The adapter built above supplies the insert, update and delete commands used for this
        ' row.
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

End Class
End Namespace
