Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Links between sites and the site optional fields (SiteOptionalFields), cached in the shared
''' dataset; writes are built from the table schema on the first save.
''' </summary>
Friend Class JoinSiteOptionalFields

    Private Shared tableName As String = "SiteOptionalFields"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>Raised with the two IDs of a link the server no longer returns.</summary>
    Public Shared Event OptionalFieldSiteRemoved(ByVal siteID As Guid, ByVal optionalFieldID As Guid)
    ''' <summary>Raised with the two IDs of a link that arrived from the server or was saved here.</summary>
    Public Shared Event OptionalFieldSiteAdded(ByVal siteID As Guid, ByVal optionalFieldID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf Row_Changed
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [SiteOptionalFields] WHERE (@Site_ID IS NULL OR Site_ID = @Site_ID) AND (@OptionalField_ID IS NULL OR OptionalField_ID = @OptionalField_ID)"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent OptionalFieldSiteAdded(CType(e.Row("Site_ID"), Guid), CType(e.Row("OptionalField_ID"), Guid))
    End Sub

    ''' <summary>
    ''' Reads the links of one Site_ID or one OptionalField_ID (Nothing leaves a side open) and merges them into the
    ''' shared table; links the server no longer has are dropped and reported. keepChanges keeps local edits.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid?, ByVal optionalFieldID As Guid?, Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = If(siteID.HasValue AndAlso siteID.Value <> Guid.Empty, CObj(siteID.Value), DBNull.Value)
            theAdapter.SelectCommand.Parameters("@OptionalField_ID").Value = If(optionalFieldID.HasValue AndAlso optionalFieldID.Value <> Guid.Empty, CObj(optionalFieldID.Value), DBNull.Value)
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
                                              (Not siteID.HasValue OrElse siteID.Value = Guid.Empty OrElse Equals(r("Site_ID"), siteID.Value)) AndAlso
                                              (Not optionalFieldID.HasValue OrElse optionalFieldID.Value = Guid.Empty OrElse Equals(r("OptionalField_ID"), optionalFieldID.Value))).ToArray
                If Not fetched.AsEnumerable.Any(Function(f) Equals(f("Site_ID"), row("Site_ID")) AndAlso Equals(f("OptionalField_ID"), row("OptionalField_ID"))) Then
                    RaiseEvent OptionalFieldSiteRemoved(CType(row("Site_ID"), Guid), CType(row("OptionalField_ID"), Guid))
                    table.Rows.Remove(row)
                End If
            Next
            table.Merge(fetched, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    Public Shared Sub Populate(ByVal siteID As Guid, ByVal keepChanges As Boolean, ByVal modifiedIDs As List(Of Guid))
        Populate(siteID, Nothing, keepChanges)
    End Sub

    ''' <summary>The site optional fields linked to the site.</summary>
    Public Shared Function GetSiteOptionalFields(ByVal site As Global.Valvivio.Site) As IEnumerable(Of Global.Valvivio.OptionalField)
        Populate(site.ID, Nothing, False)
        Dim fieldIDs As New HashSet(Of Object)(From row As DataRow In table.Rows Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), site.ID) Select row("OptionalField_ID"))
        Return (From field In Global.Valvivio.ApplicationSettings.SiteOptionalFields Where fieldIDs.Contains(field.ID)).ToList
    End Function

    Public Shared Function Create(ByVal siteID As Guid, ByVal optionalFieldID As Guid) As DataRow
        Return CreateRow(tableName, "Site_ID", siteID, "OptionalField_ID", optionalFieldID)
    End Function

    Public Shared Function Find(ByVal siteID As Guid, ByVal optionalFieldID As Guid) As DataRow
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), siteID) AndAlso Equals(row("OptionalField_ID"), optionalFieldID)).FirstOrDefault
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
            If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then RaiseEvent OptionalFieldSiteAdded(CType(row("Site_ID"), Guid), CType(row("OptionalField_ID"), Guid))
        Next
    End Sub

End Class
End Namespace
