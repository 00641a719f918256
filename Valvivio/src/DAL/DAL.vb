' Writes audit records. Each audited action gets one SystemTransaction row, and optional
' SystemTransactionItems rows list the affected object IDs in order. Each class reads its table
' schema once in a shared constructor and offers two ways to write. One is to build a detached
' DataRow with Create and persist it with Save inside a caller's DbTransaction. The other is to
' write directly with InsertNew, using parameterized INSERT statements.
' SystemTransaction.InsertNew hands back the new entry's ID through its ByRef logID argument, and
' item rows carry that ID in SystemTransaction_ID, so the parent entry is written first. Omitted
' optional arguments are replaced with the current UTC time, the default principal ID and the
' machine name.
Imports System.Security.Principal
Imports System.Threading
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Valvivio.Enums
Imports VistaDB.DDA
Imports System.Collections.Generic

Namespace DAL

    ''' <summary>
    ''' Audit entry for the SystemTransaction table; every member is Shared and works from a schema
    ''' that is read once.
    ''' </summary>
    Friend Class SystemTransaction

        Private Shared tableName As String = "SystemTransaction"
        ''' <summary>
        ''' Schema template only; Create clones it, so each new row lives in its own empty table and
        ''' this shared table never gains rows.
        ''' </summary>
        Private Shared table As DataTable

        ''' <summary>
        ''' Runs once before any shared member is used, so Create always has a filled schema to
        ''' clone.
        ''' </summary>
        Shared Sub New()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Builds an adapter whose insert maps each stored-procedure parameter to the same-named
        ''' column of the row's current version; the sixth argument is True only for Site_ID, the
        ''' one column Create may set to DBNull.
        ''' </summary>
        Private Shared Function CreateSystemTransactionDataAdapter() As DbDataAdapter
            Dim da As DbDataAdapter = GetNewDataAdapter()
            Dim selectCmd = GetNewCommand()
            Dim insertCmd = GetNewCommand()

            selectCmd.CommandText = "SELECT TOP 1 FROM SystemTransaction"
            selectCmd.Connection = GetNewConnectionNoSQLServerCheck()
            da.SelectCommand = selectCmd

            ' Add insert stored procedure
            insertCmd.CommandText = "InsertSystemTransaction"
            insertCmd.CommandType = CommandType.StoredProcedure
            insertCmd.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@TransactionDate", DbDataType.DateTime, 8, "TransactionDate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@ObjectType", DbDataType.NVarChar, 255, "ObjectType", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@ObjectString", DbDataType.NVarChar, 255, "ObjectString", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Workstation", DbDataType.NVarChar, 255, "Workstation", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@DescriptionFormat", DbDataType.NVarChar, -1, "DescriptionFormat", DataRowVersion.Current, False, ParameterDirection.Input))

            da.InsertCommand = insertCmd

            Return da
        End Function

        ''' <summary>
        ''' Fills a new detached row with a fresh ID, the UTC time and this computer's name; for
        ''' example, siteID = Guid.Empty stores NULL in Site_ID, and an empty or Nothing
        ''' objectString also becomes NULL. Nothing is written until Save is called.
        ''' </summary>
        Public Shared Function Create(ByVal type As SystemTransactionType, ByVal siteID As Guid, ByVal objectType As String, ByVal objectString As String, ByVal descriptionFormat As String, ByVal pID As Guid) As DataRow
            Dim itemRow As DataRow = table.Clone.NewRow
            itemRow("ID") = Guid.NewGuid
            itemRow("ValvivioPrincipal_ID") = pID
            itemRow("Workstation") = My.Computer.Name
            itemRow("Type") = type
            itemRow("ObjectType") = objectType
            itemRow("ObjectString") = If(String.IsNullOrEmpty(objectString), DBNull.Value, objectString)
            itemRow("Site_ID") = If(Guid.Equals(siteID, Guid.Empty), DBNull.Value, siteID)
            itemRow("DescriptionFormat") = descriptionFormat
            itemRow("TransactionDate") = DateTime.UtcNow
            Create = itemRow
        End Function

        ''' <summary>
        ''' Takes the user from Thread.CurrentPrincipal, so callers need not pass an ID.
        ''' </summary>
        Public Shared Function Create(ByVal type As SystemTransactionType, ByVal siteID As Guid, ByVal objectType As String, ByVal objectString As String, ByVal descriptionFormat As String) As DataRow
            Dim itemRow As DataRow
            ' A thread principal that is not a ValvivioPrincipal, including Nothing, is recorded
            ' under DefaultPrincipalID with the local machine name.
            If TypeOf Thread.CurrentPrincipal Is Global.Valvivio.ValvivioPrincipal Then
                Dim principal As Global.Valvivio.ValvivioPrincipal = Thread.CurrentPrincipal
                itemRow = Create(type, siteID, objectType, objectString, descriptionFormat, principal.ID)
                ' Overwrites the Workstation that the inner Create set, so the recorded machine is
                ' the one on the principal's software connection, which need not be the one
                ' running this code.
                itemRow("Workstation") = principal.SoftwareConnection.MachineName
            Else
                itemRow = Create(type, siteID, objectType, objectString, descriptionFormat, ValvivioPrincipal.DefaultPrincipalID)
            End If
            Return itemRow
        End Function

        ''' <summary>
        ''' Persists a row from Create through the stored-procedure adapter within the caller's
        ''' transaction and returns whatever Common.Save returns.
        ''' </summary>
        Public Shared Function Save(ByVal itemRow As DataRow, ByVal transaction As DbTransaction) As Integer
            Dim conf As DataTable = itemRow.Table
            Dim da As DataAdapter = CreateSystemTransactionDataAdapter()

            ' A row from Create is Detached with no original version, so it is added to its own
            ' cloned table here, which gives it the Added state that the adapter's InsertCommand
            ' acts on; a row that already has an original version is not added again.
            If itemRow.RowState = DataRowState.Detached AndAlso Not itemRow.HasVersion(DataRowVersion.Original) Then
                conf.Rows.Add(itemRow)
            End If
            Return Common.Save(itemRow, da, transaction)
        End Function

        ''' <summary>
        ''' Use this to insert a single audit entry into the database.
        ''' </summary>
        Public Shared Function InsertNew(ByVal type As Integer, ByVal objectType As ObjectType,
                                         Optional ByRef logID As Guid = Nothing,
                                         Optional ByVal siteID As Guid = Nothing,
                                         Optional ByVal transactionDate As DateTime = Nothing,
                                         Optional ByVal userID As Guid = Nothing,
                                         Optional ByVal workStation As String = Nothing,
                                         Optional ByVal descriptionFormat As String = Nothing,
                                         Optional ByVal objectString As String = Nothing) As Integer

            Dim result As Integer

            ' A new ID is made on every call and returned through the ByRef logID, so the caller
            ' can pass it to SystemTransactionItems.InsertNew to link item rows to this entry.
            logID = Guid.NewGuid
            Dim siteIDValue As Object
            ' An omitted Guid argument arrives as Guid.Empty, which either test matches, so the
            ' site is then stored as NULL.
            If siteID = Guid.Empty Or siteID = Nothing Then
                siteIDValue = DBNull.Value
            Else
                siteIDValue = siteID
            End If
            ' Nothing for a DateTime is DateTime.MinValue, so an omitted date, or MinValue passed
            ' explicitly, becomes the current UTC time.
            If transactionDate = Nothing Then
                transactionDate = DateTime.UtcNow
            End If
            If userID = Nothing Then
                userID = ValvivioPrincipal.DefaultPrincipalID
            End If
            ' VB's = treats Nothing and an empty string as equal, so an empty workStation such as
            ' "" is also replaced by Environment.MachineName; the same holds for descriptionFormat
            ' and objectString below.
            If workStation = Nothing Then
                workStation = Environment.MachineName
            End If
            If descriptionFormat = Nothing Then
                descriptionFormat = String.Empty
            End If
            Dim osValue As Object
            ' An empty or missing objectString is written as NULL, while an empty
            ' descriptionFormat is written as an empty string.
            If objectString = Nothing Then
                osValue = DBNull.Value
            Else
                osValue = objectString
            End If
            Dim sql As String = "INSERT INTO SystemTransaction (ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString)" &
                    " VALUES(@ID, @Site_ID, @TransactionDate, @Type, @ValvivioPrincipal_ID, @Workstation, @DescriptionFormat, @ObjectType, @ObjectString)"
            ' Opens and disposes its own connection, so this insert is never part of a caller's
            ' transaction.
            Using con As DbConnection = GetNewConnectionNoSQLServerCheck()
                Using cmd = GetNewCommand(sql, con)
                    ' If OpenConnection returns False, nothing is inserted and 0 is returned
                    ' instead of an exception being raised.
                    If Not OpenConnection(con) Then
                        Return 0
                    End If

                    cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, logID))
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteIDValue))
                    cmd.Parameters.Add(CreateParameterWithValue("@TransactionDate", DbDataType.DateTime, 8, transactionDate))
                    cmd.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, type))
                    cmd.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, userID))
                    cmd.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, workStation))
                    cmd.Parameters.Add(CreateParameterWithValue("@DescriptionFormat", DbDataType.NVarChar, -1, descriptionFormat))
                    ' The ObjectType enum is stored as its member name, while the type argument is
                    ' stored as an Int.
                    cmd.Parameters.Add(CreateParameterWithValue("@ObjectType", DbDataType.NVarChar, 255, objectType.ToString))
                    cmd.Parameters.Add(CreateParameterWithValue("@ObjectString", DbDataType.NVarChar, 255, osValue))
                    ' ExecuteNonQuery gives the affected row count, which is 1 when this
                    ' single-row insert succeeds.
                    result = cmd.ExecuteNonQuery()
                End Using
            End Using
            InsertNew = result
        End Function

        ''' <summary>
        ''' Applies the same defaults and statement as the other InsertNew, but on a connection the
        ''' caller owns. This method neither opens nor closes that connection and sets no
        ''' transaction on the command, so the connection must already be open.
        ''' </summary>
        Public Shared Function InsertNew(ByVal connection As DbConnection,
                                         ByVal type As Integer, ByVal objectType As ObjectType,
                                         Optional ByRef logID As Guid = Nothing,
                                         Optional ByVal siteID As Guid = Nothing,
                                         Optional ByVal transactionDate As DateTime = Nothing,
                                         Optional ByVal userID As Guid = Nothing,
                                         Optional ByVal workStation As String = Nothing,
                                         Optional ByVal descriptionFormat As String = Nothing,
                                         Optional ByVal objectString As String = Nothing) As Integer

            logID = Guid.NewGuid
            Dim siteIDValue As Object
            If siteID = Guid.Empty Or siteID = Nothing Then
                siteIDValue = DBNull.Value
            Else
                siteIDValue = siteID
            End If
            If transactionDate = Nothing Then
                transactionDate = DateTime.UtcNow
            End If
            If userID = Nothing Then
                userID = ValvivioPrincipal.DefaultPrincipalID
            End If
            If workStation = Nothing Then
                workStation = Environment.MachineName
            End If
            If descriptionFormat = Nothing Then
                descriptionFormat = String.Empty
            End If
            Dim osValue As Object
            If objectString = Nothing Then
                osValue = DBNull.Value
            Else
                osValue = objectString
            End If
            ' The text is built only from literals, so it can be a Const here.
            Const sql As String = "INSERT INTO SystemTransaction (ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString)" &
                    " VALUES(@ID, @Site_ID, @TransactionDate, @Type, @ValvivioPrincipal_ID, @Workstation, @DescriptionFormat, @ObjectType, @ObjectString)"

            Using cmd = GetNewCommand(sql, connection)
                cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, logID))
                cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteIDValue))
                cmd.Parameters.Add(CreateParameterWithValue("@TransactionDate", DbDataType.DateTime, 8, transactionDate))
                cmd.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, type))
                cmd.Parameters.Add(CreateParameterWithValue("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, userID))
                cmd.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, workStation))
                cmd.Parameters.Add(CreateParameterWithValue("@DescriptionFormat", DbDataType.NVarChar, -1, descriptionFormat))
                cmd.Parameters.Add(CreateParameterWithValue("@ObjectType", DbDataType.NVarChar, 255, objectType.ToString))
                cmd.Parameters.Add(CreateParameterWithValue("@ObjectString", DbDataType.NVarChar, 255, osValue))
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Class

    ''' <summary>
    ''' Lists the objects touched by one SystemTransaction entry; each row ties an ObjectID to its
    ''' parent through SystemTransaction_ID and keeps the object's order in ListPosition.
    ''' </summary>
    Friend Class SystemTransactionItems

        Private Shared tableName As String = "SystemTransactionItems"
        Private Shared table As DataTable

        Shared Sub New()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Builds a stored-procedure insert adapter for item rows, with each parameter mapped to
        ''' the same-named column of the current row version.
        ''' </summary>
        Private Shared Function CreateSystemTransactionDataAdapter() As DbDataAdapter
            Dim da As DbDataAdapter = GetNewDataAdapter()
            Dim selectCmd = GetNewCommand()
            Dim insertCmd = GetNewCommand()

            ' The select command gives the adapter a connection; inserts go through the stored
            ' procedure set up below.
            selectCmd.CommandText = "SELECT TOP 1 FROM SystemTransactionItems"
            selectCmd.Connection = GetNewConnectionNoSQLServerCheck()
            da.SelectCommand = selectCmd

            ' Add insert stored procedure
            insertCmd.CommandText = "InsertSystemTransactionItems"
            insertCmd.CommandType = CommandType.StoredProcedure
            insertCmd.Parameters.Add(CreateParameter("@SystemTransaction_ID", DbDataType.UniqueIdentifier, 16, "SystemTransaction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Type", DbDataType.NVarChar, 255, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@ListPosition", DbDataType.Int, 4, "ListPosition", DataRowVersion.Current, False, ParameterDirection.Input))

            da.InsertCommand = insertCmd

            Return da
        End Function

        ''' <summary>
        ''' Builds a detached row from a clone of the schema, ready for Save; listPosition is stored
        ''' exactly as given, with no check for gaps or repeats.
        ''' </summary>
        Public Shared Function Create(ByVal systemTransactionID As Guid, ByVal type As String, ByVal objectID As Guid, ByVal listPosition As Integer) As DataRow
            Dim itemRow As DataRow = table.Clone.NewRow
            itemRow("SystemTransaction_ID") = systemTransactionID
            itemRow("Type") = type
            itemRow("ObjectID") = objectID
            itemRow("ListPosition") = listPosition
            Create = itemRow
        End Function

        ''' <summary>
        ''' Inserts the row with a direct statement on the transaction's own connection and enlists
        ''' the command, so the item commits or rolls back with the caller's other work. The
        ''' DataRow's state is left unchanged.
        ''' </summary>
        Public Shared Function Save(ByVal itemRow As DataRow, ByVal transaction As DbTransaction) As Integer
            Dim result As Integer
            Using cmd = GetNewCommand("INSERT INTO SystemTransactionItems (SystemTransaction_ID, ObjectID, Type, ListPosition) VALUES (@SystemTransaction_ID, @ObjectID, @Type, @ListPosition)", transaction.Connection)
                cmd.Transaction = transaction
                cmd.Parameters.Add(CreateParameterWithValue("@SystemTransaction_ID", DbDataType.UniqueIdentifier, 16, itemRow("SystemTransaction_ID")))
                cmd.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.NVarChar, 255, itemRow("Type")))
                cmd.Parameters.Add(CreateParameterWithValue("@ObjectID", DbDataType.UniqueIdentifier, 16, itemRow("ObjectID")))
                cmd.Parameters.Add(CreateParameterWithValue("@ListPosition", DbDataType.Int, 4, itemRow("ListPosition")))
                result = cmd.ExecuteNonQuery()
            End Using
            Save = result
        End Function

        ''' <summary>
        ''' Writes one item row per ID over a single new connection, numbering ListPosition in list
        ''' order.
        ''' </summary>
        Public Shared Function InsertNew(ByVal logID As Guid, ByVal type As String, ByVal IDs As List(Of Guid)) As Integer
            Dim result As Integer
            ' Starts at -1 because the index is incremented before it is used; for three IDs the
            ' positions come out as 0, 1 and 2.
            Dim index As Integer = -1
            Dim sql As String = "INSERT INTO SystemTransactionItems (SystemTransaction_ID, ObjectID, Type, ListPosition) VALUES (@SystemTransaction_ID, @ObjectID, @Type, @ListPosition)"
            Using connection As DbConnection = GetNewConnectionNoSQLServerCheck()
                Try
                    ' Opens the connection directly rather than through OpenConnection; a failure
                    ' is logged, DatabaseState.CanConnect is set to False, and 0 is returned
                    ' before anything is written.
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return 0
                End Try
                ' An empty list runs no insert and returns 0; otherwise result holds only the
                ' count from the last insert, not the total.
                For Each objID In IDs
                    index += 1
                    ' A fresh command for each ID means each insert gets exactly its own four
                    ' parameters.
                    Using cmd = GetNewCommand(sql, connection)
                        cmd.Parameters.Add(CreateParameterWithValue("@SystemTransaction_ID", DbDataType.UniqueIdentifier, 16, logID))
                        cmd.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.NVarChar, 255, type))
                        cmd.Parameters.Add(CreateParameterWithValue("@ObjectID", DbDataType.UniqueIdentifier, 16, objID))
                        cmd.Parameters.Add(CreateParameterWithValue("@ListPosition", DbDataType.Int, 4, index))
                        result = cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
            InsertNew = result
        End Function

    End Class

End Namespace
