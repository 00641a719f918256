' Reads and writes the software registration row of the local database through provider-neutral
' ADO.NET types, and converts it to and from the client library's ExtendedRegistration. Reads go
' through GetSoftwareRegistrationData, which fills a clone of the shared schema table and maps its
' first row into a SoftwareRegistrationDetails. Writes run stored procedures stamped with the
' current ValvivioPrincipal's ID and the machine name. The shared DatabaseState.CanConnect flag
' links the methods: any failed Open clears it, and the read path and Update return early while it
' is False. The write paths can throw SecurityException when the thread principal is not a
' ValvivioPrincipal.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Security
Imports Valvivio.Enums
Imports Registration.PublicRegistration.Client.NetFramework

Namespace DAL
    Friend Class SoftwareRegistrationMetaData

        Private Shared theAdapter As DbDataAdapter
        ''' <summary>
        ''' Passed to the shared constructor to build the schema table below.
        ''' </summary>
        Private Shared tableName As String = "SoftwareRegistration"
        ''' <summary>
        ''' Schema-only template. Methods call Clone, which copies the columns but no rows, so each
        ''' call fills its own empty copy rather than loading rows into this shared instance.
        ''' </summary>
        Private Shared table As DataTable

        ''' <summary>
        ''' Runs once before any shared member is used, checking the database version before the
        ''' schema is loaded. If the load leaves the table with no columns, later calls retry
        ''' FillSchema and give up quietly when it returns False.
        ''' </summary>
        Shared Sub New()
            CheckDatabaseVersion()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Builds a fresh adapter on each call, and callers dispose it with Using. The shown
        ''' callers give only its select command a connection. Update builds its own command instead
        ''' of using the update command configured here.
        ''' </summary>
        Private Shared Function CreateSoftwareRegistrationAdapter() As DbDataAdapter
            Dim theAdapter As DbDataAdapter = GetNewDataAdapter()
            Dim theSelectCommand As DbCommand = GetNewCommand()
            Dim theUpdateCommand As DbCommand = GetNewCommand()
            Dim theDeleteCommand As DbCommand = GetNewCommand()

            'Forge select command...
            theSelectCommand.CommandText = "SELECT * FROM SoftwareRegistration "
            ' SELECT * takes whatever columns the table has. GetSoftwareRegistrationData and
            ' Update then read columns by name, so renaming a column breaks them at run time
            ' rather than at compile time.
            theAdapter.SelectCommand = theSelectCommand

            'Forge update command...
            theUpdateCommand.CommandText = "UpdateSoftwareRegistration"
            theUpdateCommand.CommandType = CommandType.StoredProcedure
            ' Each parameter is bound to the source column of the same name and to its Current row
            ' version, so an adapter-driven update would send a row's edited values.
            theUpdateCommand.Parameters.Add(CreateParameter("@Registration_Account_ID", DbDataType.UniqueIdentifier, 16, "Registration_Account_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theUpdateCommand.Parameters.Add(CreateParameter("@Registration_Registration_ID", DbDataType.UniqueIdentifier, 16, "Registration_Registration_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theUpdateCommand.Parameters.Add(CreateParameter("@Registration_Registrant_ID", DbDataType.UniqueIdentifier, 16, "Registration_Registrant_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theUpdateCommand.Parameters.Add(CreateParameter("@Registration_Registrant_ContactID", DbDataType.UniqueIdentifier, 16, "Registration_Registrant_ContactID", DataRowVersion.Current, False, ParameterDirection.Input))
            theUpdateCommand.Parameters.Add(CreateParameter("@Registration_Registrant_AddressID", DbDataType.UniqueIdentifier, 16, "Registration_Registrant_AddressID", DataRowVersion.Current, False, ParameterDirection.Input))
            theUpdateCommand.Parameters.Add(CreateParameter("@Registration_Version_ID", DbDataType.UniqueIdentifier, 16, "Registration_Version_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theUpdateCommand.Parameters.Add(CreateParameter("@OperatingSystem_ID", DbDataType.UniqueIdentifier, 16, "OperatingSystem_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theUpdateCommand.Parameters.Add(CreateParameter("@DateRegistered", DbDataType.DateTime, 8, "DateRegistered", DataRowVersion.Current, False, ParameterDirection.Input))
            theUpdateCommand.Parameters.Add(CreateParameter("@RegistrationKey", DbDataType.NVarChar, 200, "RegistrationKey", DataRowVersion.Current, False, ParameterDirection.Input))
            theUpdateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            theUpdateCommand.Parameters.Add(CreateParameter("@WorkStation", DbDataType.NVarChar, 50, "WorkStation", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.UpdateCommand = theUpdateCommand

            'Forge delete command...
            theDeleteCommand.CommandText = "DeleteSoftwareRegistration"
            theDeleteCommand.Parameters.Add(CreateParameter("@WorkStation", DbDataType.NVarChar, 50, "WorkStation", DataRowVersion.Current, False, ParameterDirection.Input))
            theDeleteCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.DeleteCommand = theDeleteCommand

            Return theAdapter

        End Function

        ''' <summary>
        ''' Returns Nothing whenever GetSoftwareRegistrationData does: no connection, no schema, a
        ''' failed Open, or no stored row. Nullable account and registration IDs pass through
        ''' GetValueOrDefault, so a missing ID becomes its type's default value rather than Nothing.
        ''' </summary>
        Public Shared Function GetSoftwareExtendedRegistrationData() As ExtendedRegistration
            Dim result As ExtendedRegistration = Nothing
            Dim softwareRegistrationData As SoftwareRegistrationDetails = SoftwareRegistrationMetaData.GetSoftwareRegistrationData
            If softwareRegistrationData IsNot Nothing Then
                result = New ExtendedRegistration
                result.Registration = New Registration.PublicRegistration.Client.NetFramework.Registration
                With result.Registration
                    .BrandID = softwareRegistrationData.RegistrationBrandID
                    .ProductID = softwareRegistrationData.RegistrationProductID
                    .VersionID = softwareRegistrationData.RegistrationVersionID
                    .AccountID = softwareRegistrationData.RegistrationAccountID.GetValueOrDefault
                    .Id = softwareRegistrationData.RegistrationID.GetValueOrDefault
                    .OperatingSystemId = softwareRegistrationData.OperatingSystemID
                End With

                ' Registrant is assigned only when a registrant ID is stored. Its address and
                ' contact IDs are copied as they are, Nothing included.
                If softwareRegistrationData.RegistrantID.HasValue Then
                    result.Registrant = New Registrant
                    With result.Registrant
                        .Id = softwareRegistrationData.RegistrantID.GetValueOrDefault
                        .AddressID = softwareRegistrationData.RegistrantAddressID
                        .ContactID = softwareRegistrationData.RegistrantContactID
                    End With

                End If

                ' The account object is attached only when an account ID exists. For example, a
                ' row with both account and registrant IDs sets Account.Id and
                ' Account.RegistrantId, while a row with an account ID but no registrant ID sets
                ' only Account.Id.
                If softwareRegistrationData.RegistrationAccountID.HasValue Then
                    With result
                        .Registration.Account = New RegistrationAccountBase
                        With .Registration.Account
                            .Id = softwareRegistrationData.RegistrationAccountID.GetValueOrDefault
                            If softwareRegistrationData.RegistrantID.HasValue Then
                                .RegistrantId = softwareRegistrationData.RegistrantID
                            End If
                        End With

                    End With

                End If

            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns Nothing when CanConnect is False, when the schema cannot be loaded, when Open
        ''' fails, or when the query returns no rows. Otherwise it returns the first row mapped into
        ''' a new details object.
        ''' </summary>
        Public Shared Function GetSoftwareRegistrationData() As SoftwareRegistrationDetails
            Dim result As SoftwareRegistrationDetails = Nothing
            ' Short-circuits once an earlier Open anywhere in this class has failed.
            If Not DatabaseState.CanConnect Then Return Nothing
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return Nothing
                End If
            End If

            ' The clone is disposed at End Using. Every value is copied into result before then,
            ' so the returned object holds no reference to the DataTable.
            Using dt = table.Clone
                Using theConnection As DbConnection = GetNewConnection()
                    Try
                        theConnection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        ' Clearing the shared flag makes later reads and Update return at once
                        ' instead of trying to connect again.
                        DatabaseState.CanConnect = False
                        Return Nothing
                    End Try

                    Using theAdapter = CreateSoftwareRegistrationAdapter()
                        theAdapter.SelectCommand.Connection = theConnection
                        ' Uses the shared default timeout for this read. The stored-procedure
                        ' commands in this class set no timeout of their own.
                        theAdapter.SelectCommand.CommandTimeout = Valvivio.DAL.Common.DefaultCommandTimeout
                        ' BeginLoadData suspends notifications, index maintenance and constraints
                        ' while Fill adds rows. EndLoadData turns them back on and throws if the
                        ' loaded rows break a constraint.
                        dt.BeginLoadData()
                        theAdapter.Fill(dt)
                        dt.EndLoadData()
                    End Using

                End Using
                ' The connection is already closed at this point, and the loaded rows stay in dt.
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        ' Only the first row is mapped, and any further rows are ignored.
                        Dim row As DataRow = dt.Rows(0)
                        result = New SoftwareRegistrationDetails
                        With result
                            ' Each DBNull becomes Nothing, so an unset column reaches the details
                            ' object as Nothing rather than DBNull.Value. The Is Nothing checks in
                            ' Update rely on this.
                            .DateRegistered = If(IsDBNull(row.Item("DateRegistered")), Nothing, row.Item("DateRegistered"))
                            .LastUpdate = If(IsDBNull(row.Item("LastUpdate")), Nothing, row.Item("LastUpdate"))
                            .LastUpdateBy = If(IsDBNull(row.Item("LastUpdateBy")), Nothing, row.Item("LastUpdateBy"))

                            .RegistrationKey = If(IsDBNull(row.Item("RegistrationKey")), Nothing, row.Item("RegistrationKey"))

                            .RegistrationAccountID = If(IsDBNull(row.Item("Registration_Account_ID")), Nothing, row.Item("Registration_Account_ID"))
                            .RegistrationID = If(IsDBNull(row.Item("Registration_Registration_ID")), Nothing, row.Item("Registration_Registration_ID"))
                            .RegistrantID = If(IsDBNull(row.Item("Registration_Registrant_ID")), Nothing, row.Item("Registration_Registrant_ID"))
                            .RegistrantContactID = If(IsDBNull(row.Item("Registration_Registrant_ContactID")), Nothing, row.Item("Registration_Registrant_ContactID"))
                            .RegistrantAddressID = If(IsDBNull(row.Item("Registration_Registrant_AddressID")), Nothing, row.Item("Registration_Registrant_AddressID"))
                            .RegistrationBrandID = If(IsDBNull(row.Item("Registration_Brand_ID")), Nothing, row.Item("Registration_Brand_ID"))
                            .RegistrationProductID = If(IsDBNull(row.Item("Registration_Product_ID")), Nothing, row.Item("Registration_Product_ID"))
                            .RegistrationVersionID = If(IsDBNull(row.Item("Registration_Version_ID")), Nothing, row.Item("Registration_Version_ID"))
                            .OperatingSystemID = If(IsDBNull(row.Item("OperatingSystem_ID")), Nothing, row.Item("OperatingSystem_ID"))

                        End With
                    End If
                End If
            End Using
            Return result
        End Function


        ''' <summary>
        ''' Copies only the registrant, registration, version and account IDs, so every other field
        ''' starts as Nothing. DateRegistered is set to the current UTC time on every call. Update
        ''' fills only fields that are Nothing, so each call through this overload replaces the
        ''' stored registration date.
        ''' </summary>
        Public Shared Sub Update(extendedRegistration As ExtendedRegistration)
            Dim registrationDetails = New SoftwareRegistrationDetails
            With registrationDetails
                ' The null-conditional operator leaves all three IDs Nothing when Registrant is
                ' Nothing. Update does not fill registrant IDs from the stored row, so they are
                ' then sent as DBNull.
                .RegistrantID = extendedRegistration.Registrant?.Id
                .RegistrantContactID = extendedRegistration.Registrant?.ContactID
                .RegistrantAddressID = extendedRegistration.Registrant?.AddressID
                ' When Registration is Nothing, these three IDs stay Nothing, and Update then
                ' takes them from the stored row if it has them.
                .RegistrationID = extendedRegistration.Registration?.Id
                .RegistrationVersionID = extendedRegistration.Registration?.VersionID
                .RegistrationAccountID = extendedRegistration.Registration?.AccountID
                .DateRegistered = DateTime.UtcNow
            End With
            Update(registrationDetails)
        End Sub

        ''' <summary>
        ''' Merges the caller's values with the stored row, then writes through
        ''' UpdateSoftwareRegistration on a second connection. The details object is changed in
        ''' place: brand, product, version, date, account and registration ID are filled from the
        ''' row where the caller left them Nothing. Registrant IDs, operating system and key are
        ''' never filled, so leaving them Nothing sends DBNull.
        ''' </summary>
        Public Shared Sub Update(softwareRegistrationDetails As SoftwareRegistrationDetails)

            If Not DatabaseState.CanConnect Then Return
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return
                End If
            End If

            ' Checked only after the connection and schema checks. With no connection the call
            ' returns quietly without requiring a principal. Otherwise a missing ValvivioPrincipal
            ' throws SecurityException before anything is read or written.
            Dim currentPrincipal As Global.Valvivio.ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
            If currentPrincipal Is Nothing Then
                Throw New SecurityException
            End If

            ' Read before any database work, so LastUpdateBy records the principal that called
            ' this method.
            Dim currentId = currentPrincipal.ID

            Using dt = table.Clone

                Using theConnection As DbConnection = GetNewConnection()
                    Try
                        theConnection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return
                    End Try

                    Using theAdapter = CreateSoftwareRegistrationAdapter()
                        theAdapter.SelectCommand.Connection = theConnection
                        theAdapter.SelectCommand.CommandTimeout = Valvivio.DAL.Common.DefaultCommandTimeout
                        dt.BeginLoadData()
                        theAdapter.Fill(dt)
                        dt.EndLoadData()
                    End Using
                End Using

                'If dt is empty they we have nothing to do
                If Not dt Is Nothing Then
                    ' With no stored row nothing is merged, and the procedure receives only the
                    ' caller's values.
                    If dt.Rows.Count > 0 Then
                        Dim row As DataRow = dt.Rows(0)
                        ' The caller's values win, and a stored value is used only when the caller
                        ' left the field Nothing. For example, if the caller passes VersionID as
                        ' Nothing and the row holds a version ID, that stored ID is sent. If the
                        ' caller passes its own version ID, the row's value is ignored.
                        If softwareRegistrationDetails.RegistrationBrandID Is Nothing AndAlso Not IsDBNull(row("Registration_Brand_ID")) Then
                            softwareRegistrationDetails.RegistrationBrandID = row("Registration_Brand_ID")
                        End If
                        If softwareRegistrationDetails.RegistrationProductID Is Nothing AndAlso Not IsDBNull(row("Registration_Product_ID")) Then
                            softwareRegistrationDetails.RegistrationProductID = row("Registration_Product_ID")
                        End If
                        If softwareRegistrationDetails.RegistrationVersionID Is Nothing AndAlso Not IsDBNull(row("Registration_Version_ID")) Then
                            softwareRegistrationDetails.RegistrationVersionID = row("Registration_Version_ID")
                        End If
                        If softwareRegistrationDetails.DateRegistered Is Nothing AndAlso Not IsDBNull(row("DateRegistered")) Then
                            softwareRegistrationDetails.DateRegistered = row("DateRegistered")
                        End If
                        If softwareRegistrationDetails.RegistrationAccountID Is Nothing AndAlso
                           Not IsDBNull(row("Registration_Account_ID")) Then
                            softwareRegistrationDetails.RegistrationAccountID = row("Registration_Account_ID")
                        End If
                        If softwareRegistrationDetails.RegistrationID Is Nothing AndAlso
                           Not IsDBNull(row("Registration_Registration_ID")) Then
                            softwareRegistrationDetails.RegistrationID = row("Registration_Registration_ID")
                        End If
                    End If

                End If

                ' The read connection is already disposed. A second connection is opened for the
                ' write, and a failure here also clears CanConnect and returns without writing.
                Using theConnection As DbConnection = GetNewConnection()
                    Try
                        theConnection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return
                    End Try

                    Using theCommand As DbCommand = GetNewCommand()
                        theCommand.CommandText = "UpdateSoftwareRegistration"
                        theCommand.CommandType = CommandType.StoredProcedure

                        theCommand.Parameters.Add(CreateParameterWithValue("@Registration_Account_ID", DbDataType.UniqueIdentifier, 16, "Registration_Account_ID"))
                        theCommand.Parameters.Add(CreateParameter("@Registration_Registration_ID", DbDataType.UniqueIdentifier, 16, "Registration_Registration_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                        theCommand.Parameters.Add(CreateParameter("@Registration_Registrant_ID", DbDataType.UniqueIdentifier, 16, "Registration_Registrant_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                        theCommand.Parameters.Add(CreateParameter("@Registration_Registrant_ContactID", DbDataType.UniqueIdentifier, 16, "Registration_Registrant_ContactID", DataRowVersion.Current, False, ParameterDirection.Input))
                        theCommand.Parameters.Add(CreateParameter("@Registration_Registrant_AddressID", DbDataType.UniqueIdentifier, 16, "Registration_Registrant_AddressID", DataRowVersion.Current, False, ParameterDirection.Input))
                        theCommand.Parameters.Add(CreateParameter("@Registration_Version_ID", DbDataType.UniqueIdentifier, 16, "Registration_Version_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                        theCommand.Parameters.Add(CreateParameter("@OperatingSystem_ID", DbDataType.UniqueIdentifier, 16, "OperatingSystem_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                        theCommand.Parameters.Add(CreateParameter("@DateRegistered", DbDataType.DateTime, 8, "DateRegistered", DataRowVersion.Current, False, ParameterDirection.Input))
                        theCommand.Parameters.Add(CreateParameter("@RegistrationKey", DbDataType.NVarChar, 200, "RegistrationKey", DataRowVersion.Current, False, ParameterDirection.Input))
                        theCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
                        theCommand.Parameters.Add(CreateParameter("@Workstation", DbDataType.NVarChar, 50, "WorkStation", DataRowVersion.Current, False, ParameterDirection.Input))

                        ' Nothing maps to DBNull.Value. CObj boxes the value so that both branches
                        ' of If have the type Object.
                        theCommand.Parameters("@Registration_Account_ID").Value = If(softwareRegistrationDetails.RegistrationAccountID Is Nothing, DBNull.Value, CObj(softwareRegistrationDetails.RegistrationAccountID))
                        theCommand.Parameters("@Registration_Registration_ID").Value = If(softwareRegistrationDetails.RegistrationID Is Nothing, DBNull.Value, CObj(softwareRegistrationDetails.RegistrationID))
                        theCommand.Parameters("@Registration_Registrant_ID").Value = If(softwareRegistrationDetails.RegistrantID Is Nothing, DBNull.Value, CObj(softwareRegistrationDetails.RegistrantID))
                        theCommand.Parameters("@Registration_Registrant_ContactID").Value = If(softwareRegistrationDetails.RegistrantContactID Is Nothing, DBNull.Value, CObj(softwareRegistrationDetails.RegistrantContactID))
                        theCommand.Parameters("@Registration_Registrant_AddressID").Value = If(softwareRegistrationDetails.RegistrantAddressID Is Nothing, DBNull.Value, CObj(softwareRegistrationDetails.RegistrantAddressID))
                        theCommand.Parameters("@Registration_Version_ID").Value = If(softwareRegistrationDetails.RegistrationVersionID Is Nothing, DBNull.Value, CObj(softwareRegistrationDetails.RegistrationVersionID))
                        theCommand.Parameters("@OperatingSystem_ID").Value = If(softwareRegistrationDetails.OperatingSystemID Is Nothing, DBNull.Value, CObj(softwareRegistrationDetails.OperatingSystemID))
                        theCommand.Parameters("@DateRegistered").Value = If(softwareRegistrationDetails.DateRegistered Is Nothing, DBNull.Value, CObj(softwareRegistrationDetails.DateRegistered))
                        ' Both Nothing and an empty key are stored as DBNull.
                        theCommand.Parameters("@RegistrationKey").Value = If(String.IsNullOrEmpty(softwareRegistrationDetails.RegistrationKey), DBNull.Value, CObj(softwareRegistrationDetails.RegistrationKey))
                        ' The audit values come from the principal read earlier and from the
                        ' machine name. The LastUpdateBy field of the details object is not used.
                        theCommand.Parameters("@LastUpdateBy").Value = currentId
                        theCommand.Parameters("@WorkStation").Value = Environment.MachineName
                        theCommand.Connection = theConnection
                        ' Exceptions from the procedure are not caught here. They reach the caller
                        ' after Using disposes the command, the connection and the table.
                        theCommand.ExecuteNonQuery()
                    End Using

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs ClearRegistrationMachineCode, stamped with the principal ID and the machine name.
        ''' It does not check CanConnect first, so it tries to connect even after an earlier
        ''' failure. Apart from the SecurityException thrown before the Try blocks, no failure
        ''' reaches the caller. Open failures are logged and clear CanConnect, procedure errors are
        ''' logged, and the outer Try discards anything else.
        ''' </summary>
        Public Shared Sub ClearRegistrationMachineCode()
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return
                End If
            End If

            Dim currentPrincipal As Global.Valvivio.ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
            If currentPrincipal Is Nothing Then
                Throw New SecurityException
            End If

            Dim currentId = currentPrincipal.ID

            Try
                Using oConn As DbConnection = GetNewConnection()
                    Try
                        oConn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return
                    End Try

                    Try
                        Using myCmd As DbCommand = GetNewCommand()
                            myCmd.CommandText = "ClearRegistrationMachineCode"
                            myCmd.CommandType = CommandType.StoredProcedure
                            myCmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
                            myCmd.Parameters("@LastUpdateBy").Value = currentId
                            ' This Workstation parameter is given its value as it is created, with
                            ' a length of 255. The Update path declares the same parameter with a
                            ' length of 50.
                            myCmd.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, Environment.MachineName))

                            myCmd.Connection = oConn
                            myCmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                    End Try

                End Using
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing when disconnected or when the schema cannot be loaded, and String.Empty
        ''' when no registration row is read. Otherwise it returns the stored key, which is itself
        ''' Nothing when the column held DBNull. Callers can therefore tell these three cases apart.
        ''' </summary>
        Public Shared Function GetRegistrationMachineCode() As String
            If Not DatabaseState.CanConnect Then Return Nothing
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return Nothing
                End If
            End If
            Dim softwareRegistrationData As SoftwareRegistrationDetails = SoftwareRegistrationMetaData.GetSoftwareRegistrationData
            Dim result As String = String.Empty

            If softwareRegistrationData IsNot Nothing Then
                result = softwareRegistrationData.RegistrationKey
            End If
            ' Assigning to the function name sets the value returned when End Function is reached.
            GetRegistrationMachineCode = result

        End Function

        ''' <summary>
        ''' Stores machineKey through UpdateRegistrationKey and returns it. Returns String.Empty
        ''' when the schema cannot be loaded, when Open fails, or when the procedure reports zero
        ''' affected rows. Like ClearRegistrationMachineCode, it skips the CanConnect check, and of
        ''' its failures only the SecurityException reaches the caller.
        ''' </summary>
        Public Shared Function UpdateRegistrationMachineCode(machineKey As String) As String
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return String.Empty
                End If
            End If

            Dim currentPrincipal As Global.Valvivio.ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
            If currentPrincipal Is Nothing Then
                Throw New SecurityException
            End If

            Dim currentId = currentPrincipal.ID

            Try
                Using oConn As DbConnection = GetNewConnection()
                    Try
                        oConn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return String.Empty
                    End Try

                    Try
                        Using cmd As DbCommand = GetNewCommand()
                            cmd.CommandText = "UpdateRegistrationKey"
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.Parameters.Add(CreateParameter("@RegistrationKey", DbDataType.NVarChar, 200, "RegistrationKey", DataRowVersion.Current, False, ParameterDirection.Input))
                            ' A key that is Nothing or empty is written as DBNull.
                            cmd.Parameters("@RegistrationKey").Value = If(String.IsNullOrEmpty(machineKey), DBNull.Value, CObj(machineKey))
                            cmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
                            cmd.Parameters("@LastUpdateBy").Value = currentId

                            cmd.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, Environment.MachineName))

                            cmd.Connection = oConn
                            ' ExecuteNonQuery returns the number of affected rows, and a count of
                            ' 0 is reported to the caller as String.Empty.
                            If cmd.ExecuteNonQuery() = 0 Then
                                Return String.Empty
                            End If
                        End Using
                    Catch ex As Exception
                        ' A procedure exception is logged and then swallowed.
                        ErrorManagement.LogError(ex.ToString())
                    End Try

                End Using
            Catch ex As Exception
            End Try
            ' This line is reached when the procedure reported changed rows, and also after an
            ' exception was logged and swallowed above.
            Return machineKey
        End Function
    End Class

End Namespace
