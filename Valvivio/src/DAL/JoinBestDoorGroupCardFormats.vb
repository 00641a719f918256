Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Links between BEST door groups and card formats (BestDoorGroupCardFormats), cached in the
''' shared dataset; writes are built from the table schema on the first save.
''' </summary>
Friend Class JoinBestDoorGroupCardFormats

    Private Shared tableName As String = "BestDoorGroupCardFormats"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>Raised with the two IDs of a link the server no longer returns.</summary>
    Public Shared Event BestDoorGroupCardFormatRemoved(ByVal bestDoorGroupID As Guid, ByVal cardFormatID As Guid)
    ''' <summary>Raised with the two IDs of a link that arrived from the server or was saved here.</summary>
    Public Shared Event BestDoorGroupCardFormatAdded(ByVal bestDoorGroupID As Guid, ByVal cardFormatID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf Row_Changed
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [BestDoorGroupCardFormats] WHERE (@BestDoorGroup_ID IS NULL OR BestDoorGroup_ID = @BestDoorGroup_ID) AND (@CardFormat_ID IS NULL OR CardFormat_ID = @CardFormat_ID)"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@BestDoorGroup_ID", DbDataType.UniqueIdentifier, 16, "BestDoorGroup_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@CardFormat_ID", DbDataType.UniqueIdentifier, 16, "CardFormat_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent BestDoorGroupCardFormatAdded(CType(e.Row("BestDoorGroup_ID"), Guid), CType(e.Row("CardFormat_ID"), Guid))
    End Sub

    ''' <summary>
    ''' Reads the links of one BestDoorGroup_ID or one CardFormat_ID (Nothing leaves a side open) and merges them into the
    ''' shared table; links the server no longer has are dropped and reported. keepChanges keeps local edits.
    ''' </summary>
    Public Shared Sub Populate(ByVal bestDoorGroupID As Guid?, ByVal cardFormatID As Guid?, Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@BestDoorGroup_ID").Value = If(bestDoorGroupID.HasValue AndAlso bestDoorGroupID.Value <> Guid.Empty, CObj(bestDoorGroupID.Value), DBNull.Value)
            theAdapter.SelectCommand.Parameters("@CardFormat_ID").Value = If(cardFormatID.HasValue AndAlso cardFormatID.Value <> Guid.Empty, CObj(cardFormatID.Value), DBNull.Value)
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        SyncLock table
            For Each row As DataRow In (From r As DataRow In table.Rows
                                        Where r.RowState = DataRowState.Unchanged AndAlso
                                              (Not bestDoorGroupID.HasValue OrElse bestDoorGroupID.Value = Guid.Empty OrElse Equals(r("BestDoorGroup_ID"), bestDoorGroupID.Value)) AndAlso
                                              (Not cardFormatID.HasValue OrElse cardFormatID.Value = Guid.Empty OrElse Equals(r("CardFormat_ID"), cardFormatID.Value))).ToArray
                If Not fetched.AsEnumerable.Any(Function(f) Equals(f("BestDoorGroup_ID"), row("BestDoorGroup_ID")) AndAlso Equals(f("CardFormat_ID"), row("CardFormat_ID"))) Then
                    RaiseEvent BestDoorGroupCardFormatRemoved(CType(row("BestDoorGroup_ID"), Guid), CType(row("CardFormat_ID"), Guid))
                    table.Rows.Remove(row)
                End If
            Next
            table.Merge(fetched, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    Public Shared Sub Populate(ByVal bestDoorGroupID As Guid, ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        Populate(bestDoorGroupID, Nothing, keepChanges)
    End Sub

    ''' <summary>The card formats linked to the door group.</summary>
    Public Shared Function GetBestDoorGroupCardFormats(ByVal bestDoorGroup As Global.Valvivio.BestDoorGroup) As IEnumerable(Of Global.Valvivio.CardFormat)
        Populate(bestDoorGroup.ID, Nothing, False)
        Dim formatIDs As New HashSet(Of Object)(From row As DataRow In table.Rows Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("BestDoorGroup_ID"), bestDoorGroup.ID) Select row("CardFormat_ID"))
        Return (From format In Global.Valvivio.ApplicationSettings.CardFormats Where formatIDs.Contains(format.ID)).ToList
    End Function

    Public Shared Function Create(ByVal bestDoorGroupID As Guid, ByVal cardFormatID As Guid) As DataRow
        Return CreateRow(tableName, "BestDoorGroup_ID", bestDoorGroupID, "CardFormat_ID", cardFormatID)
    End Function

    Public Shared Function Find(ByVal bestDoorGroupID As Guid, ByVal cardFormatID As Guid) As DataRow
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("BestDoorGroup_ID"), bestDoorGroupID) AndAlso Equals(row("CardFormat_ID"), cardFormatID)).FirstOrDefault
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        SyncLock theAdapter
            BuildWriteCommands(theAdapter, transaction)
            Common.Save(rows, theAdapter, transaction)
        End SyncLock
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>Tells the other lists about links saved here.</summary>
    Public Shared Sub RaiseEventsForRowsAdded(ByVal rows As DataRow())
        For Each row As DataRow In rows
            If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then RaiseEvent BestDoorGroupCardFormatAdded(CType(row("BestDoorGroup_ID"), Guid), CType(row("CardFormat_ID"), Guid))
        Next
    End Sub

    ''' <summary>
    ''' The credentials of the site, in the given card formats, that have access to a door of the
    ''' door group through their groups; one row per credential. The caller reads a non-empty
    ''' result as a limit being passed.
    ''' </summary>
    Public Shared Function NumCredentialsAccessToDoorGroupsDT(ByVal site As Global.Valvivio.Site, ByVal bestDoorGroup As Global.Valvivio.BestDoorGroup, ByVal cardFormats As List(Of Global.Valvivio.CardFormat)) As DataTable
        Dim result As New DataTable
        If Not DatabaseState.CanConnect OrElse cardFormats Is Nothing OrElse cardFormats.Count = 0 Then Return result
        Using conn As DbConnection = GetNewConnection()
            Using adapter As DbDataAdapter = GetNewDataAdapter("", conn)
                Dim names As New List(Of String)
                For i As Integer = 0 To cardFormats.Count - 1
                    names.Add("@CardFormat" & i)
                    adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@CardFormat" & i, DbDataType.UniqueIdentifier, cardFormats(i).ID))
                Next
                adapter.SelectCommand.CommandText = "SELECT DISTINCT Credential.ID FROM Credential " &
                    "INNER JOIN CredentialSiteGroups ON CredentialSiteGroups.Credential_ID = Credential.ID AND CredentialSiteGroups.Site_ID = @Site_ID " &
                    "INNER JOIN BestGroupAccessLevel ON BestGroupAccessLevel.Group_ID = CredentialSiteGroups.Group_ID AND BestGroupAccessLevel.Site_ID = @Site_ID " &
                    "INNER JOIN BestDoor ON BestDoor.ID = BestGroupAccessLevel.BestDoor_ID AND BestDoor.BestDoorGroup_ID = @BestDoorGroup_ID " &
                    "WHERE Credential.Deleted = 0 AND Credential.CardFormat_ID IN (" & String.Join(", ", names) & ")"
                adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, site.ID))
                adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@BestDoorGroup_ID", DbDataType.UniqueIdentifier, bestDoorGroup.ID))
                If Not OpenConnection(conn) Then Return result
                adapter.Fill(result)
            End Using
        End Using
        Return result
    End Function

End Class
End Namespace
