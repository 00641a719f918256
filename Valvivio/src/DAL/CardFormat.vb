' Keeps an in-memory cache of card format rows in a shared DataTable and moves them to and from
' the database through one shared data adapter, whose select is plain SQL and whose insert, update
' and delete run stored procedures. Populate refreshes the cache from the server, dropping rows
' the server no longer has and merging server values with pending local changes; GetCardFormats
' wraps the refreshed rows in Valvivio.CardFormat objects. Create builds a new row, either zeroed
' or copied from a default Wiegand format, adds it to the cache and returns it for editing. Save
' and Delete later push changes through the adapter, and Delete must first stamp the shared delete
' command with the current principal and machine name. A failed connection clears
' DatabaseState.CanConnect, after which Populate and IsAssigned return at once.
Namespace DAL
Friend Class CardFormat

#Region "Access"
    ''' <summary>
    ''' Key used to create the cache table, to look it up in Common.ds, and to pass to CreateRow,
    ''' AddRow and GetMaxRowVersion.
    ''' </summary>
    Private Shared tableName As String = "CardFormat"
    ''' <summary>
    ''' The one cache shared by every caller; Populate locks it around each removal and merge.
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' Shared field initializers run before the Shared Sub New body, so the adapter exists before
    ''' the table is built; one adapter and one select connection serve the whole process.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateCardFormatDataAdapter()

#End Region

#Region "Events"
    ''' <summary>
    ''' Raised by Populate with the ID of a cached row the server no longer has, just before that
    ''' row leaves the cache.
    ''' </summary>
    Public Shared Event CardFormatRemoved(ByVal id As Guid, ByVal e As EventArgs)
    Public Shared Event CardFormatAdded(ByVal id As DataRow, ByVal e As EventArgs)
    Public Shared Event ModifiedCardFormatRemoved(ByVal row As DataRow)
#End Region

#Region "Constructor"

    ''' <summary>
    ''' Holds no state; every member is Shared.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Runs once, before the first use of any shared member, so the cache table exists before
    ''' Populate or Create touches it.
    ''' </summary>
    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub
#End Region

#Region "Create Data Adapter"

    ''' <summary>
    ''' Builds the adapter once: only the select command gets a connection here, and Populate opens
    ''' and closes it around each Fill.
    ''' </summary>
    Private Shared Function CreateCardFormatDataAdapter() As DbDataAdapter

        Dim da As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        selectCommand.CommandText = "SELECT * FROM CardFormat ORDER BY Name"
        selectCommand.Connection = GetNewConnection()

        da.SelectCommand = selectCommand

        'INSERT STATMENT

        insertCommand.CommandText = "InsertCardFormat"
        ' Each insert parameter maps to the column of the same name and reads the row's Current
        ' value; ID is sent from the row, so this command supplies the key rather than reading one
        ' back.
        insertCommand.CommandType = CommandType.StoredProcedure

        insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Length", Enums.DbDataType.Int, 4, "Length", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CardNumberLocation", Enums.DbDataType.Int, 4, "CardNumberLocation", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CardNumberLength", Enums.DbDataType.Int, 4, "CardNumberLength", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FacilityCodeLocation", Enums.DbDataType.Int, 4, "FacilityCodeLocation", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FacilityCodeLength", Enums.DbDataType.Int, 4, "FacilityCodeLength", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IssueCodeLocation", Enums.DbDataType.Int, 4, "IssueCodeLocation", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IssueCodeLength", Enums.DbDataType.Int, 4, "IssueCodeLength", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@NumWiegandEvenBits", Enums.DbDataType.Int, 4, "NumWiegandEvenBits", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@NumWiegandOddBits", Enums.DbDataType.Int, 4, "NumWiegandOddBits", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CardFormatFlags", Enums.DbDataType.Int, 4, "CardFormatFlags", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CardNumberLeadPadding", Enums.DbDataType.Int, 4, "CardNumberLeadPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CardNumberTrailPadding", Enums.DbDataType.Int, 4, "CardNumberTrailPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IssueCodeLeadPadding", Enums.DbDataType.Int, 4, "IssueCodeLeadPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IssueCodeTrailPadding", Enums.DbDataType.Int, 4, "IssueCodeTrailPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FacilityCodeLeadPadding", Enums.DbDataType.Int, 4, "FacilityCodeLeadPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FacilityCodeTrailPadding", Enums.DbDataType.Int, 4, "FacilityCodeTrailPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@AccessControlTrackNumber", Enums.DbDataType.Int, 4, "AccessControlTrackNumber", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FacilityCode", Enums.DbDataType.Int, 4, "FacilityCode", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Valvivio_Enum", Enums.DbDataType.Int, 4, "Valvivio_Enum", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@UserDefined", Enums.DbDataType.Int, 4, "UserDefined", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", Data.DataRowVersion.Current, False, ParameterDirection.Input))


        da.InsertCommand = insertCommand

        Dim updateText As String = "UpdateCardFormat"

        'UPDATE STATMENT
        updateCommand.CommandText = updateText
        ' Same column set as the insert except ID, again from Current values, so any field edited
        ' locally reaches the procedure.
        updateCommand.CommandType = CommandType.StoredProcedure

        updateCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.Int, 4, "Type", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Length", Enums.DbDataType.Int, 4, "Length", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CardNumberLocation", Enums.DbDataType.Int, 4, "CardNumberLocation", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CardNumberLength", Enums.DbDataType.Int, 4, "CardNumberLength", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@FacilityCodeLocation", Enums.DbDataType.Int, 4, "FacilityCodeLocation", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@FacilityCodeLength", Enums.DbDataType.Int, 4, "FacilityCodeLength", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IssueCodeLocation", Enums.DbDataType.Int, 4, "IssueCodeLocation", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IssueCodeLength", Enums.DbDataType.Int, 4, "IssueCodeLength", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@NumWiegandEvenBits", Enums.DbDataType.Int, 4, "NumWiegandEvenBits", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@NumWiegandOddBits", Enums.DbDataType.Int, 4, "NumWiegandOddBits", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CardFormatFlags", Enums.DbDataType.Int, 4, "CardFormatFlags", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CardNumberLeadPadding", Enums.DbDataType.Int, 4, "CardNumberLeadPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CardNumberTrailPadding", Enums.DbDataType.Int, 4, "CardNumberTrailPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IssueCodeLeadPadding", Enums.DbDataType.Int, 4, "IssueCodeLeadPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IssueCodeTrailPadding", Enums.DbDataType.Int, 4, "IssueCodeTrailPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@FacilityCodeLeadPadding", Enums.DbDataType.Int, 4, "FacilityCodeLeadPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@FacilityCodeTrailPadding", Enums.DbDataType.Int, 4, "FacilityCodeTrailPadding", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@AccessControlTrackNumber", Enums.DbDataType.Int, 4, "AccessControlTrackNumber", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@FacilityCode", Enums.DbDataType.Int, 4, "FacilityCode", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Valvivio_Enum", Enums.DbDataType.Int, 4, "Valvivio_Enum", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@UserDefined", Enums.DbDataType.Int, 4, "UserDefined", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", Data.DataRowVersion.Current, False, ParameterDirection.Input))
        'clause
        updateCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", Data.DataRowVersion.Original, False, ParameterDirection.Input))
        ' Both values come from the Original version, so the target row is named by the ID and
        ' RowVersion read at load time rather than by any later local value.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", Data.DataRowVersion.Original, False, ParameterDirection.Input))

        da.UpdateCommand = updateCommand

        'DELETE STATMENT

        deleteCommand.CommandText = "sp_deleteCardFormat"
        deleteCommand.CommandType = CommandType.StoredProcedure

        ' Original is required because a deleted DataRow has no Current version, and reading one
        ' throws.
        deleteCommand.Parameters.Add(CreateParameter("@CardFormatID", Enums.DbDataType.UniqueIdentifier, 16, "ID", Data.DataRowVersion.Original, False, ParameterDirection.Input))
        ' These two have no source column, so the adapter never fills them from a row; Delete sets
        ' them before each call.
        deleteCommand.Parameters.Add(CreateParameter("@PrincipalID", Enums.DbDataType.UniqueIdentifier, 16))
        deleteCommand.Parameters.Add(CreateParameter("@WorkStation", Enums.DbDataType.NVarChar, 255))

        da.DeleteCommand = deleteCommand

        Return da

    End Function

#End Region

#Region "Populate Table"

    ''' <summary>
    ''' Refreshes the cache from the server; keepChanges decides whether pending local edits or
    ''' server values win when both exist for a row.
    ''' </summary>
    Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' After an earlier failure has cleared the flag, the cache is left exactly as it is.
        If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

        'Only fill schema if there is no schema present
        If table.Columns.Count = 0 Then
            ' If no schema can be read, the table stays column-less, which GetCardFormats checks
            ' for.
            If Not FillSchema(table) Then
                Exit Sub
            End If
        End If

        'Create a temporary table that holds the contents of the query.
        Dim serverTable As DataTable = table.Clone()

        ' Locking the shared select command serialises concurrent Populate calls on its single
        ' connection; an open failure clears CanConnect and returns before the cache is touched.
        SyncLock theAdapter.SelectCommand
            Try : theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            'Grab the persistent data and throw it in the temporary table.
            Try
                ' Filling a schema-only clone leaves the cache untouched until removals are
                ' decided; Finally closes the connection even when Fill throws, and the exception
                ' then propagates.
                theAdapter.Fill(serverTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        'Remove any rows from our cached data that no longer exist in the server table.
        For Each Row As DataRow In New List(Of DataRow)(From r As DataRow In table Select r).ToArray

            'If the row doesn't exist in the server table it has been deleted since it was
            'last queried so delete it from our cached data.
            If Row.RowState <> DataRowState.Deleted AndAlso ((serverTable.Rows.Find(Row("ID")) Is Nothing) And (Row.RowState <> DataRowState.Added)) Then
                ' The loop walks a snapshot list because rows are removed from the table while
                ' iterating. Deleted rows are tested first with AndAlso because reading ID from
                ' them throws. Added rows are kept since they were never saved. A Modified row
                ' missing on the server is removed too, dropping its edits. Rows.Find relies on
                ' the primary key the clone copied from the cache. Handlers run before the row is
                ' removed.
                RaiseEvent CardFormatRemoved(Row("ID"), New EventArgs())
                SyncLock table
                table.Rows.Remove(Row)
                End SyncLock
            End If

        Next

        'With all of the rows that have been removed from the server table deleted
        'from our cached data it is now safe to merge the new data into the cache
        'without reintroducing server-side deleted entries into the cache.  Also, rows
        'newly added to the server table will be merged into the cache.

        Dim modifiedCacheData As DataTable = table.GetChanges()

        ' GetChanges returns Nothing when no row has pending changes. Otherwise server rows merge
        ' into the change copy, which then merges into the cache. For a locally edited row,
        ' keepChanges True keeps the edit and takes the server values as its original version;
        ' False lets the server values replace the edit.
        If Not modifiedCacheData Is Nothing Then
            'merge servertable changes into accepted table
            modifiedCacheData.Merge(serverTable, keepChanges)

            'Block the cache table to prevent it from firing the Changed event during this 
            'phase, then unblock once done
            SyncLock table
                table.BeginLoadData()
                ' MissingSchemaAction.Ignore drops server columns the cache lacks; EndLoadData
                ' re-enables constraints and throws ConstraintException if the merged rows break
                ' them.
                table.Merge(modifiedCacheData, False, MissingSchemaAction.Ignore)
                table.EndLoadData()
            End SyncLock
        Else
            'Block the cache table to prevent it from firing the Changed event during this 
            'phase, then unblock once done
            SyncLock table
                table.BeginLoadData()
                ' With nothing pending, server values overwrite cached ones and rows new on the
                ' server are appended.
                table.Merge(serverTable, False, MissingSchemaAction.Ignore)
                table.EndLoadData()
            End SyncLock
        End If
    End Sub

#End Region

#Region "Get Card Formats"
    ''' <summary>
    ''' Refreshes first, then converts every non-deleted cached row; when the database is
    ''' unreachable the list is built from whatever is already cached.
    ''' </summary>
    Friend Shared Function GetCardFormats() As ObjectModel.ObservableCollection(Of Valvivio.CardFormat)

        Dim CardFormatsList As New ObjectModel.ObservableCollection(Of Valvivio.CardFormat)

        'Populate the card format table
        Populate()

        'if no rows return the as it was nothing
        If table.Columns.Count = 0 Then Return CardFormatsList

        ' Reads the table through Common.ds by name. The query is deferred and runs in the loop
        ' below, and rows marked Deleted but not yet saved are left out.
        Dim Result = From row As DataRow In Common.ds.Tables(tableName)
                        Where row.RowState <> DataRowState.Deleted
                        Select New Valvivio.CardFormat(row)

        For Each format As Valvivio.CardFormat In Result
            CardFormatsList.Add(format)
        Next

        Return CardFormatsList
    End Function


#End Region

#Region "Add Row"

    ''' <summary>
    ''' Delegates to AddRow under this class's table name.
    ''' </summary>
    Public Overloads Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

#End Region

#Region "Create Row"

    ''' <summary>
    ''' Returns a row already in the cache, so the caller edits it in place and later saves it.
    ''' Exceptions thrown before Add mean the row never reaches the cache.
    ''' </summary>
    Public Overloads Shared Function Create(ByVal formatType As Enums.CardFormatTypes, ByVal defaultWiegandTypeID As Guid) As DataRow

        'Creates a row that is then added to the cache and returned for modification by 
        'the requestor.

        Dim row As DataRow = CreateRow(tableName)

        row.Item("Name") = ""
        row.Item("Type") = CType(formatType, Integer)

        ' Any non-Wiegand type starts from zeroed layout values and counts as user defined.
        If (formatType <> Enums.CardFormatTypes.Wiegand) Then

            row.Item("Length") = 0
            row.Item("CardNumberLocation") = 0
            row.Item("CardNumberLength") = 0
            row.Item("FacilityCodeLocation") = 0
            row.Item("FacilityCodeLength") = 0
            row.Item("IssueCodeLocation") = 0
            row.Item("IssueCodeLength") = 0
            row.Item("NumWiegandEvenBits") = 0
            row.Item("NumWiegandOddBits") = 0
            row.Item("CardFormatFlags") = 0

            row.Item("AccessControlTrackNumber") = 2
            row.Item("FacilityCodeLeadPadding") = 0
            row.Item("CardNumberLeadPadding") = 0
            row.Item("IssueCodeLeadPadding") = 0
            row.Item("FacilityCodeTrailPadding") = 0
            row.Item("CardNumberTrailPadding") = 0
            row.Item("IssueCodeTrailPadding") = 0
            row.Item("Valvivio_Enum") = Enums.CredentialType.BEST
            row.Item("UserDefined") = True

        Else

            ' Wiegand rows must copy their layout from an existing default, so an empty ID, an
            ' unavailable defaults table and an unknown ID each throw.
            If Guid.Equals(defaultWiegandTypeID, Guid.Empty) Then Throw New ArgumentException("You must provide a default card format ID to create a Wiegand type from")

            Dim WiegandFormats As DataTable = DAL.DefaultWiegandCardFormats.GetDetailedDefaultWiegandCardFormats()

            If WiegandFormats Is Nothing Then Throw New Exception("Unable to fetch Wiegnad types")

            ' Find looks up the primary key of the defaults table and returns Nothing on no match.
            Dim format As DataRow = WiegandFormats.Rows.Find(defaultWiegandTypeID)

            If format Is Nothing Then Throw New ArgumentException("You must provide a valid default card format ID for the Wiegand type")

            row.Item("Length") = format.Item("Length")
            row.Item("CardNumberLocation") = format.Item("CardNumberLocation")
            row.Item("CardNumberLength") = format.Item("CardNumberLength")
            row.Item("FacilityCodeLocation") = format.Item("FacilityCodeLocation")
            row.Item("FacilityCodeLength") = format.Item("FacilityCodeLength")
            row.Item("IssueCodeLocation") = format.Item("IssueCodeLocation")
            row.Item("IssueCodeLength") = format.Item("IssueCodeLength")
            row.Item("NumWiegandEvenBits") = format.Item("NumWiegandEvenBits")
            row.Item("NumWiegandOddBits") = format.Item("NumWiegandOddBits")
            row.Item("CardFormatFlags") = format.Item("CardFormatFlags")

            ' The track number is fixed here instead of copied, and UserDefined False marks the
            ' row as derived from a default.
            row.Item("AccessControlTrackNumber") = 0
            row.Item("FacilityCodeLeadPadding") = format.Item("FacilityCodeLeadPadding")
            row.Item("CardNumberLeadPadding") = format.Item("CardNumberLeadPadding")
            row.Item("IssueCodeLeadPadding") = format.Item("IssueCodeLeadPadding")
            row.Item("FacilityCodeTrailPadding") = format.Item("FacilityCodeTrailPadding")
            row.Item("CardNumberTrailPadding") = format.Item("CardNumberTrailPadding")
            row.Item("IssueCodeTrailPadding") = format.Item("IssueCodeTrailPadding")
            row.Item("Valvivio_Enum") = format.Item("Valvivio_Enum")
            row.Item("UserDefined") = False

        End If

        ' Set for both branches, whatever the type.
        row.Item("FacilityCode") = 0
        row.Item("SecurityLevel") = 0

        ' Stored as UTC through Utils rather than local time.
        row.Item("LastUpdate") = Utils.ConvertDateToUTCDate(Now)
        ' This throws if the current principal is not a ValvivioPrincipal.
        row.Item("LastUpdateBy") = CType(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID

        ' Once cached as an added row, Populate's removal pass skips it, so it survives refreshes
        ' until saved.
        Add(row)

        Return row

    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' The values are written onto the command shared by all deletes through theAdapter, so they
    ''' must be set before DeleteRow runs. The CType throws if the current principal is not a
    ''' ValvivioPrincipal.
    ''' </summary>
    Public Overloads Shared Sub Delete(ByVal row As DataRow)
        ' Both values go onto the one delete command every delete shares, so each call overwrites
        ' the previous call's values.
        theAdapter.DeleteCommand.Parameters("@PrincipalID").Value = CType(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
        theAdapter.DeleteCommand.Parameters("@WorkStation").Value = System.Environment.MachineName

        DeleteRow(row)
    End Sub


#End Region

#Region "Find"

    ''' <summary>
    ''' Looks only in the cache by primary key without refreshing, and returns Nothing when the ID
    ''' is not cached.
    ''' </summary>
    Public Overloads Shared Function Find(ByVal id As Guid) As DataRow

        Return Common.ds.Tables(tableName).Rows.Find(id)

    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' Hands Common.Save this class's adapter, so the stored procedure commands built above are the
    ''' ones it works with, under the caller's transaction.
    ''' </summary>
    Public Overloads Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Overloads Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub
#End Region

#Region "GetMaxRowVersion"
    ''' <summary>
    ''' Delegates to Common by table name.
    ''' </summary>
    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function
#End Region

#Region "Accept Changes"
    Public Overloads Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Overloads Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub
#End Region

#Region "Assigned ?"
    ''' <summary>
    ''' Answers from the database directly, not the cache. False is returned both when nothing
    ''' references the format and when no connection can be made, so the two cases look the same to
    ''' the caller.
    ''' </summary>
    Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean
        If Not DbExtensions.DatabaseState.CanConnect Then Return False

        Dim exists As Boolean

        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand()

                ' TOP 1 with HasRows is enough; only whether a door group row exists matters.
                comm.CommandText = "SELECT TOP 1 * FROM BestDoorGroupCardFormats WHERE CardFormat_ID = @ID"

                comm.Connection = conn
                comm.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, ID))

                Try
                    conn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    ' A failed open also clears CanConnect, so later calls return False without
                    ' trying again.
                    Return False
                End Try

                Using reader As DbDataReader = comm.ExecuteReader()

                    If reader.HasRows Then
                        exists = True
                    Else
                        exists = False
                    End If

                End Using
            End Using
        End Using

        ' The credential check runs only when no door group reference was found.
        If exists = False Then

            Using conn As DbConnection = GetNewConnection()
                Using comm As DbCommand = GetNewCommand()

                    ' Deleted = 0 ignores credentials flagged deleted, so they do not keep a
                    ' format assigned.
                    comm.CommandText = "SELECT TOP 1 * FROM [Credential] WHERE CardFormat_ID = @ID And Deleted = 0"

                    comm.Connection = conn
                    comm.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, ID))

                    Try
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try

                    ' Errors from ExecuteReader are not caught here and reach the caller.
                    Using reader As DbDataReader = comm.ExecuteReader()

                        If reader.HasRows Then
                            exists = True
                        Else
                            exists = False
                        End If

                    End Using
                End Using
            End Using
        End If

        Return exists

    End Function
#End Region

End Class
End Namespace
