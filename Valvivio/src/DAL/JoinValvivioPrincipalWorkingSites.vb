' Reads and writes the ValvivioPrincipalWorkingSites join table, which links a principal to sites
' within one session. Whole-set operations run their own SQL over their own connections.
' SetWorkingSites replaces a session's sites in one transaction. InitializeWorkingSitesTable
' either calls SetWorkingSites or copies the principal's enrolled sites from
' ValvivioPrincipalSites. CleanOrphanedWorkingSites drops rows for principals with no
' AvailableLicenses entry. Single-row work uses DataRows from ds.Tables(tableName), which Save
' pushes through the shared theAdapter; errors in the direct SQL are logged through
' ErrorManagement rather than thrown.
Namespace DAL
<Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Naming", "CA1726")> _
Friend Class JoinValvivioPrincipalWorkingSites

    ''' <summary>
    ''' Names both the DataTable looked up in ds and the table whose schema the shared constructor
    ''' loads.
    ''' </summary>
    Protected Shared tableName As String = "ValvivioPrincipalWorkingSites"
    Private Shared table As DataTable

#Region "  Designer Connection string, SQL and Parameters  "
    ' Connection string: %Default
    Protected Shared theAdapter As Data.Common.DbDataAdapter = CreateDataAdapter()
    ''' <summary>
    ''' Builds the adapter used by both Save overloads. Select filters by principal and session.
    ''' Insert calls the InsertValvivioPrincipalWorkingSites stored procedure with only principal
    ''' and site, so a row's Session_ID is not passed on insert. Only the select command gets a
    ''' connection here.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As Data.Common.DbDataAdapter
        Dim adapt As Data.Common.DbDataAdapter = GetNewDataAdapter()                 ' Get the correct type of DataAdapter
        Dim selectCommand As Data.Common.DbCommand = GetNewCommand()           ' Get the correct type of Command
        Dim insertCommand As Data.Common.DbCommand = GetNewCommand()
        Dim deleteCommand As Data.Common.DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM ValvivioPrincipalWorkingSites WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID AND Session_ID = @Session_ID"
        selectCommand.Connection = GetNewConnection()                      ' Create a new Connection
        selectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapt.SelectCommand = selectCommand
        insertCommand.CommandText = "InsertValvivioPrincipalWorkingSites"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapt.InsertCommand = insertCommand
        ' Binds the Original row versions, so a row whose key columns were edited after loading is
        ' still deleted by the key it was loaded with.
        deleteCommand.CommandText = "DELETE FROM ValvivioPrincipalWorkingSites WHERE ValvivioPrincipal_ID = @Original_ValvivioPrincipal_ID AND Site_ID = @Original_Site_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapt.DeleteCommand = deleteCommand
        Return adapt
    End Function
#End Region

    ''' <summary>
    ''' VB runs shared field initializers, including the one that builds theAdapter, before this
    ''' body, so the adapter exists before the table schema is loaded.
    ''' </summary>
    Shared Sub New()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

    Friend Shared Event WorkingSiteAddedToUser(ByVal joinRow As DataRow, ByVal siteRow As DataRow)
    Friend Shared Event WorkingSiteRemovedFromUser(ByVal row As DataRow)

    ''' <summary>
    ''' Counts rows in ValvivioPrincipalSites, the enrolled sites, not the session's working sites.
    ''' COUNT returns a single row, so the loop assigns once. A failed open returns Nothing, which
    ''' becomes 0 for an Integer, and a query error is logged and also leaves 0.
    ''' </summary>
    Public Shared Function GetEnrolledSiteCount(ByVal principalID As Guid) As Integer
        Dim returnValue As Integer
        Using Conn As Data.Common.DbConnection = GetNewConnectionNoSQLServerCheck()
            Using Comm As Data.Common.DbCommand = GetNewCommand("Select Count(*) As NumEnrolledSites From ValvivioPrincipalSites Where ValvivioPrincipal_ID = @ValvivioPrincipal_ID", Conn)
                Comm.Parameters.Add(Common.CreateParameterWithValue("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", principalID))
                If Not OpenConnection(Conn) Then Return Nothing
                Try
                    Using Rdr As Data.Common.DbDataReader = Comm.ExecuteReader
                        If Rdr.HasRows Then
                            Do While Rdr.Read()
                                returnValue = CInt(Rdr.Item("NumEnrolledSites"))
                            Loop
                        End If
                    End Using
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                End Try
            End Using
        End Using
        Return returnValue
    End Function

    ''' <summary>
    ''' Replaces the session's working sites. It deletes every row for this principal and session,
    ''' then inserts one row per given ID, all on one connection and transaction. A Nothing or empty
    ''' list skips the insert, so the commit leaves the session with no working sites. If the delete
    ''' fails, Exit Sub leaves before Commit and the transaction is disposed uncommitted.
    ''' </summary>
    Public Shared Sub SetWorkingSites(ByVal principalID As Guid, ByVal sessionID As Guid, ByVal siteIDs As List(Of Guid))
        Dim deleteStatement As String = "Delete From ValvivioPrincipalWorkingSites Where ValvivioPrincipal_ID = @ValvivioPrincipal_ID AND Session_ID = @Session_ID"

        Using Conn As Data.Common.DbConnection = GetNewConnectionNoSQLServerCheck()
            If Not OpenConnection(Conn) Then Exit Sub
            ' The transaction spans both the delete and the insert command below, and each command
            ' must be enlisted in it through its Transaction property.
            Using Tran As Data.Common.DbTransaction = Conn.BeginTransaction()
            Using Comm As Data.Common.DbCommand = GetNewCommand(deleteStatement, Conn)
                Comm.Transaction = Tran
                Comm.Parameters.Add(Common.CreateParameterWithValue("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", principalID))
                Comm.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, "Session_ID", sessionID))
                Try
                    Comm.ExecuteNonQuery()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    Exit Sub
                End Try
            End Using
        If Not siteIDs Is Nothing AndAlso siteIDs.Count > 0 Then
            Dim insertStatement As New Text.StringBuilder
            Dim siteIndex As Integer = 0
            For Each siteID As Guid In siteIDs
                ' Builds one batch with an INSERT per site, all sharing @ValvivioPrincipal_ID and
                ' @Session_ID. For example, three sites give three statements using @Site_ID0 to
                ' @Site_ID2, so the command carries five parameters in all.
                insertStatement.AppendLine(String.Format("INSERT INTO ValvivioPrincipalWorkingSites (ValvivioPrincipal_ID, Site_ID, Session_ID) VALUES (@ValvivioPrincipal_ID, @Site_ID{0}, @Session_ID)", siteIndex))
                siteIndex += 1
            Next
            ' The delete above runs in the same transaction. If this insert fails, the
            ' transaction is rolled back and the session keeps its previous working sites.
                Using Comm As Data.Common.DbCommand = GetNewCommand(insertStatement.ToString, Conn)
                    Comm.Transaction = Tran
                    Comm.Parameters.Add(Common.CreateParameterWithValue("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", principalID))
                    Comm.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, "Session_ID", sessionID))
                    ' Parameter names line up with the @Site_ID{n} placeholders because both loops
                    ' walk siteIDs from index 0 in the same order.
                    For index As Integer = 0 To siteIDs.Count - 1
                        Comm.Parameters.Add(Common.CreateParameterWithValue("@Site_ID" & index.ToString, Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", siteIDs(index)))
                    Next
                    Try
                        Comm.ExecuteNonQuery()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        Exit Sub
                    End Try
                End Using
        End If
            ' Reached only when the delete succeeded and the insert either succeeded or was
            ' skipped for an empty list.
            Tran.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A non-empty list goes to SetWorkingSites, which clears the session first. Otherwise the
    ''' session is seeded with every site the principal is enrolled in, using INSERT ... SELECT. For
    ''' example, a principal enrolled in three sites gets three rows, each tagged with sessionID.
    ''' This branch deletes nothing beforehand and runs without a transaction.
    ''' </summary>
    Public Shared Sub InitializeWorkingSitesTable(ByVal principalID As Guid, ByVal sessionID As Guid, ByVal siteIDs As List(Of Guid))
        If Not siteIDs Is Nothing AndAlso siteIDs.Count > 0 Then
            JoinValvivioPrincipalWorkingSites.SetWorkingSites(principalID, sessionID, siteIDs)
        Else
            Dim cmdText As New System.Text.StringBuilder
            cmdText.AppendLine("INSERT INTO ValvivioPrincipalWorkingSites (ValvivioPrincipal_ID, Site_ID, Session_ID) ")
            cmdText.AppendLine("Select @ValvivioPrincipal_ID, Site_ID, @Session_ID From ValvivioPrincipalSites ")
            cmdText.AppendLine("Where ValvivioPrincipalSites.ValvivioPrincipal_ID = @ValvivioPrincipal_ID ")
            Using connection As Data.Common.DbConnection = GetNewConnectionNoSQLServerCheck()
                Using command As Data.Common.DbCommand = GetNewCommand(cmdText.ToString, connection)
                    command.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", principalID))
                    command.Parameters.Add(CreateParameterWithValue("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, "Session_ID", sessionID))
                    ' If the connection cannot be opened, the method returns silently and no rows
                    ' are inserted.
                    If Not OpenConnection(connection) Then Return
                    Try
                        command.ExecuteNonQuery()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                    End Try
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Deletes working-site rows for every principal and session where the principal has no
    ''' matching Owner_ID in AvailableLicenses. The subquery is correlated on the outer row's
    ''' ValvivioPrincipal_ID, so each row is checked only against its own principal.
    ''' </summary>
    Public Shared Sub CleanOrphanedWorkingSites()
        Dim cmdText As String = "DELETE FROM ValvivioPrincipalWorkingSites WHERE ValvivioPrincipal_ID NOT IN (SELECT Owner_ID FROM AvailableLicenses " & _
                                     "                                  WHERE Owner_ID = ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID)"
        Using connection As Data.Common.DbConnection = GetNewConnectionNoSQLServerCheck()
            Using command As Data.Common.DbCommand = GetNewCommand(cmdText.ToString, connection)
                If Not OpenConnection(connection) Then Return
                Try
                    command.ExecuteNonQuery()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns a detached row with only principal and site set, while Session_ID and the other
    ''' columns keep their defaults. Nothing is stored until the row is passed to Save.
    ''' </summary>
    Public Shared Function Create(ByVal principalID As Guid, ByVal siteID As Guid) As DataRow
        Dim row As DataRow = ds.Tables(tableName).NewRow
        row("ValvivioPrincipal_ID") = principalID
        row("Site_ID") = siteID
        Return row
    End Function

    ' Save
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As Data.Common.DbTransaction)
        ' A detached row, such as one from Create, goes through AddRow before the adapter-based
        ' save.
        If row.RowState = DataRowState.Detached Then AddRow(row, tableName, False)
        Common.Save(row, theAdapter, transaction)
    End Sub
    ' Save
    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As Data.Common.DbTransaction)
        For Each row As DataRow In rows
            ' Only rows that are detached and carry no Original version are added to the table.
            ' The whole array, whether added or not, is then saved in one Common.Save call under
            ' the caller's transaction.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub

    ' AcceptChanges
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub
    ' AcceptChanges
    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    ' RejectChanges
    Public Shared Sub RejectChanges(ByVal row As DataRow)
        ' DataRow.RejectChanges restores the last accepted values. For a row still in the Added
        ' state, it removes the row from its table instead.
        row.RejectChanges()
    End Sub
    ' RejectChanges
    Public Shared Sub RejectChanges(ByVal rows As DataRow())
        ' Each row is reverted on its own, so an Added row in the array leaves the table while the
        ' others are restored in place.
        For Each row As DataRow In rows
            row.RejectChanges()
        Next
    End Sub

    ''' <summary>
    ''' Rows.Find matches the values, in order, against the table's primary key. This overload works
    ''' only with a two-column key, and a different key length makes Find throw. It returns Nothing
    ''' when no row matches.
    ''' </summary>
    Public Shared Function Find(ByVal principalID As Guid, ByVal siteID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {principalID, siteID})
    End Function
    ''' <summary>
    ''' Same lookup with principal, session and site as a three-part key. Only one of the two Find
    ''' overloads can match the key the schema actually defines.
    ''' </summary>
    Public Shared Function Find(ByVal principalID As Guid, ByVal sessionID As Guid, ByVal siteID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {principalID, sessionID, siteID})
    End Function


End Class
End Namespace
