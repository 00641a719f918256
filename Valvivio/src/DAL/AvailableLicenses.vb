' Hands out and takes back licenses stored as rows of the AvailableLicenses table. A license is
' claimed by writing an owner ID, workstation, software name and UTC assignment date onto its row,
' and released by setting those four columns back to null; no SQL here removes a row. The claim
' and lookup methods call GetAvailableLicense, which first looks for a row the owner already holds
' and otherwise takes the first unassigned one. Matching rows are merged into the shared cached
' table, so callers get the cached DataRow, and Claim or Release then updates it inside a
' transaction. A failed connection open sets the shared DbExtensions.DatabaseState.CanConnect flag
' to False, and most lookups check that flag first and return Nothing or False while it is off.
Imports System.Data.Common

Namespace DAL
Friend Class AvailableLicenses

    Public Shared Event AvailableLicensesAdded(ByVal row As DataRow)
    Public Shared Event AvailableLicensesRemoved(ByVal id As System.Guid)
    Public Shared Event ModifiedAvailableLicensesRemoved(ByVal id As System.Data.DataRow)


    ''' <summary>
    ''' Table name used by Common to build the cached schema, to create new rows and to find the
    ''' DataSet table that Save adds rows to.
    ''' </summary>
    Private Shared tableName As String = "AvailableLicenses"
    ''' <summary>
    ''' Read by GetAvailableLicense for the login license types only. When False, the owner-matched
    ''' lookup is replaced by the unassigned lookup, so a login is always given a free row instead
    ''' of the row it held before.
    ''' </summary>
    Private Shared _RecycleLogins As Boolean = True
    ''' <summary>
    ''' Built once when the class is initialized. Only Save uses it, so the insert, update and
    ''' delete statements below affect only rows saved through Save.
    ''' </summary>
    Shared theAdapter As DbDataAdapter = CreateAvailableLicensesDataAdapter()
    ''' <summary>
    ''' Shared cache that holds only rows found by GetAvailableLicense. It starts with the table's
    ''' schema, and rows are merged in under SyncLock, so the same DataRow instance is handed to
    ''' every caller that looks up the same license ID.
    ''' </summary>
    Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

    ''' <summary>
    ''' A data adapter runs InsertCommand for Added rows, UpdateCommand for Modified rows and
    ''' DeleteCommand for Deleted rows. Each command gets its own connection from Common rather than
    ''' sharing one.
    ''' </summary>
    Private Shared Function CreateAvailableLicensesDataAdapter() As DbDataAdapter

        Dim dap As DbDataAdapter = Common.GetNewDataAdapter()
        Dim selectCommand As DbCommand = Common.GetNewCommand()
        Dim updateCommand As DbCommand = Common.GetNewCommand()
        Dim insertCommand As DbCommand = Common.GetNewCommand()
        Dim deleteCommand As DbCommand = Common.GetNewCommand()

        selectCommand.CommandText = "SELECT [AvailableLicenses].* FROM [AvailableLicenses] "
        selectCommand.Connection = Common.GetNewConnectionNoSQLServerCheck()
        dap.SelectCommand = selectCommand


        ' All insert parameters take the row's Current values, so a new row is written with
        ' whatever assignment fields it holds at save time, including nulls for an unassigned
        ' license.
        insertCommand.CommandText = "InsertAvailableLicenses"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@License_ID", Enums.DbDataType.UniqueIdentifier, 16, "License_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@LicenseType", Enums.DbDataType.Int, 4, "LicenseType", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Owner_ID", Enums.DbDataType.UniqueIdentifier, 16, "Owner_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@WorkStation", Enums.DbDataType.NVarChar, 255, "WorkStation", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@SoftwareName", Enums.DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@DateAssigned", Enums.DbDataType.DateTime, 8, "DateAssigned", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        insertCommand.Connection = Common.GetNewConnectionNoSQLServerCheck()
        dap.InsertCommand = insertCommand
        ' The update procedure receives only ID, the four assignment columns and @Original_ID.
        ' License_ID and LicenseType are never sent, so changing them on a saved row does not
        ' reach the database. @Original_ID also reads the Current ID, so both ID parameters carry
        ' the same value.
        updateCommand.CommandText = "UpdateAvailableLicenses"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Owner_ID", Enums.DbDataType.UniqueIdentifier, 16, "Owner_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@WorkStation", Enums.DbDataType.NVarChar, 255, "WorkStation", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@SoftwareName", Enums.DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@DateAssigned", Enums.DbDataType.DateTime, 8, "DateAssigned", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))

        dap.UpdateCommand = updateCommand
        ' Deleting a row through the adapter clears its assignment columns in the database instead
        ' of removing it. This is the same statement Release runs.
        deleteCommand.CommandText = "UPDATE AvailableLicenses SET [Owner_ID] = null, [WorkStation] = null, [SoftwareName] = null, [DateAssigned] = null WHERE  [ID] = @Original_ID "
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
        dap.DeleteCommand = deleteCommand
        Return dap
    End Function


    Shared Function GetAvailableLogInLicense(ByVal currentValvivioOwner As Global.Valvivio.ValvivioPrincipal) As AssignablePrincipalLicense
        ' currentValvivioOwner is dereferenced here, so this overload needs a non-null owner. The
        ' two-argument overload checks for Nothing itself.
        Return GetAvailableLogInLicense(currentValvivioOwner, currentValvivioOwner.SoftwareConnection.MachineName)
    End Function

    ''' <summary>
    ''' Finds a Basic login license for the owner and machine, then claims it in its own short
    ''' transaction. It commits only when Claim returns True and wraps the row with the owner. It
    ''' returns Nothing when the database is marked unreachable, the owner is Nothing, no row is
    ''' found, the connection fails to open, or the claim fails.
    ''' </summary>
    Shared Function GetAvailableLogInLicense(ByVal currentValvivioOwner As Global.Valvivio.ValvivioPrincipal, ByVal machineName As String) As AssignablePrincipalLicense

        Dim row As DataRow = Nothing
        ' The owner is checked here before its ID is read, so a Nothing owner returns Nothing
        ' rather than throwing.
        If DbExtensions.DatabaseState.CanConnect AndAlso currentValvivioOwner IsNot Nothing Then
            ' Passing Nothing as the transaction makes the lookup open its own connections, so it
            ' runs outside the transaction that Claim uses below.
            row = AvailableLicenses.GetAvailableLicense(currentValvivioOwner.ID, Enums.LicenseType.Basic, Nothing, machineName)

            If row IsNot Nothing Then
                ' Claim runs its UPDATE on transaction.Connection, so a new connection is opened
                ' just for this claim and its transaction.
                Using connection As DbConnection = Common.GetNewConnectionNoSQLServerCheck()
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return Nothing
                    End Try
                    Using transaction As DbTransaction = connection.BeginTransaction()
                        ' The resource text is only used if the UPDATE changes no rows. Claim logs
                        ' that case and returns False instead of letting the exception escape, so
                        ' the rollback branch handles it.
                        If AvailableLicenses.Claim(row, currentValvivioOwner.ID, transaction, Utils.GetResource("NoAvailableClientLicenses"), machineName) Then
                            transaction.Commit()
                            Return New AssignablePrincipalLicense(row, currentValvivioOwner)
                        Else
                            transaction.Rollback()
                        End If
                    End Using
                End Using
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Claims a reverse network license for the panel inside the caller's transaction and returns
    ''' the row. A row passed in is claimed as is; with Nothing, a row is looked up first. The
    ''' caller owns the transaction and must commit it to keep the claim.
    ''' </summary>
    Shared Function ClaimReverseNetworkLicense(ByVal parent As Global.Valvivio.Panel, ByVal row As DataRow, ByVal transaction As DbTransaction) As DataRow
        If row Is Nothing Then
            ' The lookup runs inside the caller's transaction and returns the panel's own reverse
            ' network row if it has one, otherwise the first unassigned row of that group.
            row = AvailableLicenses.GetAvailableLicense(parent.ID, Enums.LicenseType.ReverseNetworkSingle, transaction)
        End If
        If row IsNot Nothing Then
            AvailableLicenses.Claim(row, parent.ID, transaction, Utils.GetResource("NoAvailableReverseNetworkLicenses"), System.Environment.MachineName)
        Else
            ' Thrown when no row is found, which also covers the case where the database is marked
            ' unreachable, since the lookup then returns Nothing.
            Throw New NoLicensesAvailableException(Utils.GetResource("NoAvailableReverseNetworkLicenses"))
        End If
        Return row
    End Function

    ''' <summary>
    ''' Wraps the claimed row for the panel. The row overload throws instead of returning Nothing
    ''' when nothing is found, so that exception reaches the caller of this method too.
    ''' </summary>
    Shared Function ClaimReverseNetworkLicense(ByVal parent As Global.Valvivio.Panel, ByVal transaction As DbTransaction) As AssignableReverseNetworkLicense
        Dim row As DataRow = AvailableLicenses.ClaimReverseNetworkLicense(parent, Nothing, transaction)
        If row IsNot Nothing Then
            Return New AssignableReverseNetworkLicense(row, parent)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Releases the panel's reverse network row inside the caller's transaction and returns it. If
    ''' the lookup finds nothing, Release throws ArgumentNullException. If the panel holds no row,
    ''' the lookup falls back to an unassigned row, and releasing that only writes nulls over nulls.
    ''' </summary>
    Shared Function ReleaseReverseNetwork(ByVal parent As Global.Valvivio.Panel, ByVal row As DataRow, ByVal transaction As DbTransaction) As DataRow
        If row Is Nothing Then
            row = AvailableLicenses.GetAvailableLicense(parent.ID, Enums.LicenseType.ReverseNetworkSingle, transaction)
        End If
        Release(row, transaction)
        Return row
    End Function

    ''' <summary>
    ''' The Boolean returned by Release is not examined here. Any row found is wrapped and returned,
    ''' and Nothing is returned only when the lookup finds no row.
    ''' </summary>
    Shared Function ReleaseReverseNetwork(ByVal parent As Global.Valvivio.Panel, ByVal transaction As DbTransaction) As AssignableReverseNetworkLicense
        Dim row As DataRow = AvailableLicenses.GetAvailableLicense(parent.ID, Enums.LicenseType.ReverseNetworkSingle, transaction)
        If row IsNot Nothing Then
            Release(row, transaction)
            Return New AssignableReverseNetworkLicense(row, parent)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same flow as the reverse network claim, but for the enterprise single, five and ten pack
    ''' group. The message comes from the data validation resources instead of the general ones.
    ''' </summary>
    Shared Function ClaimEnterpriseLockoutLicense(ByVal parent As Global.Valvivio.Panel, ByVal row As DataRow, ByVal transaction As DbTransaction) As DataRow
        If row Is Nothing Then
            row = AvailableLicenses.GetAvailableLicense(parent.ID, Enums.LicenseType.EnterpriseSingleClient, transaction)
        End If
        If row IsNot Nothing Then
            AvailableLicenses.Claim(row, parent.ID, transaction, Utils.GetDataValidationResource("NoAvailableEliteEditionLockoutLicenses"), System.Environment.MachineName)
        Else
            Throw New NoLicensesAvailableException(Utils.GetDataValidationResource("NoAvailableEliteEditionLockoutLicenses"))
        End If
        Return row
    End Function

    ''' <summary>
    ''' Wraps the claimed enterprise row for the panel. A NoLicensesAvailableException thrown by the
    ''' row overload passes through unchanged.
    ''' </summary>
    Shared Function ClaimEnterpriseLockoutLicense(ByVal parent As Global.Valvivio.Panel, ByVal transaction As DbTransaction) As AssignableEnterpriseLicense
        Dim row As DataRow = AvailableLicenses.ClaimEnterpriseLockoutLicense(parent, Nothing, transaction)
        If row IsNot Nothing Then
            Return New AssignableEnterpriseLicense(row, parent)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Enterprise counterpart of ReleaseReverseNetwork with a row. A Nothing result from the lookup
    ''' makes Release throw ArgumentNullException.
    ''' </summary>
    Shared Function ReleaseEnterpriseLockout(ByVal parent As Global.Valvivio.Panel, ByVal row As DataRow, ByVal transaction As DbTransaction) As DataRow
        If row Is Nothing Then
            row = AvailableLicenses.GetAvailableLicense(parent.ID, Enums.LicenseType.EnterpriseSingleClient, transaction)
        End If
        Release(row, transaction)
        Return row
    End Function

    ''' <summary>
    ''' Looks up the panel's enterprise row, releases it in the caller's transaction and wraps it.
    ''' It returns Nothing only when no row is found.
    ''' </summary>
    Shared Function ReleaseEnterpriseLockout(ByVal parent As Global.Valvivio.Panel, ByVal transaction As DbTransaction) As AssignableEnterpriseLicense
        Dim row As DataRow = AvailableLicenses.GetAvailableLicense(parent.ID, Enums.LicenseType.EnterpriseSingleClient, transaction)
        If row IsNot Nothing Then
            Release(row, transaction)
            Return New AssignableEnterpriseLicense(row, parent)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns True when at least one enterprise-group row has no assignment date. It only reads,
    ''' so it reserves nothing, and another client can claim that row before this caller does. It
    ''' returns False without querying when the database is marked unreachable.
    ''' </summary>
    Shared Function EnterpriseHardwareLicenseIsAvailable() As Boolean
        If Not DbExtensions.DatabaseState.CanConnect Then
            Return False
        End If
        ' TOP 1 limits the scan to a single row because only its existence matters. The literal
        ' type codes are the same ones GetAvailableLicense uses for the enterprise group.
        Dim sQuery As String = "SELECT TOP 1 [AvailableLicenses].* FROM " & _
            "  [AvailableLicenses] " & _
            "Where " & _
            " [DateAssigned] IS NULL AND (LicenseType = 12 Or LicenseType = 13 Or LicenseType=14)"


        Using connection As DbConnection = Common.GetNewConnection()
            Using command As DbCommand = Common.GetNewCommand(sQuery, connection)
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return False
                End Try
                Using _reader As DbDataReader = command.ExecuteReader()
                    If _reader.HasRows Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Counts every enterprise-group row, assigned or not, with type codes taken from the enum.
    ''' Together with NumEnterpriseLockoutLicensesUsed it gives the free count. For example, 10
    ''' total and 3 used leaves 7 free. It does not check CanConnect before trying to open the
    ''' connection.
    ''' </summary>
    Shared Function NumEnterpriseLockoutLicensesTotal() As Integer
        Dim licenseCount As Integer = 0
        Dim sQuery As String = "Select Count(*) From [AvailableLicenses] " & _
                               String.Format("Where LicenseType = {0} OR LicenseType = {1} OR LicenseType = {2} ", _
                                             CInt(Enums.LicenseType.EnterpriseSingleClient).ToString(), _
                                             CInt(Enums.LicenseType.EnterpriseFivePackClient).ToString(), _
                                             CInt(Enums.LicenseType.EnterpriseTenPackClient).ToString())
        Using connection As DbConnection = Common.GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                ' In a function that returns Integer, Return Nothing yields 0, so a failed
                ' connection looks the same as having no licenses. The CanConnect flag is the only
                ' sign of the failure.
                Return Nothing
            End Try
            Using command As DbCommand = Common.GetNewCommand(sQuery, connection)
                Using _reader As DbDataReader = command.ExecuteReader()
                    If _reader.Read() Then
                        ' Count(*) comes back as an Object and is converted to Integer implicitly
                        ' on this assignment. licenseCount stays 0 if no row is read.
                        licenseCount = _reader.GetValue(0)
                    End If
                End Using
            End Using
        End Using
        Return licenseCount
    End Function

    ''' <summary>
    ''' Counts enterprise-group rows whose Owner_ID is set. A row counts as used by owner alone, not
    ''' by assignment date. A failed connection returns 0 and clears CanConnect.
    ''' </summary>
    Shared Function NumEnterpriseLockoutLicensesUsed() As Integer
        Dim licenseCount As Integer = 0
        Dim sQuery As String = "Select Count(*) From [AvailableLicenses] " & _
                               String.Format("Where (LicenseType = {0} OR LicenseType = {1} OR LicenseType = {2}) AND NOT(Owner_ID IS null) ", _
                                             CInt(Enums.LicenseType.EnterpriseSingleClient).ToString(), _
                                             CInt(Enums.LicenseType.EnterpriseFivePackClient).ToString(), _
                                             CInt(Enums.LicenseType.EnterpriseTenPackClient).ToString())
        Using connection As DbConnection = Common.GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return Nothing
            End Try
            Using command As DbCommand = Common.GetNewCommand(sQuery, connection)
                Using _reader As DbDataReader = command.ExecuteReader()
                    If _reader.Read() Then
                        licenseCount = _reader.GetValue(0)
                    End If
                End Using
            End Using
        End Using
        Return licenseCount
    End Function

    ''' <summary>
    ''' Counts all reverse network rows of the single, five and ten pack types. It follows the same
    ''' pattern as the enterprise total and also returns 0 on a connection failure.
    ''' </summary>
    Shared Function NumReverseNetworkLicensesTotal() As Integer
        Dim licenseCount As Integer = 0
        Dim sQuery As String = "Select Count(*) From [AvailableLicenses] " & _
                               String.Format("Where LicenseType = {0} OR LicenseType = {1} OR LicenseType = {2} ", _
                                             CInt(Enums.LicenseType.ReverseNetworkSingle).ToString(), _
                                             CInt(Enums.LicenseType.ReverseNetworkFivePack).ToString(), _
                                             CInt(Enums.LicenseType.ReverseNetworkTenPack).ToString())
        Using connection As DbConnection = Common.GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return Nothing
            End Try
            Using command As DbCommand = Common.GetNewCommand(sQuery, connection)
                Using _reader As DbDataReader = command.ExecuteReader()
                    If _reader.Read() Then
                        licenseCount = _reader.GetValue(0)
                    End If
                End Using
            End Using
        End Using
        Return licenseCount
    End Function

    ''' <summary>
    ''' Counts reverse network rows that have an owner, so free reverse network licenses are the
    ''' total minus this value.
    ''' </summary>
    Shared Function ReverseNetworkLicensesUsed() As Integer
        Dim licenseCount As Integer = 0
        Dim sQuery As String = "Select Count(*) From [AvailableLicenses] " & _
                               String.Format("Where (LicenseType = {0} OR LicenseType = {1} OR LicenseType = {2}) AND NOT(Owner_ID IS null)", _
                                             CInt(Enums.LicenseType.ReverseNetworkSingle).ToString(), _
                                             CInt(Enums.LicenseType.ReverseNetworkFivePack).ToString(), _
                                             CInt(Enums.LicenseType.ReverseNetworkTenPack).ToString())
        Using connection As DbConnection = Common.GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return Nothing
            End Try
            Using command As DbCommand = Common.GetNewCommand(sQuery, connection)
                Using _reader As DbDataReader = command.ExecuteReader()
                    If _reader.Read() Then
                        licenseCount = _reader.GetValue(0)
                    End If
                End Using
            End Using
        End Using
        Return licenseCount
    End Function

    ''' <summary>
    ''' Uses this computer's name as the workstation, which only affects the owner-matched query for
    ''' login types.
    ''' </summary>
    Private Shared Function GetAvailableLicense(ByVal ownerID As Guid, ByVal type As Enums.LicenseType, ByVal transaction As DbTransaction) As DataRow
        Return GetAvailableLicense(ownerID, type, transaction, System.Environment.MachineName)
    End Function

    ''' <summary>
    ''' Returns the cached row for one license of the given type's group, or Nothing. It first tries
    ''' a row tied to ownerID, and for login types also to this application's name and the machine.
    ''' If that finds nothing, it takes the first row with no assignment date. For example, a Basic
    ''' lookup for owner O on WS1, where O last held a row on WS2, finds no owned match and falls
    ''' back to a free row. It does not reserve the row; Claim does that.
    ''' </summary>
    Private Shared Function GetAvailableLicense(ByVal ownerID As Guid, ByVal type As Enums.LicenseType, ByVal transaction As DbTransaction, ByVal machineName As String) As DataRow
        Dim row As DataRow = Nothing
        If DbExtensions.DatabaseState.CanConnect Then
            Dim join As String = "SELECT TOP 1 [AvailableLicenses].* FROM [AvailableLicenses] "
            Dim ownerIDAdmin As String = ""
            Dim noOwner As String = ""
            Dim foundTable As DataTable
            ' Each case picks both Where clauses for a whole group, so asking for any type in a
            ' group can return a row of any type in that group.
            Select Case type
                Case Enums.LicenseType.EnterpriseSingleClient, Enums.LicenseType.EnterpriseFivePackClient, Enums.LicenseType.EnterpriseTenPackClient
                    ownerIDAdmin = _
                        "Where [Owner_ID] = @Owner_ID AND (LicenseType = 12 Or LicenseType = 13 Or LicenseType=14)"
                    noOwner = "Where [DateAssigned] IS NULL AND (LicenseType = 12 Or LicenseType = 13 Or LicenseType=14)"
                Case Enums.LicenseType.ReverseNetworkSingle, Enums.LicenseType.ReverseNetworkFivePack, Enums.LicenseType.ReverseNetworkTenPack
                    ownerIDAdmin = _
                        "Where [Owner_ID] = @Owner_ID AND (LicenseType = 15 Or LicenseType = 16 Or LicenseType=17)"
                    noOwner = "Where [DateAssigned] IS NULL AND (LicenseType = 15 Or LicenseType = 16 Or LicenseType=17)"
                ' Only this group filters the owner match by software name and workstation, so the
                ' same owner can hold separate login rows per machine and application. The
                ' enterprise and reverse network owner queries ignore those two parameters even
                ' though they are still bound.
                Case Enums.LicenseType.Basic, Enums.LicenseType.Enterprise, Enums.LicenseType.AdditionalSingleClient, Enums.LicenseType.AdditionalFivePackClient, Enums.LicenseType.AdditionalTenPackClient
                    ownerIDAdmin = _
                        "Where [Owner_ID] = @Owner_ID AND [SoftwareName] = @SoftwareName AND [Workstation] = @Workstation AND  (LicenseType = 0 Or LicenseType = 1 Or LicenseType = 9 OR LicenseType = 10 OR LicenseType = 11)"
                    noOwner = "Where [DateAssigned] IS NULL AND (LicenseType = 0 Or LicenseType = 1 Or LicenseType = 9 OR LicenseType = 10 OR LicenseType = 11)"
                    If (Not AvailableLicenses.RecycleLogins) Then
                        ownerIDAdmin = noOwner
                    End If
                Case Else
                    ' Any type outside the three groups is rejected before any connection is
                    ' opened.
                    Throw New ArgumentException("Cannot retrieve licenses for this type", "type")
            End Select

            ' Clone copies the schema with no rows, so foundTable holds only the results of this
            ' lookup before they are merged into the cache.
            foundTable = AvailableLicenses.table.Clone
            ' Without a caller transaction, each query uses a fresh connection. With one, both
            ' queries run on the transaction's connection so they see its uncommitted changes.
            If transaction Is Nothing Then
                Using connection As DbConnection = Common.GetNewConnectionNoSQLServerCheck()
                    Using command As DbCommand = Common.GetNewCommand(String.Format("{0} {1}", join, ownerIDAdmin), connection)
                        command.Parameters.Add(Common.CreateParameter("@Owner_ID", Enums.DbDataType.UniqueIdentifier, 16, "Owner_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
                        command.Parameters.Add(Common.CreateParameter("@WorkStation", Enums.DbDataType.NVarChar, 255, "WorkStation", DataRowVersion.Current, False, Data.ParameterDirection.Input))
                        command.Parameters.Add(Common.CreateParameter("@SoftwareName", Enums.DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, Data.ParameterDirection.Input))
                        ' The parameters are bound with values for every group even when the
                        ' chosen Where clause does not name them.
                        command.Parameters("@Owner_ID").Value = ownerID
                        command.Parameters("@WorkStation").Value = machineName
                        command.Parameters("@SoftwareName").Value = Valvivio.ApplicationSettings.ApplicationName
                        Using ad As DbDataAdapter = Common.GetNewDataAdapter()
                            ad.SelectCommand = command
                            Try
                                connection.Open()
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                DbExtensions.DatabaseState.CanConnect = False
                                Return Nothing
                            End Try
                            ' A DataAdapter's Fill opens and closes the connection itself when it
                            ' is closed. The connection is opened explicitly here so that an open
                            ' failure can be logged and can clear CanConnect.
                            ad.Fill(foundTable)
                        End Using
                    End Using
                End Using
                'Try with a non owned version if we can't find a valid owned license
                If foundTable.Rows.Count = 0 Then
                    ' Fallback query with no parameters. It takes the first row whose DateAssigned
                    ' is null, and no ORDER BY is given.
                    Using connection As DbConnection = Common.GetNewConnectionNoSQLServerCheck()
                        Using ad As DbDataAdapter = Common.GetNewDataAdapter()
                            Using command As DbCommand = Common.GetNewCommand(String.Format("{0} {1}", join, noOwner), connection)
                                ad.SelectCommand = command
                                Try
                                    connection.Open()
                                Catch ex As Exception
                                    ErrorManagement.LogError(ex.ToString)
                                    DbExtensions.DatabaseState.CanConnect = False
                                    Return Nothing
                                End Try
                                ad.Fill(foundTable)
                            End Using
                        End Using
                    End Using
                End If
            Else
                ' The command is created from the transaction's connection and enlisted in the
                ' transaction so the lookup runs inside the caller's unit of work. Connection
                ' failures here are not caught and reach the caller.
                Dim selectCommand As DbCommand = transaction.Connection.CreateCommand
                selectCommand.CommandText = String.Format("{0} {1}", join, ownerIDAdmin)
                selectCommand.Parameters.Add(Common.CreateParameter("@Owner_ID", Enums.DbDataType.UniqueIdentifier, 16, "Owner_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
                selectCommand.Parameters.Add(Common.CreateParameter("@WorkStation", Enums.DbDataType.NVarChar, 255, "WorkStation", DataRowVersion.Current, False, Data.ParameterDirection.Input))
                selectCommand.Parameters.Add(Common.CreateParameter("@SoftwareName", Enums.DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, Data.ParameterDirection.Input))
                selectCommand.Parameters("@Owner_ID").Value = ownerID
                selectCommand.Parameters("@WorkStation").Value = machineName
                selectCommand.Parameters("@SoftwareName").Value = Valvivio.ApplicationSettings.ApplicationName
                selectCommand.Transaction = transaction
                Using ad As DbDataAdapter = Common.GetNewDataAdapter()
                    ad.SelectCommand = selectCommand
                    ad.Fill(foundTable)
                End Using
                'Try with a non owned version if we can't find a valid owned license
                If foundTable.Rows.Count = 0 Then
                    ' The same command object is reused for the fallback, keeping its now unused
                    ' parameters. The Transaction assignment is repeated before the second Fill.
                    selectCommand.CommandText = String.Format("{0} {1}", join, noOwner)
                    selectCommand.Transaction = transaction
                    Using ad As DbDataAdapter = Common.GetNewDataAdapter()
                        ad.SelectCommand = selectCommand
                        ad.Fill(foundTable)
                    End Using
                End If

            End If


            ' With TOP 1, foundTable has at most one row from each query, and the fallback runs
            ' only when the first query returned none. So Rows(0) is the single match.
            If foundTable.Rows.Count > 0 Then
                Dim id As Guid = CType(foundTable.Rows(0).Item("ID"), Guid)
                ' The lock keeps concurrent lookups from merging into the shared table at the same
                ' time. BeginLoadData suspends constraint checks and index upkeep during the
                ' merge.
                SyncLock table
                    table.BeginLoadData()
                    table.Merge(foundTable)
                    table.EndLoadData()
                End SyncLock
                ' Merge keeps or updates rows by primary key, and Find looks up by that key. The
                ' returned row is therefore the cached instance, and Claim changes it in place.
                row = table.Rows.Find(id)
            End If
            ' foundTable is only a staging copy, so it is released once its rows have been merged.
            foundTable.Dispose()

        End If

        Return row


    End Function

    ''' <summary>
    ''' Claims under the running application's name.
    ''' </summary>
    Shared Function Claim(ByVal row As DataRow, ByVal parentID As Guid, ByVal transaction As DbTransaction, ByVal licenseExMessage As String, ByVal machineName As String) As Boolean
        Return Claim(row, parentID, transaction, licenseExMessage, Valvivio.ApplicationSettings.ApplicationName, machineName)

    End Function


    ''' <summary>
    ''' Writes the claim for the row's ID inside the given transaction and returns True when a
    ''' database row was updated. transaction must not be Nothing, because its connection is used.
    ''' Example: a free row, parent P and machine M are stamped in memory and then written; if no
    ''' database row has that ID, the memory values are cleared again and the method returns False.
    ''' The caller commits or rolls back.
    ''' </summary>
    Shared Function Claim(ByVal row As DataRow, ByVal parentID As Guid, ByVal transaction As DbTransaction, ByVal licenseExMessage As String, ByVal applicationName As String, ByVal machineName As String) As Boolean
        'If new row assign as row will be out of date with db data
        If DbExtensions.DatabaseState.CanConnect AndAlso row IsNot Nothing Then
            ' The in-memory row is only stamped when it has no owner. A row that already has one
            ' keeps its memory values, while the UPDATE below still writes parentID and the new
            ' values to the database.
            If IsDBNull(row.Item("Owner_ID")) Then
                row.Item("Owner_ID") = parentID
                row.Item("WorkStation") = machineName
                row.Item("SoftwareName") = applicationName
                row.Item("DateAssigned") = Utils.ConvertDateToUTCDate(Now)
            End If
            Dim updateCommand As DbCommand = transaction.Connection.CreateCommand
            updateCommand.CommandText = "UPDATE AvailableLicenses SET    [Owner_ID] = @Owner_ID, [WorkStation] = @WorkStation, [SoftwareName] = @SoftwareName, [DateAssigned] = @DateAssigned WHERE  [ID] = @Original_ID "
            updateCommand.Parameters.Add(Common.CreateParameter("@Owner_ID", Enums.DbDataType.UniqueIdentifier, 16, "Owner_ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@WorkStation", Enums.DbDataType.NVarChar, 255, "WorkStation", DataRowVersion.Current, False, Data.ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@SoftwareName", Enums.DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, Data.ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, Data.ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@DateAssigned", Enums.DbDataType.DateTime, 8, "DateAssigned", DataRowVersion.Current, False, Data.ParameterDirection.Input))
            updateCommand.Parameters("@Owner_ID").Value = parentID
            updateCommand.Parameters("@WorkStation").Value = machineName
            updateCommand.Parameters("@SoftwareName").Value = applicationName
            ' Now is read again here, so the stored assignment date can differ slightly from the
            ' one stamped on the in-memory row.
            updateCommand.Parameters("@DateAssigned").Value = Utils.ConvertDateToUTCDate(Now)
            updateCommand.Parameters("@Original_ID").Value = row("ID")
            updateCommand.Transaction = transaction
            Try
                ' Zero affected rows means the ID no longer exists in the table. The memory values
                ' are reset so the cached row does not show a claim that was never stored.
                If updateCommand.ExecuteNonQuery() = 0 Then
                    row.Item("Owner_ID") = DBNull.Value
                    row.Item("WorkStation") = DBNull.Value
                    row.Item("SoftwareName") = DBNull.Value
                    row.Item("DateAssigned") = DBNull.Value
                    ' This exception is raised inside the Try, so the Catch below logs it and the
                    ' method returns False; it never reaches the caller.
                    Throw New NoLicensesAvailableException(licenseExMessage)
                Else
                    Return True
                End If
            Catch ex As Exception
                ' Every failure, including a database error from ExecuteNonQuery, is logged and
                ' turned into a False result.
                ErrorManagement.LogError(ex.ToString())
            End Try

        End If
        Return False
    End Function

    ''' <summary>
    ''' Clears the row's assignment columns in the database inside the caller's transaction. Nothing
    ''' arguments throw ArgumentNullException. The DataRow's own columns are not changed, so the
    ''' cached row still shows its old owner until it is reloaded.
    ''' </summary>
    Shared Function Release(ByVal row As DataRow, ByVal transaction As DbTransaction) As Boolean
        If row Is Nothing Then
            Throw New ArgumentNullException("row")
        End If
        If transaction Is Nothing Then
            Throw New ArgumentNullException("transaction")
        End If
        ' A Detached row is not part of any table, for example a row from Create that was never
        ' added. It returns False without touching the database.
        If row.RowState = DataRowState.Detached Then
            Return False
        End If
        Using updateCommand As DbCommand = Common.GetNewCommand("UPDATE AvailableLicenses SET    [Owner_ID] = null, [WorkStation] = null, [SoftwareName] = null, [DateAssigned] = null WHERE  [ID] = @Original_ID ", transaction.Connection)
            updateCommand.Parameters.Add(Common.CreateParameterWithValue("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", row("ID")))
            updateCommand.Transaction = transaction
            Try
                ' Zero affected rows, meaning no row with that ID exists, is reported as False
                ' rather than as an error.
                If updateCommand.ExecuteNonQuery() = 0 Then
                    Return False
                End If
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                Return False
            End Try
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Clears the assignment of every row with the login type codes, the same set as the login
    ''' group in GetAvailableLicense, in a single statement with no transaction. Neither the cached
    ''' table nor CanConnect is touched. An open failure, judged by Common.OpenConnection, returns
    ''' silently, and a query error is only logged.
    ''' </summary>
    Shared Sub ReleaseAll()
        Dim query As String = "UPDATE AvailableLicenses SET Owner_ID = NULL, WorkStation = NULL, " & _
            "SoftwareName = NULL, DateAssigned = NULL WHERE LicenseType IN (0, 1, 9, 10, 11)"
        Using connection As DbConnection = Common.GetNewConnectionNoSQLServerCheck()
            If Not Common.OpenConnection(connection) Then Return
            Try
                Using command As DbCommand = Common.GetNewCommand(query, connection)
                    command.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Release for callers without a transaction. It opens its own connection and transaction,
    ''' commits when the release updated a row and rolls back otherwise. It returns False without
    ''' trying when the database is marked unreachable.
    ''' </summary>
    Shared Function Release(ByVal row As DataRow) As Boolean
        If Not DbExtensions.DatabaseState.CanConnect Then Return False
        If row Is Nothing Then
            Throw New ArgumentNullException("row")
        End If
        If row.RowState = DataRowState.Detached Then
            Return False
        End If
        Using connection As DbConnection = Common.GetNewConnection()
            Try
                connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return False
            End Try
            ' The rollback on False only discards the work of a release that changed nothing or
            ' failed.
            Using transaction As DbTransaction = connection.BeginTransaction()
                If Release(row, transaction) Then
                    transaction.Commit()
                    Return True
                Else
                    transaction.Rollback()
                    Return False
                End If
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Hands the row to Common so that its pending changes are accepted.
    ''' </summary>
    Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub
    ''' <summary>
    ''' A Nothing row is ignored. Otherwise deletion is delegated to Common; if the row is later
    ''' saved through the adapter, its delete command only clears the assignment.
    ''' </summary>
    Shared Sub Delete(ByVal row As DataRow)
        If row Is Nothing Then Exit Sub
        Common.DeleteRow(row)
    End Sub

    ''' <summary>
    ''' New row shaped like the AvailableLicenses table, created by Common from the table name.
    ''' </summary>
    Shared Function Create() As DataRow

        Return Common.CreateRow(tableName)
    End Function

    ''' <summary>
    ''' Persists one row through the shared adapter within the given transaction. A Nothing row is
    ''' ignored.
    ''' </summary>
    Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        If row Is Nothing Then Exit Sub
        ' A detached row with no Original version has never been in a table, so it is added to the
        ' DataSet table first. That gives it the Added state the adapter needs to run the insert
        ' procedure.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            Common.ds.Tables(tableName).Rows.Add(row)
        End If
        Common.Save(row, theAdapter, transaction)

    End Sub

    ''' <summary>
    ''' Process-wide switch read by every later login lookup. It is not thread-bound, so a change
    ''' affects all callers.
    ''' </summary>
    Shared Property RecycleLogins() As Boolean
        Get
            Return _RecycleLogins
        End Get
        Set(ByVal value As Boolean)
            _RecycleLogins = value
        End Set
    End Property

End Class
End Namespace
