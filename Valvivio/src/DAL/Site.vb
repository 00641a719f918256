' Keeps an in-memory Site table in step with the database and runs one-off queries against the
' Site table and its related tables. One shared adapter holds a select filtered by principal,
' insert and update stored procedures, and a delete procedure. Populate and GetSites fill a
' separate buffer, merge it into the shared table under a lock, then compare RowVersion values to
' raise SiteChanged with the IDs that changed. Save, Delete and AcceptChanges pass rows and the
' shared adapter on to Common helpers. The other functions open their own short-lived connections,
' and those that catch a failed Open clear DatabaseState.CanConnect, which several of them check
' before trying the database.
Imports System.Data.Common

Namespace DAL
    ''' <summary>
    ''' A Data access layer for the Site Table
    ''' </summary>
    Friend Class Site

#Region " Specialized Site table schema "
        Private Shared tableName As String = "Site"
        Private Shared theAdapter As DbDataAdapter = CreateSiteDataAdapter()
        ''' <summary>
        ''' The shared table that Populate and GetSites lock and merge into. Populate treats a
        ''' column count of zero as meaning the schema has not been loaded yet.
        ''' </summary>
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

        ''' <summary>
        ''' Builds the four adapter commands. Only the select command gets a connection here; the
        ''' insert, update and delete commands are left without one.
        ''' </summary>
        Private Shared Function CreateSiteDataAdapter() As DbDataAdapter
            Dim adapter = GetNewDataAdapter()
            Dim selectCommand = GetNewCommand()
            Dim insertCommand = GetNewCommand()
            Dim updateCommand = GetNewCommand()
            Dim deleteCommand = GetNewCommand()

            ' The join limits the rows to sites linked to one principal through
            ' ValvivioPrincipalSites, so after Populate the table holds only that principal's
            ' sites, ordered by name.
            selectCommand.CommandText = "SELECT [Site].* " &
                                        "FROM   [Site] " &
                                        "       INNER JOIN ValvivioPrincipalSites ON [Site].ID = ValvivioPrincipalSites.Site_ID " &
                                        "WHERE  ValvivioPrincipalSites.ValvivioPrincipal_ID = @ValvivioPrincipal_ID " &
                                        " ORDER BY [Site].Name"
            selectCommand.Connection = GetNewConnection()
            ' The source column here has no effect on the select; Populate sets the value before
            ' each Fill.
            selectCommand.Parameters.Add(
             CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16,
                             "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            ' Each insert parameter reads the Current version of its column. Description and
            ' CustomID are the only parameters given True in the sixth argument, both here and in
            ' the update command.
            insertCommand.CommandText = "InsertSite"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 100, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Description", Enums.DbDataType.NVarChar, 255, "Description", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@PollingSuspended", Enums.DbDataType.Bit, 1, "PollingSuspended", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@AutoUpdate", Enums.DbDataType.Bit, 1, "AutoUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@DefaultTimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "DefaultTimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@ADAgent", Enums.DbDataType.Bit, 1, "ADAgent", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@ExtendedMemory", Enums.DbDataType.Bit, 1, "ExtendedMemory", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@ResetAntiPassbackTime", Enums.DbDataType.Int, 4, "ResetAntiPassbackTime", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@EPlexMasterPIN", Enums.DbDataType.Int, 4, "EPlexMasterPIN", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SiteCode", Enums.DbDataType.NVarChar, 50, "SiteCode", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@CardNumber", Enums.DbDataType.NVarChar, 50, "CardNumber", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@EPlexHexNumber", Enums.DbDataType.NVarChar, 50, "EPlexHexNumber", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@CustomID", Enums.DbDataType.NVarChar, 255, "CustomID", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SiteNotes", Enums.DbDataType.NVarChar, 500, "SiteNotes", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@DefaultCredentialType", Enums.DbDataType.Int, 4, "DefaultCredentialType", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.InsertCommand = insertCommand

            ' Unlike the insert, the update sends no @ID or @SiteCode. It passes ID and RowVersion
            ' from the Original version, the values as loaded rather than as edited, so a SiteCode
            ' edit is not sent by this command.
            updateCommand.CommandText = "UpdateSite"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 100, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Description", Enums.DbDataType.NVarChar, 255, "Description", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@PollingSuspended", Enums.DbDataType.Bit, 1, "PollingSuspended", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@AutoUpdate", Enums.DbDataType.Bit, 1, "AutoUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@DefaultTimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "DefaultTimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@ADAgent", Enums.DbDataType.Bit, 1, "ADAgent", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@ExtendedMemory", Enums.DbDataType.Bit, 1, "ExtendedMemory", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@ResetAntiPassbackTime", Enums.DbDataType.Int, 4, "ResetAntiPassbackTime", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@EPlexMasterPIN", Enums.DbDataType.Int, 4, "EPlexMasterPIN", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@CardNumber", Enums.DbDataType.NVarChar, 50, "CardNumber", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@EPlexHexNumber", Enums.DbDataType.NVarChar, 50, "EPlexHexNumber", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@CustomID", Enums.DbDataType.NVarChar, 255, "CustomID", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SiteNotes", Enums.DbDataType.NVarChar, 500, "SiteNotes", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@DefaultCredentialType", Enums.DbDataType.Int, 4, "DefaultCredentialType", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand

            ' CommandTimeout is in seconds, so the procedure may run for up to ten minutes.
            deleteCommand.CommandText = "sp_deleteSite"
            deleteCommand.CommandType = CommandType.StoredProcedure
            deleteCommand.CommandTimeout = 600
            ' @siteID reads the Original version because a row in the Deleted state has no Current
            ' version to read.
            deleteCommand.Parameters.Add(CreateParameter("@siteID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' This parameter has no source column, so the adapter never fills it from the row;
            ' Delete sets it before each delete.
            deleteCommand.Parameters.Add(CreateParameter("@principalID", Enums.DbDataType.UniqueIdentifier, 16))
            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function
#End Region

#Region " Table preload "
        ''' <summary>
        ''' Refreshes the Site table.
        ''' </summary>
        Public Shared Sub Populate(principalID As Guid, preserveChanges As Boolean)
            'verify if a database connection can be established
            If DatabaseState.CanConnect = False Then Exit Sub

            ' The schema is loaded on the first call only. If it cannot be loaded, the refresh is
            ' skipped and the table stays empty of columns.
            If table.Columns.Count = 0 Then
                'Populate the schema
                If FillSchema(table) = False Then Exit Sub
            End If

            'prepare a buffer
            Dim buffer As DataTable = ds.Tables(tableName).Clone

            ' Concurrent Populate calls share the parameter and the connection. Without this lock,
            ' one thread could change the principal ID or close the connection while another is
            ' filling.
            SyncLock theAdapter.SelectCommand
                'Set the parameters
                theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principalID

                'open the connection
                Try
                    ' A failed Open marks the database unreachable and leaves the table untouched.
                    ' Later calls then exit at the CanConnect check at the top.
                    theAdapter.SelectCommand.Connection.Open()
                Catch e As Exception
                    LogError(e.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                'fill the buffer
                Try
                    ' Filling a buffer instead of the table keeps readers of the shared table from
                    ' seeing a half-loaded set. The Finally closes the connection even when Fill
                    ' throws, and the exception still propagates.
                    theAdapter.Fill(buffer)
                Finally
                    'close the adapter
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'Merge the changes 
            Dim existingData As DataTable
            SyncLock table
                ' GetChanges returns Nothing when the table has no pending edits, which skips the
                ' two merges below.
                Dim changes = table.GetChanges

                If Not changes Is Nothing Then
                    ' This carries pending local edits through the refresh. With preserveChanges
                    ' True, a local unsaved Name "A" against a database Name "B" keeps "A" as
                    ' current and "B" as original. Merging the result back into buffer then lets
                    ' "A" survive the merge into the table. With False, "B" wins.
                    changes.Merge(buffer, preserveChanges)
                    buffer.Merge(changes, False)
                End If

                ' The copy is taken before the merge so that existingData still holds the
                ' RowVersion values from before the refresh.
                existingData = table.Copy
                ' The change read, the snapshot copy and the merge run under the table lock. The
                ' change detection runs outside it.
                table.Merge(buffer, False, MissingSchemaAction.Ignore)
            End SyncLock

            'find out which rows had a timestamp change
            Dim changedItems = From orow As DataRow In existingData.Rows Join dbrow As DataRow In buffer.Rows
                               On orow("ID") Equals dbrow("ID")
                               Where If(IsDBNull(orow("RowVersion")), True, TimestampOperators.Compare(dbrow("RowVersion"), orow("RowVersion")) <> 0)
                               Select orow.Field(Of Guid)("ID")

            ' The query is deferred, so Count runs the join and ToList runs it again. Because it
            ' is an inner join, rows present on only one side are never reported. A local
            ' RowVersion of DBNull always counts as changed; otherwise IDs whose two RowVersion
            ' values differ are reported.
            If changedItems.Count > 0 Then
                ' The event is raised after the table lock is released, with the shared table as
                ' its sender.
                RaiseEvent SiteChanged(table, New SiteChangedEventArgs(changedItems.ToList))
            End If
        End Sub

        ''' <summary>
        ''' Raised by both Populate and GetSites, carrying the IDs of sites whose RowVersion differs
        ''' from the one held before the refresh.
        ''' </summary>
        Friend Shared Event SiteChanged As EventHandler(Of SiteChangedEventArgs)
#End Region

#Region " Properties "

#End Region

#Region " Methods "
        ''' <summary>
        ''' The new row is not yet in the table. Save adds it if it is still Detached.
        ''' </summary>
        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        Public Shared Sub Delete(row As DataRow)
            ' The adapter and its parameter are shared, so the value set here stays in place for
            ' later deletes. The cast throws unless the thread principal is a ValvivioPrincipal.
            theAdapter.DeleteCommand.Parameters("@principalID").Value = DirectCast(Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).ID
            DeleteRow(row) 'logical delete
        End Sub

        ''' <summary>
        ''' The adapter only sends rows that belong to a table, so a Detached row is added first.
        ''' Otherwise it would never be inserted.
        ''' </summary>
        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            If row.RowState = DataRowState.Detached Then
                AddRow(row, tableName, True)
            End If
            Common.Save(row, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' This overload does not add Detached rows, so every row passed in must already be in the
        ''' table.
        ''' </summary>
        Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function

        ''' <summary>
        ''' These rows are removed outright rather than marked Deleted, so the adapter sends no
        ''' delete for them.
        ''' </summary>
        Friend Shared Sub RemoveRows(rows As List(Of DataRow))
            For Each row In rows
                ds.Tables(tableName).Rows.Remove(row)
            Next
        End Sub

        ''' <summary>
        ''' Returns Nothing when the database is flagged unreachable, when the connection fails to
        ''' open, or when no site has that ID. CloseConnection closes the connection as soon as the
        ''' reader closes.
        ''' </summary>
        Public Shared Function GetSiteName(site_ID As System.Guid) As String
            Dim siteName As String = Nothing
            If DatabaseState.CanConnect = False Then Return siteName
            Using connection = GetNewConnection()
                Using command = GetNewCommand("SELECT Name FROM Site WHERE ID = @ID", connection)
                    command.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", site_ID))
                    'open the connection
                    Try
                        connection.Open()
                    Catch e As Exception
                        LogError(e.ToString)
                        DatabaseState.CanConnect = False
                        Return siteName
                    End Try
                    Using reader = command.ExecuteReader(System.Data.CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
                        If reader.Read Then
                            siteName = reader(0)
                        End If
                        reader.Close()
                    End Using
                End Using
            End Using
            Return siteName
        End Function

        ''' <summary>
        ''' Runs on the caller's connection, which must already be open and is left open. It returns
        ''' String.Empty when no row matches and does not check CanConnect.
        ''' </summary>
        Public Shared Function GetName(id As Guid, connection As DbConnection) As String
            GetName = String.Empty
            Using command = GetNewCommand()
                command.CommandText = "SELECT [Name] FROM Site WHERE ID = @ID"
                command.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, id))
                command.Connection = connection
                Using reader = command.ExecuteReader
                    If reader.HasRows Then
                        While reader.Read
                            GetName = reader("Name")
                        End While
                    End If
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Counts the groups marked Active that are linked to the site. Returning Nothing from an
        ''' Integer function yields 0, so a failed connection reads the same as a site with no
        ''' active groups.
        ''' </summary>
        Public Shared Function GetActiveGroupCount(siteID As Guid) As Integer
            Dim queryString As String = "SELECT Count(Group_ID) FROM   SiteGroups Join [Group] ON SiteGroups.Group_ID = [Group].ID Where  SiteGroups.Site_ID = @SiteID and [Group].Active = 1 "
            Using connection = GetNewConnection()
                'open the connection
                Try
                    connection.Open()
                Catch e As Exception
                    LogError(e.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Using com = GetNewCommand(queryString, connection)
                    com.Parameters.Add(CreateParameterWithValue("@SiteID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))
                    Using reader = com.ExecuteReader
                        If reader.Read Then
                            Return reader.GetValue(0)
                        End If
                    End Using
                End Using
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Counts credentials that have settings for the site, at least one person link, are active
        ''' and not deleted, and belong to an active person. DISTINCT counts a credential once even
        ''' when several persons share it. A failed connection returns 0.
        ''' </summary>
        Public Shared Function GetActiveCredentialCount(siteID As Guid) As Integer
            Dim queryString As String = "SELECT Count(DISTINCT(Credential.ID)) FROM   Credential " &
                            "       INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                            "       INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = Credential.ID " &
                            "       INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                            "WHERE  (Credential.IsActive = 1 And Credential.Deleted = 0) " &
                            "       AND (Person.IsActive = 1 And Credential.Deleted = 0) " &
                            "       AND CredentialSettingsBySite.Site_ID = @SiteID"
            Using connection = GetNewConnection()
                'open the connection
                Try
                    connection.Open()
                Catch e As Exception
                    LogError(e.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Using com = GetNewCommand(queryString, connection)
                    com.Parameters.Add(CreateParameterWithValue("@SiteID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))
                    Using reader = com.ExecuteReader
                        If reader.Read Then
                            Return reader.GetValue(0)
                        End If
                    End Using
                End Using
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Counts credentials that are not deleted where the credential or a linked person is
        ''' inactive. A credential linked to both an active and an inactive person appears here and
        ''' also in the active count.
        ''' </summary>
        Public Shared Function GetInactiveCredentialCount(siteID As Guid) As Integer
            Dim queryString As String = "SELECT Count(DISTINCT(Credential.ID)) FROM   Credential " &
                            "       INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                            "       INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = Credential.ID " &
                            "       INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                            "WHERE  (Credential.IsActive = 0 OR Person.IsActive = 0 ) " &
                            "       AND Credential.Deleted = 0 " &
                            "       AND CredentialSettingsBySite.Site_ID = @SiteID"
            Using connection = GetNewConnection()
                'open the connection
                Try
                    connection.Open()
                Catch e As Exception
                    LogError(e.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Using com = GetNewCommand(queryString, connection)
                    com.Parameters.Add(CreateParameterWithValue("@SiteID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))
                    Using reader = com.ExecuteReader
                        If reader.Read Then
                            Return reader.GetValue(0)
                        End If
                    End Using
                End Using
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns True when any non-deleted site that has settings for the credential has a master
        ''' PIN matching pin. It returns False when offline or when the connection fails.
        ''' </summary>
        Friend Shared Function IsMasterPIN(pin As Integer, currentCredentialID As Guid) As Boolean
            'verify if a database connection can be established
            If DatabaseState.CanConnect = False Then Return False
            'Create a sql connection
            Using sqlConnection = GetNewConnection()

                Dim stringBuilder As New Text.StringBuilder
                'The SiteIDs table
                stringBuilder.Append("CREATE TABLE #SiteIDs(ID uniqueidentifier NOT NULL); ")
                ' The temp table and the SELECT run in one batch on one connection, so #SiteIDs
                ' exists for the query and is dropped at its end. The credential ID goes in as a
                ' parameter.
                stringBuilder.Append("INSERT INTO #SiteIDs (ID) (SELECT Site_ID FROM CredentialSettingsBySite WHERE Credential_ID = @currentCredentialID); ")

                ' The first 5 of the 8 zero-padded digits of the master PIN are compared, or the
                ' first 7 when ExtendedPin is set. For
                ' example, master PIN 1234567 becomes '01234567' and then '01234', which matches
                ' pin 1234 padded to '01234'. Only sites that have settings for the current
                ' credential are searched.
                stringBuilder.Append("SELECT TOP 1 [Site].ID FROM [Site] INNER JOIN #SiteIDs SiteIDs ON SiteIDs.ID = [Site].ID CROSS JOIN (SELECT CASE (SELECT TOP 1 ExtendedPin FROM ApplicationSettings) WHEN 1 THEN 7 ELSE 5 END AS [PinLength]) PinSetting WHERE LEFT(RIGHT('00000000' + CONVERT(varchar(8), [Site].EPlexMasterPIN), 8), PinSetting.[PinLength]) = RIGHT('00000000' + CONVERT(varchar(8), @Number), PinSetting.[PinLength]) AND [Deleted] = 0 ; ")

                stringBuilder.Append("DROP TABLE #SiteIDs;")

                Using command = GetNewCommand(stringBuilder.ToString, sqlConnection)
                    command.Parameters.Add(CreateParameterWithValue("@Number", Enums.DbDataType.Int, 4, pin))
                    command.Parameters.Add(CreateParameterWithValue("@currentCredentialID", Enums.DbDataType.UniqueIdentifier, 16, currentCredentialID))
                    'open the connection
                    Try
                        sqlConnection.Open()
                    Catch e As Exception
                        LogError(e.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try
                    'read the reader
                    Using reader = command.ExecuteReader
                        Return reader.HasRows
                    End Using
                End Using
            End Using
            Return False
        End Function

        ''' <summary>
        ''' Same check as the other overload but over the given site IDs. An empty list leaves
        ''' #SiteIDs empty, so the result is False.
        ''' </summary>
        Friend Shared Function IsMasterPIN(pin As Integer, SiteIDs As List(Of Guid)) As Boolean
            'verify if a database connection can be established
            If DatabaseState.CanConnect = False Then Return False
            'Create a sql connection
            Using sqlConnection = GetNewConnection()

                Dim stringBuilder As New Text.StringBuilder
                'The SiteIDs table
                stringBuilder.Append("CREATE TABLE #SiteIDs(ID uniqueidentifier NOT NULL); ")
                For Each siteID In SiteIDs
                    ' Each ID is written into the SQL as text. Guid.ToString produces only hex
                    ' digits and hyphens inside the quotes.
                    stringBuilder.Append(String.Format("INSERT INTO #SiteIDs (ID) VALUES ('{0}'); ", siteID.ToString))
                Next

                ' Here the cut is done in SQL and the padding of @Number in code. For example,
                ' master PIN 420000 becomes '00420000' and then '00420', which equals pin 420
                ' padded to five digits.
                stringBuilder.Append("SELECT TOP 1 [Site].ID FROM [Site] INNER JOIN #SiteIDs SiteIDs ON SiteIDs.ID = [Site].ID WHERE CASE (SELECT TOP 1 ExtendedPin" + " FROM ApplicationSettings) " & vbCrLf &
                                     vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "                    WHEN 1 THEN LEFT(RIGHT('00000000' + CONVERT(varchar(8), [Site].EPlexMasterPIN), 8), 7)" & vbCrLf &
                                     vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "                    ELSE LEFT(RIGHT('00000000' + CONVERT(varchar(8), [Site].EPlexMasterPIN), 8), 5)" & vbCrLf &
                                     vbTab & vbTab & vbTab & vbTab & vbTab & "                    END = @Number AND [Deleted] = 0 ; ")

                stringBuilder.Append("DROP TABLE #SiteIDs;")

                Using command = GetNewCommand(stringBuilder.ToString, sqlConnection)
                    ' The padding length comes from the in-memory ExtendedPin setting, while the
                    ' SQL takes its cut length from the ApplicationSettings table, so the two must
                    ' agree for a match. A pin longer than the pad length keeps all its digits and
                    ' cannot match.
                    command.Parameters.Add(CreateParameterWithValue("@Number", Enums.DbDataType.NVarChar, 8,
                                            If(Valvivio.ApplicationSettings.AppSettings.ExtendedPin,
                                               pin.ToString.PadLeft(7, "0"c), pin.ToString.PadLeft(5, "0"c))))
                    'open the connection
                    Try
                        sqlConnection.Open()
                    Catch e As Exception
                        LogError(e.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try
                    'read the reader
                    Using reader = command.ExecuteReader
                        Return reader.HasRows
                    End Using
                End Using
            End Using
            Return False
        End Function

        ''' <summary>
        ''' Reads SiteCode, a text column on insert, and returns it as an Integer. When the
        ''' connection fails or no non-deleted site matches, the function returns 0: Nothing and
        ''' falling off the end both give the Integer default.
        ''' </summary>
        Public Shared Function GetEPlexExternalCode(Site As Valvivio.Site) As Integer
            Using connection = GetNewConnection()
                'open the connection
                Try
                    connection.Open()
                Catch e As Exception
                    LogError(e.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Using com = GetNewCommand("SELECT SiteCode FROM [Site] WHERE Deleted = 0 AND ID = @Site_ID ", connection)
                    com.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", Site.ID))
                    Using reader = com.ExecuteReader
                        If reader.Read Then
                            Return reader.GetValue(0)
                        End If
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns an empty sequence when offline or when OpenConnection fails. Sites with a master
        ''' PIN of 0 are left out.
        ''' </summary>
        Friend Shared Function GetMasterPINs() As IEnumerable(Of Integer)
            'verify if a database connection can be established
            If DatabaseState.CanConnect = False Then Return Enumerable.Empty(Of Integer)
            'Create a sql command
            Using connection As SqlClient.SqlConnection = GetNewConnection()
                Using command As SqlClient.SqlCommand = GetNewCommand("SELECT [EPlexMasterPIN] FROM [Site] WHERE [Deleted] = 0 AND [EPlexMasterPIN] <> 0", connection)
                    'open the connection
                    If OpenConnection(connection) = False Then Return Enumerable.Empty(Of Integer)
                    Dim ds As New DataSet
                    Dim adapter As SqlClient.SqlDataAdapter = GetNewDataAdapter(command)
                    'Fill the dataset and close the connection
                    Try
                        adapter.Fill(ds)
                        ' The query is lazy but reads only the locally filled DataSet. Enumerating
                        ' it after the Finally has closed the connection therefore still works.
                        Return (From row As DataRow In ds.Tables(0)
                                         Select row.Field(Of Integer)("EPlexMasterPIN"))

                    Finally
                        connection.Close()
                    End Try
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns Nothing when offline or when the connection fails, and an empty list when no
        ''' site has a hex number. NOLOCK reads without waiting on other transactions' locks, so
        ''' uncommitted values can appear.
        ''' </summary>
        Friend Shared Function GetMasterEPlexHexCredentials() As List(Of String)
            'Create the list
            Dim returnList As New List(Of String)
            'verify if a database connection can be established
            If DatabaseState.CanConnect = False Then Return Nothing
            Using connection = GetNewConnection()
                'open the connection
                Try
                    connection.Open()
                Catch e As Exception
                    LogError(e.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Using com = GetNewCommand("SELECT EPlexHexNumber FROM [Site] WITH (NOLOCK) WHERE [Deleted] = 0 AND EPlexHexNumber IS NOT NULL", connection)
                    Using reader = com.ExecuteReader
                        If reader.HasRows Then
                            While reader.Read
                                returnList.Add(reader(0))
                            End While
                        End If
                    End Using
                End Using
            End Using
            Return returnList
        End Function

        ''' <summary>
        ''' True means a non-deleted site has exactly this EPlexHexNumber. The comparison is on the
        ''' whole string.
        ''' </summary>
        Friend Shared Function IsMasterCredential(EPlexHex As String) As Boolean
            'verify if a database connection can be established
            If DatabaseState.CanConnect = False Then Return True
            Using sqlConnection = GetNewConnection()
                Using sqlCommand = sqlConnection.CreateCommand
                    sqlCommand.CommandText = "SELECT Top 1 * FROM [Site] WITH (NOLOCK) WHERE EPlexHexNumber = @EPlexHexNumber AND [Deleted] = 0"
                    sqlCommand.Parameters.Add(CreateParameterWithValue("@EPlexHexNumber", Enums.DbDataType.NVarChar, 50, EPlexHex))
                    'open the connection
                    Try
                        sqlConnection.Open()
                    Catch e As Exception
                        LogError(e.ToString)
                        'Log the error and return true so that we will not allow the adding of the credential until the server is online.
                        DatabaseState.CanConnect = False
                        Return True
                    End Try
                    'read the reader
                    Using reader = sqlCommand.ExecuteReader
                        Return reader.HasRows
                    End Using
                End Using
            End Using
            'Default return is true so that we will not allow the adding of the credential until the server is online.
            Return True
        End Function

        ''' <summary>
        ''' Loads every non-deleted site, with no principal filter, merges it into the shared table
        ''' and raises SiteChanged as Populate does. It returns a two-item list: index 0 holds the
        ''' added sites and index 1 the removed ones. It does not check CanConnect first, and a
        ''' failed Fill returns Nothing without clearing it.
        ''' </summary>
        Friend Shared Function GetSites() As List(Of List(Of Valvivio.Site))
            'Create a temp data table
            Dim dbTable = table.Clone
            Using connection = GetNewConnectionNoSQLServerCheck()
                Using adapter = GetNewDataAdapter("SELECT  * FROM Site Where [Deleted] =  0", connection)
                    'open the connection
                    Try
                        connection.Open()
                    Catch e As Exception
                        LogError(e.ToString)
                        DatabaseState.CanConnect = False
                        Return Nothing
                    End Try
                    'fill the data table from the database
                    Try
                        adapter.Fill(dbTable)
                    Catch ex As Exception
                        LogError(ex.ToString)
                        Return Nothing
                    End Try
                End Using
            End Using

            'merge the changes
            Dim shallowCopy As DataTable

            SyncLock table
                ' The copy is taken under the lock before the merge, so it holds the set of rows
                ' and RowVersions from before the refresh.
                shallowCopy = table.Copy
                table.Merge(dbTable, False, MissingSchemaAction.Ignore)
            End SyncLock

            'find out which rows had a timestamp change
            Dim changedItems = From orow As DataRow In shallowCopy.Rows Join dbrow As DataRow In dbTable.Rows
                               On orow("ID") Equals dbrow("ID")
                               Where If(IsDBNull(orow("RowVersion")), True, TimestampOperators.Compare(dbrow("RowVersion"), orow("RowVersion")) <> 0)
                               Select orow.Field(Of Guid)("ID")

            'Create a list of added items
            Dim addedItems As New List(Of DataRow)
            For Each row As DataRow In dbTable.Rows
                ' Rows.Find relies on the primary key that Clone and Copy carry over. Example: the
                ' copy held B and C, and the database returns A and B, so A counts as added.
                If shallowCopy.Rows.Find(row("ID")) Is Nothing Then
                    Dim dbRow = table.Rows.Find(row("ID"))
                    If dbRow IsNot Nothing Then addedItems.Add(dbRow)
                End If
            Next

            'Create a list of removed data rows
            Dim removedItems As New List(Of DataRow)
            ' Continuing the example, C counts as removed. Merge only adds and updates rows, so C
            ' is still found in the shared table.
            For Each row As DataRow In shallowCopy.Rows
                If dbTable.Rows.Find(row("ID")) Is Nothing Then
                    Dim dbRow = table.Rows.Find(row("ID"))
                    If dbRow IsNot Nothing Then removedItems.Add(dbRow)
                End If
            Next

            Dim addedValvivioSites As List(Of Valvivio.Site) = Nothing
            Dim deletedValvivioSites As List(Of Valvivio.Site) = Nothing

            ' The added list stays Nothing when nothing was added.
            If addedItems.Count > 0 Then
                addedValvivioSites = New List(Of Valvivio.Site)(From r In addedItems Select New Valvivio.Site(r))
            End If

            ' The removed list is Nothing only when the table was empty before the refresh.
            ' Otherwise it is a list, possibly empty.
            If shallowCopy.Rows.Count > 0 Then
                deletedValvivioSites = New List(Of Valvivio.Site)(From r In removedItems Select New Valvivio.Site(r))
            End If

            Dim returnlist As New List(Of List(Of Valvivio.Site))
            returnlist.Add(addedValvivioSites)
            returnlist.Add(deletedValvivioSites)

            'raise a Site table change event
            If changedItems.Count > 0 Then RaiseEvent SiteChanged(table, New SiteChangedEventArgs(changedItems.ToList))

            Return returnlist
        End Function

        ''' <summary>
        ''' Returns False when the connection fails or no non-deleted site has that CustomID. It
        ''' connects without checking CanConnect first.
        ''' </summary>
        Public Shared Function CustomSiteIDExists(id As String) As Boolean
            Using connection = GetNewConnection()
                Using com = GetNewCommand("SELECT CustomID FROM [Site] WHERE [CustomID] = @CustomID And Deleted = 0", connection)
                    com.Parameters.Add(CreateParameterWithValue("@CustomID", Enums.DbDataType.NVarChar, 255, "CustomID", id))
                    'Open the connection
                    Try
                        connection.Open()
                    Catch e As Exception
                        LogError(e.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try
                    'Execute the command
                    Using reader = com.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
                        If reader.Read Then
                            Return If(IsDBNull(reader("CustomID")), False, True)
                        Else
                            Return False
                        End If
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns -1 when offline or when the connection fails, which keeps a failure apart from a
        ''' count of zero.
        ''' </summary>
        Friend Shared Function GetNumberOfActiveSites() As Integer
            Dim returnValue As Integer = -1

            If DatabaseState.CanConnect = False Then Return returnValue
            Using connection = GetNewConnection()
                Using command = connection.CreateCommand
                    command.CommandText = "SELECT Count(*) FROM Site WHERE Deleted = 0"
                    'Open the connection
                    Try
                        connection.Open()
                    Catch e As Exception
                        LogError(e.ToString)
                        DatabaseState.CanConnect = False
                        Return returnValue
                    End Try
                    Using reader = command.ExecuteReader
                        If reader.Read Then
                            Return reader(0)
                        End If
                    End Using
                End Using
            End Using

            Return returnValue
        End Function

#End Region

    End Class

End Namespace
