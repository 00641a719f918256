Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Public Delegate Sub CredentialDeletedEventHandler(ByVal id As Guid)
Public Delegate Sub CredentialAddedEventHandler(ByVal row As DataRow, ByVal personID As Guid)
Public Delegate Sub ModifiedCredentialRemovedEventHandler(ByVal id As Guid)
Public Delegate Sub CredentialUpdatedEventHandler(ByVal id As Guid)

Partial Class Credential


#Region " Events "
    Public Shared Event CredentialDeleted As CredentialDeletedEventHandler
    Public Shared Event CredentialAdded As CredentialAddedEventHandler
    Public Shared Event ModifiedCredentialRemoved As ModifiedCredentialRemovedEventHandler
    Public Shared Event CredentialUpdated As CredentialUpdatedEventHandler
#End Region

    Shared tableName As String = "Credential"
    Shared theAdapter As DbDataAdapter = CreateCredentialDataAdapter()
    ''' <summary>
    ''' Shared initializers run in textual order, so tableName must stay declared above this line or
    ''' the table is created with Nothing as its name.
    ''' </summary>
    Shared table As DataTable = CreateTableAndFillSchema(tableName)

#Region " Constructor "
    Shared Sub New()
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Changed
    End Sub
#End Region

#Region " Create DataAdapter "
    Private Shared Function CreateCredentialDataAdapter() As DbDataAdapter

        Dim theAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        'Build select command
        '--------------------
        selectCommand.CommandText = "SELECT Credential.* FROM   Credential        INNER JOIN PersonCredentials ON Credential.ID = PersonCredentials.Credential_ID WHERE  PersonCredentials.Person_ID = @Person_ID and Credential.Deleted = 0 ORDER BY Credential.Number"
        selectCommand.Connection = GetNewConnection
        ' The select returns only rows with Deleted = 0, so a logically deleted credential counts
        ' as removed after the fill unless its ID is in modifiedIDs.
        selectCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.SelectCommand = selectCommand

        'Build insert command
        '--------------------
        insertCommand.CommandText = "InsertCredential"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.NVarChar, 50, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@HexNumber", DbDataType.NVarChar, 50, "HexNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@EPlexHexNumber", DbDataType.NVarChar, 50, "EPlexHexNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@BestNumber", DbDataType.NVarChar, 50, "BestNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@PIN", DbDataType.Int, 4, "PIN", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        ' RegistrationKey appears only in the insert parameters, so the update command never
        ' writes it.
        insertCommand.Parameters.Add(CreateParameter("@RegistrationKey", DbDataType.NVarChar, 50, "RegistrationKey", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@HasLockdownAccess", DbDataType.Bit, 1, "HasLockdownAccess", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CardFormat_ID", DbDataType.UniqueIdentifier, 16, "CardFormat_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.InsertCommand = insertCommand

        'Build update command
        '--------------------
        updateCommand.CommandText = "UpdateCredential"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.NVarChar, 50, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@HexNumber", DbDataType.NVarChar, 50, "HexNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@EPlexHexNumber", DbDataType.NVarChar, 50, "EPlexHexNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@BestNumber", DbDataType.NVarChar, 50, "BestNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@PIN", DbDataType.Int, 4, "PIN", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@HasLockdownAccess", DbDataType.Bit, 1, "HasLockdownAccess", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CardFormat_ID", DbDataType.UniqueIdentifier, 16, "CardFormat_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' Bound to the Original version, so an update carries the RowVersion the cache last read,
        ' not one set by a local edit.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        theAdapter.UpdateCommand = updateCommand

        'Build delete command
        '-------------------
        deleteCommand.CommandText = "sp_deleteCredential"
        deleteCommand.CommandType = CommandType.StoredProcedure
        deleteCommand.CommandTimeout = 300
        deleteCommand.Parameters.Add(CreateParameter("@credentialID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' @principalID and @workStation have no source column. Their values come from whatever is
        ' set on the parameter before the adapter deletes a row.
        deleteCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
        deleteCommand.Parameters.Add(CreateParameter("@workStation", DbDataType.NVarChar, 255))
        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter

    End Function
#End Region

#Region " Populate "
    Friend Shared Sub Populate(ByVal personID As Guid,
                               Optional ByVal keepChanges As Boolean = False,
                               Optional ByVal modifiedIDs As List(Of Guid) = Nothing)


        ' When CanConnect is False the whole call does nothing: no fill, no events, no cache
        ' change.
        If DatabaseState.CanConnect Then
            ' Fill schema into table object.
            If (table.Columns.Count <> 0 OrElse FillSchema(table)) Then
                '----keep a separate copy of the table for the DataAdapter.Fill command
                Dim credentialTable As DataTable = ds.Tables(tableName).Clone

                ' The adapter, command and connection are shared by every caller. The lock keeps
                ' one call's @Person_ID value, Open, Fill and Close from interleaving with
                ' another's.
                SyncLock theAdapter.SelectCommand
                    '----------------------------------
                    'Calls that fill Credential:
                    '----------------------------------
                    'Calls Credential.Populate(System.Guid) with this param:
                    'Us:                         personID
                    '----------------------------------
                    'Calls PersonCredentials.Populate(System.Guid) with this param:
                    'Us:                         personID
                    '----------------------------------
                    theAdapter.SelectCommand.Parameters("@Person_ID").Value = personID
                    Try
                        ' On failure the cache is left untouched and no events are raised.
                        ' CanConnect stays False, so later calls skip all work at the check above.
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    ' Filled into the schema-only clone so the shared cache changes only in the
                    ' merge below. The clone carries the primary key that Rows.Find relies on.
                    Try
                        theAdapter.Fill(credentialTable)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' Deferred query that is re-run each time it is enumerated, so after the removals
                ' below FirstOrDefault no longer finds removed rows. The loop needs ToArray
                ' because it removes rows from the table being read.
                Dim credValues = (From CredRow In ds.Tables(tableName)
                                  Join joinTableRow In ds.Tables("PersonCredentials") On CredRow("ID") Equals joinTableRow("Credential_ID")
                                  Select CredRow, joinTableRow).Where(Function(a) a.joinTableRow("Person_ID") = personID).Select(Function(a) a.CredRow)


                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

                    Dim sb As New System.Text.StringBuilder
                    For Each ID As Guid In modifiedIDs
                        '----look for the modified IDs in the datatable, if not there it was deleted and we should pass the ID back so we can
                        '----inform the user
                        If credentialTable.Rows.Find(ID) Is Nothing Then
                            ' Each ID is quoted and comma separated. Two IDs give 'id1','id2',
                            ' once the trailing comma is trimmed below. With no missing IDs no
                            ' query runs, so an empty IN () is never sent.
                            sb.Append(String.Format("'{0}',", ID.ToString))
                            ' Raised before the fetch below, so handlers run even if that
                            ' connection then fails.
                            RaiseEvent ModifiedCredentialRemoved(ID)
                        End If
                    Next

                    If sb.Length > 0 Then
                        sb.Remove(sb.Length - 1, 1)
                        ' This fetch has no Deleted filter and no person join. A modified
                        ' credential therefore comes back even when it was deleted or unlinked on
                        ' the server, and the loop below keeps it instead of dropping the pending
                        ' edit.
                        Using conn As DbConnection = GetNewConnection(), adapter As DbDataAdapter = GetNewDataAdapter($"SELECT * FROM Credential WHERE ID IN ({sb.ToString})", conn)
                            Try
                                conn.Open()
                            Catch ex As Exception
                                LogError(ex.ToString)
                                DatabaseState.CanConnect = False
                                Exit Sub
                            End Try
                            adapter.Fill(credentialTable)
                        End Using
                    End If

                End If

                'Now the table has been modified by the fill process
                'walk through the dataset to see if rows are no longer present
                For Each dr In credValues.ToArray()
                    ' A credential cached for this person but missing from the fill is gone from
                    ' the server, unlinked, or logically deleted. Rows.Remove detaches it instead
                    ' of marking it Deleted, so the delete command never runs for it.
                    If credentialTable.Rows.Find(dr("ID")) Is Nothing Then
                        ' Raised before the removal, so handlers can still find the row in the
                        ' cache.
                        RaiseEvent CredentialDeleted(dr("ID"))
                        SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(dr)
                        End SyncLock
                    End If
                Next

                ' Drops fetched rows whose RowVersion equals the cached one, since nothing changed
                ' on the server. Rows with no cached copy, or with a cached RowVersion of DBNull,
                ' stay and are merged.
                credentialTable.Rows.Cast(Of DataRow)().Where(Function(r As DataRow)
                                                                  Dim isDifferent As Boolean = True
                                                                  Dim localRow As DataRow = ds.Tables(tableName).Rows.Find(r("ID"))
                                                                  If localRow IsNot Nothing AndAlso Not IsDBNull(localRow("RowVersion")) Then
                                                                      isDifferent = TimestampOperators.Compare(r("RowVersion"), localRow("RowVersion")) <> 0
                                                                  End If
                                                                  Return Not isDifferent
                                                              End Function).ToList().ForEach(Sub(x) credentialTable.Rows.Remove(x))

                'so we have some columns in here...drop them down to Credential first......
                'If keepChanges is true, then we might want to make sure we keep any unchanged rows if they are modified in the returned data
                'If keepChanges is false, just replace the row with the one from the data adapter
                Dim unchangedRows As New List(Of DataRow)

                Dim credentialsToUpdate As New List(Of DataRow)

                If keepChanges Then

                    For Each drLocal As DataRow In credentialTable.Rows

                        Dim credID As Guid = drLocal("ID")
                        '----if the credentials are in both datatables, get the down-level one
                        Dim drCred = credValues.FirstOrDefault(Function(a) a("ID").Equals(credID))

                        If drCred IsNot Nothing Then
                            ' Only cached rows with no pending edit are overwritten outright.
                            ' Added or Modified rows stay in credentialTable for the preserving
                            ' merge below.
                            If drCred.RowState = DataRowState.Unchanged Then
                                unchangedRows.Add(drLocal)
                                credentialsToUpdate.Add(drLocal)
                            End If
                        End If

                    Next

                End If

                'this is pretty lame, but we're going to try to return deleted rows for elements that are supposed to keep their changes
                'to make the moveChangesToLocal() functions properly.
                'SO, in the case of updated rows,we completely destroy the row from the original and add it from the dal as it is a different row and represents the LAST version of the
                'credential data.  if we moved the orginal row and updated/accepted the data from the dal, then we would end up with the wrong data and original state of the row.
                'EXAMPLE: row A changes one (1) column, commits the change.  a sync occurs, and credential downloads the server version of the row, leaving the original at the DAL matching the client (going forward)
                'credential calls populate with keep changes set to true.  row A has deleted set to false and modified now.  then credential calls moveUpdatesToLocal() and the code will merge the changes
                'then the movetolocal() call will pick up the row as deleted (on its original state which is the SERVER value of the deleted field).  so we would break the ability of credential to see a logical deletion
                'So ... we keep the row we are going to update locally as deleted per the webserver.
                'now return deleted rows for credentials that were supposed to be kept.

                '----we need to break the relationship in the table prior to removing the row from the datatable
                '----or we will get a constraint violation
                SyncLock ds.Tables(tableName)
                    If unchangedRows.Count > 0 Then
                        ' With preserveChanges False, server values replace the unedited cached
                        ' rows. Removing them from credentialTable next keeps the table merge from
                        ' applying them a second time.
                        ds.Merge(unchangedRows.ToArray, False, MissingSchemaAction.Ignore)
                    End If

                    credentialsToUpdate.ForEach(Sub(x) credentialTable.Rows.Remove(x))
                    '----the row in the table should have been accepted and thus the version value is up to date for the next push
                    If credentialTable.Rows.Count > 0 Then
                        ' Merging with preserveChanges equal to keepChanges keeps pending local
                        ' values on edited rows. Their original values, including RowVersion, move
                        ' to the server copy, so the next update sends the version just read as
                        ' @Original_RowVersion.
                        ds.Tables(tableName).Merge(credentialTable, keepChanges, MissingSchemaAction.Ignore)
                        If Not keepChanges Then
                            ' Selects this person's Modified rows only, so other persons' pending
                            ' edits stay, and runs only when some row was merged. Added rows are
                            ' not touched.
                            Dim acceptChangesRows = From dr As DataRow In credValues Where dr.RowState = DataRowState.Modified Select dr
                            For Each dr As DataRow In acceptChangesRows
                                dr.RejectChanges()
                            Next
                        End If
                    End If
                End SyncLock

                '----we left the credentials that are in limbo going up to the logical server in the table but marked as not deleted locally
                '----since someone could change them and cause a violation
                '----if keepChanges is true, then we added rows above, so this all should work for
                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                    Dim modifiedRowsToMarkAsDeleted = From dr In ds.Tables(tableName).Rows Where modifiedIDs.Contains(dr("ID"))

                    For Each dr As DataRow In modifiedRowsToMarkAsDeleted
                        ' Runs after the merges so it lands on the merged rows. It overrides a
                        ' server Deleted flag on rows that were fetched back by ID.
                        dr("Deleted") = False
                    Next

                End If

            End If

        End If

    End Sub
#End Region

End Class
End Namespace
