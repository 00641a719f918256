Imports System.Data.Common
Imports System.Text
Imports System.Threading
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Shared, process-wide cache of principal-to-site assignments. Rows are keyed by
''' (ValvivioPrincipal_ID, Site_ID), in that order, and every Rows.Find call here builds its key
''' array in that order.
''' </summary>
Friend Class JoinValvivioPrincipalSites

#Region " Public Data "
    Protected Shared tableName As String = "ValvivioPrincipalSites"
#End Region

    ' The client side datatable.
    Private Shared table As DataTable

#Region " Events "
    Friend Shared Event SiteAddedToUser(ByVal joinRow As DataRow, ByVal siteRow As DataRow)
    Friend Shared Event SiteRemovedFromUser(ByVal row As DataRow)
#End Region

#Region " Data Adapter "
    ''' <summary>
    ''' One adapter serves all callers. Populate locks its SelectCommand while it sets the parameter
    ''' and fills. Save writes the stamp parameters on the shared insert and update commands.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = Common.GetNewDataAdapter()

        'A dataadapter contains 1 of each of the following 4 Commands:
        Dim selectCommand As DbCommand = Common.GetNewCommand()
        Dim insertCommand As DbCommand = Common.GetNewCommand()
        Dim updateCommand As DbCommand = Common.GetNewCommand()
        Dim deleteCommand As DbCommand = Common.GetNewCommand()

        '
        '  Create the selectCommand
        '
        selectCommand.CommandText = "SELECT * FROM ValvivioPrincipalSites WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID"
        selectCommand.Connection = Common.GetNewConnection()

        selectCommand.Parameters.Add(Common.CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, _
                                                      "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        da.SelectCommand = selectCommand


        '
        '  Create the updateCommand
        '
        updateCommand.CommandText = "UPDATE ValvivioPrincipalSites Set " & _
                                    "ValvivioPrincipal_ID = @ValvivioPrincipal_ID, " & _
                                    "Site_ID = @Site_ID  " & _
                                    "WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID AND Site_ID = @Site_ID; " & _
                                    " Update ValvivioPrincipal Set LastUpdate = @LastUpdate, " & _
                                    "LastUpdateBy = @LastUpdateBy " & _
                                    "Where ID = @ValvivioPrincipal_ID; "

        updateCommand.Parameters.Add(Common.CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, _
                                      "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, _
                                      "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        ' LastUpdate and LastUpdateBy have no source column, so the adapter never fills them from
        ' a row. Save must set them before every update.
        updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8))
        updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16))


        da.UpdateCommand = updateCommand


        '
        '  Create the insertCommand
        '
        insertCommand.CommandText = "INSERT INTO ValvivioPrincipalSites (ValvivioPrincipal_ID, Site_ID) VALUES (@ValvivioPrincipal_ID, @Site_ID); " & _
                                    "Update ValvivioPrincipal Set LastUpdate = @LastUpdate, " & _
                                    "LastUpdateBy = @LastUpdateBy " & _
                                    "Where ID = @ValvivioPrincipal_ID; "

        insertCommand.Parameters.Add(Common.CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, _
                                      "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, _
                                      "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        ' Each insert also stamps the owning principal row, so an assignment change counts as a
        ' change to that principal.
        insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8))
        insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16))

        da.InsertCommand = insertCommand

        '
        '  and create the deleteCommand
        '
        deleteCommand.CommandText = "DELETE FROM ValvivioPrincipalSites " & _
                                    "WHERE ValvivioPrincipal_ID = @Original_ValvivioPrincipal_ID " & _
                                    "AND Site_ID = @Original_Site_ID; "

        ' Deleted rows have only an Original version, and reading Current on them throws. That is
        ' why delete binds to DataRowVersion.Original.
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, _
                                      "ValvivioPrincipal_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, _
                                      "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        da.DeleteCommand = deleteCommand

        Return da
    End Function
#End Region

#Region " Tables "
    ''' <summary>
    ''' Runs once, before first use of the class. If the schema could not be read, the table has no
    ''' columns; the Populate methods retry FillSchema until it succeeds.
    ''' </summary>
    Shared Sub New()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub
#End Region

#Region " Populate "
    ''' <summary>
    ''' Loads one principal's assignments from the database, drops local rows the database no longer
    ''' has, merges, and raises the add and remove events. Does nothing while CanConnect is False. A
    ''' failed open sets it False, so later calls skip the database.
    ''' </summary>
    Public Shared Sub Populate(ByVal principalID As Guid, ByVal preserveChanges As Boolean)
        If DbExtensions.DatabaseState.CanConnect Then
            'check to see if the schema has been already initialized for all tables.
            '  and initialize tables if it hasn't.
            If table.Columns.Count <> 0 OrElse Common.FillSchema(table) Then

                ' Sites must be cached first. The added-row lookups below skip any assignment
                ' whose Site row is missing, so without this no SiteAddedToUser event fires for
                ' it.
                Site.Populate(principalID, True)
                ' Clone copies the primary key, which dt.Rows.Find below requires.
                Dim dt As DataTable = table.Clone

                'Get the values from the database.
                SyncLock theAdapter.SelectCommand
                    ' Set inside the lock so another caller cannot change the principal between
                    ' here and Fill.
                    theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principalID

                    Try
                        'Open the database connection and fill the datatable.
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                    Try
                        theAdapter.Fill(dt)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                'Delete all the users that have been deleted elsewhere.
                For Each row As DataRow In table.Select(String.Format("ValvivioPrincipal_ID = '{0}'", principalID))
                    If row.RowState <> DataRowState.Added AndAlso dt.Rows.Find(New Object() {row("ValvivioPrincipal_ID"), row("Site_ID")}) Is Nothing Then
                        ' The event is raised before removal so handlers can still read the row's
                        ' values.
                        RaiseEvent SiteRemovedFromUser(row)

                        'Remove the rows only if they're attached.
                        SyncLock Common.ds.Tables(tableName)
                        If row.RowState <> DataRowState.Detached Then
                            ' A SiteRemovedFromUser handler may already have removed the row.
                            table.Rows.Remove(row)
                        End If
                        End SyncLock
                    End If
                Next row

                'Since the client side datatable might have changed while the data was being read on the database,
                'We create a list of key assignments to pick up the row changes that have not been processed in the first for each..
                'Once they've been processed, the events are raised once the table has been merged.
                Dim usersList As New List(Of Guid)
                ' Keys must be collected before the merge. Afterwards every fetched row is in the
                ' table, and the new ones can no longer be told apart.
                For Each row As DataRow In dt.Rows
                    If table.Rows.Find(New Object() {row("ValvivioPrincipal_ID"), row("Site_ID")}) Is Nothing Then
                        Dim siteRow As DataRow = Common.ds.Tables("Site").Rows.Find(row("Site_ID"))
                        ' Stores the site ID, not the principal ID; the lookup below pairs it with
                        ' principalID.
                        If siteRow IsNot Nothing Then usersList.Add(siteRow("ID"))
                    End If
                Next row

                'Merge the new rows with the existing rows.
                'If the GUI was populated before this method was executed,
                'then the newly added rows will show up automatically since the column view used to populate the GUI
                'will have picked up new rows automatically.
                'However, if one is using an independent collection and adds/removes items based on events raised
                'then the collection should update itself by handling the  SiteAddedToUser and SiteRemovedFromUser events.
                SyncLock Common.ds.Tables(tableName)
                    ' With preserveChanges True, local pending edits win over the fetched values;
                    ' with False, database values overwrite them.
                    table.Merge(dt, preserveChanges)
                End SyncLock

                'Raise the events for the newly added rows.
                For Each row As Guid In usersList
                    Dim joinRow As DataRow = table.Rows.Find(New Object() {principalID, row})
                    If joinRow IsNot Nothing Then
                        Dim siteRow As DataRow = Common.ds.Tables("Site").Rows.Find(joinRow("Site_ID"))
                        If siteRow IsNot Nothing Then RaiseEvent SiteAddedToUser(joinRow, siteRow)
                    End If
                Next row
            End If
        End If
    End Sub
#End Region

#Region " PopulateSiteUsers "
    ''' <summary>
    ''' Same flow as Populate, but keyed by site. It uses its own adapter and connection, disposed
    ''' by Using, so it does not lock theAdapter.
    ''' </summary>
    Public Shared Sub PopulateSiteUsers(ByVal siteID As Guid, ByVal preserveChanges As Boolean)
        If DbExtensions.DatabaseState.CanConnect Then
            'check to see if the schema has been already initialized for all tables.
            '  and initialize tables if it hasn't.
            If table.Columns.Count <> 0 OrElse Common.FillSchema(table) Then
                'Clone the main table's structure.
                Dim dt As DataTable = Common.ds.Tables(tableName).Clone()

                'Get the values from the database.
                Using da As DbDataAdapter = Common.GetNewDataAdapter()
                    Using conn As DbConnection = Common.GetNewConnection()
                        da.SelectCommand = Common.GetNewCommand()
                        da.SelectCommand.Connection = conn
                        da.SelectCommand.CommandText = "SELECT * FROM ValvivioPrincipalSites WHERE Site_ID = @Site_ID"
                        da.SelectCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, _
                                                      "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

                        da.SelectCommand.Parameters("@Site_ID").Value = siteID
                        Try
                            'Open the database connection and fill the datatable.
                            da.SelectCommand.Connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DbExtensions.DatabaseState.CanConnect = False
                            Exit Sub
                        End Try

                        da.Fill(dt)
                        da.SelectCommand.Connection.Close()
                    End Using
                End Using

                'Delete all the users that have been deleted elsewhere.
                'Fortunately rowfilters can also tell you if a row has been deleted.
                Dim list As New List(Of DataRow)(table.Select(String.Format("Site_ID = '{0}' ", siteID), Nothing, DataViewRowState.OriginalRows))
                ' Deleted rows are added so that a local delete is also reconciled against the
                ' database result.
                list.AddRange(table.Select(String.Format("Site_ID = '{0}' ", siteID), Nothing, DataViewRowState.Deleted))
                For Each row As DataRow In list
                    ' Deleted rows have no Current version, and Modified rows may have a changed
                    ' key, so both are compared by their original key.
                    Dim rowVersion As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, _
                                                           DataRowVersion.Original, DataRowVersion.Default)

                    'Remove only rows that have not been detached.
                    If row.RowState <> DataRowState.Detached AndAlso
                        dt.Rows.Find(New Object() {row("ValvivioPrincipal_ID", rowVersion), row("Site_ID", rowVersion)}) Is Nothing Then
                        RaiseEvent SiteRemovedFromUser(row)

                        ' Unchanged rows can be removed directly. Others first drop pending edits:
                        ' an Added row becomes Detached on RejectChanges, while Modified and
                        ' Deleted rows revert to Unchanged and are then removed.
                        SyncLock Common.ds.Tables(tableName)
                        If row.RowState = DataRowState.Unchanged Then
                            table.Rows.Remove(row)
                        Else
                            row.RejectChanges()
                            If row.RowState = DataRowState.Unchanged Then table.Rows.Remove(row)
                        End If
                        End SyncLock
                    End If
                Next row

                'Since the client side datatable might have changed while the data was being read on the database,
                'We create a list of key assignments to pick up the row changes that have not been processed in the first for each..
                'Once they've been processed, the events are raised once the table has been merged.
                Dim usersList As New List(Of Guid)
                For Each row As DataRow In dt.Rows
                    If table.Rows.Find(New Object() {row("ValvivioPrincipal_ID"), row("Site_ID")}) Is Nothing Then

                        'Raise event only if the site row is available (perhaps it was deleted after the query)
                        If Common.ds.Tables("Site").Rows.Find(row("Site_ID")) IsNot Nothing Then
                            ' Unlike Populate, this list holds principal IDs, paired with siteID
                            ' when the rows are looked up after the merge.
                            usersList.Add(row("ValvivioPrincipal_ID"))
                        End If

                    End If
                Next row

                'Merge the new rows with the existing rows.
                'If the GUI was populated before this method was executed,
                'then the newly added rows will show up automatically since the column view used to populate the GUI
                'will have picked up new rows automatically.
                'However, if one is using an independent collection and adds/removes items based on events raised
                'then the collection should update itself by handling the  SiteAddedToUser and SiteRemovedFromUser events.
                SyncLock Common.ds.Tables(tableName)
                    Common.ds.Tables(tableName).Merge(dt, preserveChanges)
                End SyncLock

                'Raise the events for the newly added rows.
                For Each row As Guid In usersList
                    Dim joinRow As DataRow = table.Rows.Find(New Object() {row, siteID})
                    If joinRow IsNot Nothing Then
                        ' Despite its name, userRow is the Site row, so both event sources pass
                        ' (join row, site row).
                        Dim userRow As DataRow = Common.ds.Tables("Site").Rows.Find(joinRow("Site_ID"))
                        If userRow IsNot Nothing Then RaiseEvent SiteAddedToUser(joinRow, userRow)
                    End If
                Next row
            End If
        End If
    End Sub
#End Region

#Region " Accessors "
    ''' <summary>
    ''' Reloads without preserving local changes, so unsaved edits for this principal may be
    ''' overwritten. The query is deferred and reads the tables when enumerated. An item is Nothing
    ''' when the site is not in ApplicationSettings.Sites.
    ''' </summary>
    Public Shared Function GetSites(ByVal principalID As Guid) As IEnumerable(Of Global.Valvivio.Site)
        Dim sites As HelperClasses.MTObservableCollection(Of Global.Valvivio.Site) = Global.Valvivio.ApplicationSettings.Sites
        Populate(principalID, False)

        'Check if the one of the tables required to be in memory is not in memory.
        If sites Is Nothing OrElse Common.ds.Tables("Site").Columns.Count = 0 OrElse table.Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.Site)()

        ' Deleted rows are excluded because reading their fields throws.
        Dim selected As New List(Of DataRow)(From r As DataRow In table.Rows _
                                             Where Not r.RowState = DataRowState.Deleted)

        Return From otherTableRow In Common.ds.Tables("Site") _
               Join joinTableRow In selected On otherTableRow("ID") Equals joinTableRow("Site_ID") _
               Where Equals(joinTableRow("ValvivioPrincipal_ID"), principalID) _
               Select sites.FirstOrDefault(Function(x) Equals(x.ID, joinTableRow("Site_ID")))

    End Function

#End Region

#Region " Create "
    ''' <summary>
    ''' Creates a ValvivioPrincipalSites record in the client side datatable and returns the new row.
    ''' </summary>
    ''' <returns>DataRow</returns>
    Public Shared Function Create(principalID As Guid, siteID As Guid) As DataRow

        ' The row is Added only locally; nothing reaches the database until Save. Adding a key
        ' that already exists throws on the primary key.
        Dim row As DataRow = table.NewRow()
        row("ValvivioPrincipal_ID") = principalID
        row("Site_ID") = siteID
        table.Rows.Add(row)

        Return row
    End Function
#End Region

#Region " Save, AcceptChanges & RejectChanges "
    ''' <summary>
    ''' Attaches a detached row, then saves it. When the current principal is not a
    ''' ValvivioPrincipal, nothing is written and the row stays pending.
    ''' </summary>
    Public Shared Overloads Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        If row.RowState = DataRowState.Detached Then
            Common.AddRow(row, tableName, False)
        End If

        Dim cup As Global.Valvivio.ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
        If cup IsNot Nothing Then
            SyncLock theAdapter
            With theAdapter.UpdateCommand
                .Parameters("@LastUpdate").Value = Utils.ConvertDateToUTCDate(Now)
                .Parameters("@LastUpdateBy").Value = cup.ID
            End With

            ' Both commands get stamps because the adapter picks insert or update per row state.
            With theAdapter.InsertCommand
                .Parameters("@LastUpdate").Value = Utils.ConvertDateToUTCDate(Now)
                .Parameters("@LastUpdateBy").Value = cup.ID
            End With

            Common.Save(row, theAdapter, transaction)
            End SyncLock
        End If
    End Sub

    Public Shared Overloads Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        For Each row As DataRow In rows
            ' Only rows that were never attached, with no Original version, are added here.
            If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then
                Common.ds.Tables(tableName).Rows.Add(row)
            End If
        Next row

        Dim cup As Global.Valvivio.ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
        If cup IsNot Nothing Then
            SyncLock theAdapter
            With theAdapter.UpdateCommand
                .Parameters("@LastUpdate").Value = Utils.ConvertDateToUTCDate(Now)
                .Parameters("@LastUpdateBy").Value = cup.ID
            End With

            With theAdapter.InsertCommand
                .Parameters("@LastUpdate").Value = Utils.ConvertDateToUTCDate(Now)
                .Parameters("@LastUpdateBy").Value = cup.ID
            End With

            Common.Save(rows, theAdapter, transaction)
            End SyncLock
        End If
    End Sub

    Public Shared Overloads Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Overloads Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' An Added row becomes Detached here; Modified and Deleted rows revert to Unchanged.
    ''' </summary>
    Public Shared Overloads Sub RejectChanges(ByVal row As DataRow)
        row.RejectChanges()
    End Sub

    Public Shared Overloads Sub RejectChanges(ByVal rows() As DataRow)
        For Each row As DataRow In rows
            row.RejectChanges()
        Next row
    End Sub
#End Region

#Region " Find "
    Public Shared Function Find(ByVal principalID As Guid, ByVal siteID As Guid) As DataRow
        Return Common.ds.Tables(tableName).Rows.Find(New Object() {principalID, siteID})
    End Function

#End Region

#Region " GetUserIDsInSite, GetUsersInSite & UpdatePrincipalLastUpdateInfo "
    ''' <summary>
    ''' Reads straight from the database, not the cache. Returns Nothing both when the open fails
    ''' and when the site has no rows, never an empty list.
    ''' </summary>
    Public Shared Function GetUserIDsInSite(ByVal siteID As Guid) As List(Of Guid)
        Dim userIDs As List(Of Guid) = Nothing
        Dim selectString As String = "SELECT ValvivioPrincipal_ID FROM ValvivioPrincipalSites WHERE Site_ID = @SiteID"

        Using conn As DbConnection = Common.GetNewConnection
            Using comm As DbCommand = Common.GetNewCommand(selectString, conn)
                Try
                    conn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                comm.Parameters.Add(Common.CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, 16, siteID))

                Using reader As DbDataReader = comm.ExecuteReader()
                    If reader.HasRows Then
                        userIDs = New List(Of Guid)
                        Do While reader.Read()
                            userIDs.Add(CType(reader("ValvivioPrincipal_ID"), Guid))
                        Loop
                    End If
                End Using
            End Using
        End Using

        Return userIDs
    End Function

    ''' <summary>
    ''' Only principals present in the current principal's Principals list are returned. Each
    ''' appears once, even if its ID repeats. Returns Nothing when there is no ValvivioPrincipal,
    ''' the open failed, or the site has no rows.
    ''' </summary>
    Public Shared Function GetUsersInSite(siteID As Guid) As List(Of Global.Valvivio.ValvivioPrincipal)
        Dim cup As Global.Valvivio.ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
        Dim principals As List(Of Global.Valvivio.ValvivioPrincipal) = Nothing

        If cup IsNot Nothing Then
            Dim usersIDs = GetUserIDsInSite(siteID)

            If usersIDs IsNot Nothing Then
                principals = New List(Of Global.Valvivio.ValvivioPrincipal)

                For Each userID As Guid In usersIDs
                    Dim principal = cup.Principals.FirstOrDefault(Function(p) Equals(p.ID, userID))

                    If principal IsNot Nothing AndAlso Not principals.Contains(principal) Then
                        principals.Add(principal)
                    End If
                Next userID
            End If
        End If

        Return principals
    End Function

    ''' <summary>
    ''' Stamps many principals in one statement, inside the caller's transaction. transaction must
    ''' not be Nothing, since its Connection is used. Does nothing for a Nothing or empty list, or
    ''' when there is no current ValvivioPrincipal.
    ''' </summary>
    Public Shared Sub UpdatePrincipalLastUpdateInfo(userIDs As List(Of Guid), transaction As DbTransaction)
        Dim cup As Global.Valvivio.ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)

        If cup IsNot Nothing AndAlso userIDs IsNot Nothing AndAlso userIDs.Count > 0 Then
            'Let's create the Sql IN operator keys string.
            Dim utcDate As Date = Utils.ConvertDateToUTCDate(Now)
            Dim keysBuilder As StringBuilder = New StringBuilder

            ' Quoted GUIDs with commas only between them; three IDs give 'g1','g2','g3'.
            For i As Integer = 0 To userIDs.Count - 1
                keysBuilder.Append("'")
                keysBuilder.Append(userIDs(i).ToString)
                keysBuilder.Append("'")

                ' No comma after the last key, or the IN list would not parse.
                If i < userIDs.Count - 1 Then keysBuilder.Append(",")
            Next

            Dim commandString As String = String.Format("Update ValvivioPrincipal Set LastUpdate = @LastUpdate, " & _
                                                        "LastUpdateBy = @LastUpdateBy Where ID in({0})", keysBuilder.ToString)

            Using comm As DbCommand = Common.GetNewCommand(commandString, transaction.Connection)
                comm.Transaction = transaction
                comm.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, cup.ID))
                comm.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, utcDate))
                comm.ExecuteNonQuery()
            End Using
        End If
    End Sub
#End Region

End Class
End Namespace
