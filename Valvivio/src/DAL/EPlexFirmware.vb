' Reads, inserts and deletes E-Plex firmware records, moving values between Valvivio.EPlexFirmware
' objects and command parameters. Each public method opens its own connection, takes a fresh
' command from one of the private builders, sets parameter values by name from the object, and
' runs it. Errors raised while a command executes are logged through ErrorManagement rather than
' rethrown, so callers see an empty sequence, zero rows or False instead. Selection queries the
' table directly, filtered on the legacy flag, while writes call stored procedures.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

Friend Class EPlexFirmware
    ''' <summary>
    ''' Spliced into the select text by String.Format rather than bound as a parameter, so changing
    ''' it changes the SQL itself.
    ''' </summary>
    Private Shared tableName As String = "EPlex_Firmware"

#Region "Table Commands"

    Private Shared Function GetSelectCommand() As DbCommand
        Dim cmd As DbCommand = Common.GetNewCommand()
        ' The bit filter means one call returns either the legacy rows or the non-legacy rows,
        ' never both together.
        cmd.CommandText = String.Format("SELECT * FROM {0} WHERE IsLegacy = @IsLegacy", tableName)

        ' No value is set here; GetFirmware assigns it by the name "@IsLegacy", so both places
        ' must use the same name.
        cmd.Parameters.Add(Common.CreateParameter("@IsLegacy", DbDataType.Bit, 1, "IsLegacy", DataRowVersion.Current, False, ParameterDirection.Input))

        Return cmd
    End Function

    Private Shared Function GetInsertCommand() As DbCommand
        Dim cmd As DbCommand = Common.GetNewCommand()
        ' The parameter names below must match those the stored procedure declares, and the public
        ' methods look them up by these same names.
        cmd.CommandText = "InsertEPlexFirmware"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add(Common.CreateParameter("@FirmwareFamilyID", DbDataType.Int, 4, "FirmwareFamilyID", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(Common.CreateParameter("@FirmwareName", DbDataType.NVarChar, 50, "FirmwareName", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(Common.CreateParameter("@FirmwareTypeID", DbDataType.Int, 4, "FirmwareTypeID", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(Common.CreateParameter("@FirmwareVersion", DbDataType.NVarChar, 20, "FirmwareVersion", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(Common.CreateParameter("@FirmwareFile", DbDataType.Image, -1, "FirmwareFile", DataRowVersion.Current, False, ParameterDirection.Input))
        cmd.Parameters.Add(Common.CreateParameter("@IsLegacy", DbDataType.Bit, 1, "IsLegacy", DataRowVersion.Current, False, ParameterDirection.Input))

        Return cmd
    End Function

    Private Shared Function GetDeleteCommand() As DbCommand
        Dim cmd As DbCommand = Common.GetNewCommand()
        cmd.CommandText = "DeleteEPlexFirmware"
        cmd.CommandType = CommandType.StoredProcedure

        ' The row to delete is chosen by family, type and legacy flag alone; name, version and
        ' file are not sent to the procedure.
        cmd.Parameters.Add(Common.CreateParameterWithValue("@FirmwareFamilyID", DbDataType.Int, 4, "FirmwareFamilyID", DataRowVersion.Original))
        cmd.Parameters.Add(Common.CreateParameterWithValue("@FirmwareTypeID", DbDataType.Int, 4, "FirmwareTypeID", DataRowVersion.Original))
        cmd.Parameters.Add(Common.CreateParameterWithValue("@IsLegacy", DbDataType.Bit, 1, "IsLegacy", DataRowVersion.Original))

        Return cmd
    End Function

#End Region

    Public Shared Function GetFirmware(Legacy As Boolean) As IEnumerable(Of Valvivio.EPlexFirmware)
        Dim tbl As New DataTable

        ' The Using disposes both connection and command on every path, including when the
        ' connection fails to open.
        Using conn As DbConnection = Common.GetNewConnection(), cmd As DbCommand = GetSelectCommand()
            cmd.Connection = conn
            cmd.Parameters("@IsLegacy").Value = Legacy

            ' If opening fails, nothing is queried and the table stays empty, so the result is an
            ' empty sequence that looks the same as having no matching rows.
            If Common.OpenConnection(conn) Then
                Try
                    Using reader As DbDataReader = cmd.ExecuteReader()
                        tbl.Load(reader)
                        reader.Close()
                    End Using
                Catch ex As Exception
                    ErrorManagement.LogError(String.Format("Error getting E-Plex firmware files.{0}{1}", Environment.NewLine, ex.ToString()))
                End Try
            End If
        End Using

        ' The LINQ query is deferred: a new EPlexFirmware is built from each DataRow every time
        ' the result is enumerated, working on the already loaded table after the connection has
        ' closed.
        Return From row As DataRow In tbl.AsEnumerable() Select New Valvivio.EPlexFirmware(row)
    End Function

    ''' <summary>
    ''' Returns whatever ExecuteNonQuery reports, or 0 when the connection does not open or
    ''' execution throws.
    ''' </summary>
    Public Shared Function InsertFirmware(firm As Valvivio.EPlexFirmware) As Integer
        Dim rowsAffected As Integer = 0

        Using conn As DbConnection = Common.GetNewConnection(), cmd As DbCommand = GetInsertCommand()
            cmd.Connection = conn
            cmd.Parameters("@FirmwareFamilyID").Value = firm.Family
            cmd.Parameters("@FirmwareName").Value = firm.Name
            cmd.Parameters("@FirmwareTypeID").Value = firm.FirmwareType
            cmd.Parameters("@FirmwareVersion").Value = firm.Version
            cmd.Parameters("@FirmwareFile").Value = firm.Data
            cmd.Parameters("@IsLegacy").Value = firm.IsLegacy

            If Common.OpenConnection(conn) Then
                Try
                    rowsAffected = cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ErrorManagement.LogError(String.Format("Error inserting E-Plex firmware file.{0}{1}", Environment.NewLine, ex.ToString()))
                End Try
            End If
        End Using

        Return rowsAffected
    End Function

    ''' <summary>
    ''' Follows the same open, execute and log pattern as InsertFirmware, returning 0 on any logged
    ''' failure.
    ''' </summary>
    Public Shared Function DeleteFirmware(firm As Valvivio.EPlexFirmware) As Integer
        Dim rowsAffected As Integer = 0

        Using conn As DbConnection = Common.GetNewConnection(), cmd As DbCommand = GetDeleteCommand()
            cmd.Connection = conn
            cmd.Parameters("@FirmwareFamilyID").Value = firm.Family
            cmd.Parameters("@FirmwareTypeID").Value = firm.FirmwareType
            cmd.Parameters("@IsLegacy").Value = firm.IsLegacy

            If Common.OpenConnection(conn) Then
                Try
                    rowsAffected = cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ErrorManagement.LogError(String.Format("Error delete E-Plex firmware file.{0}{1}", Environment.NewLine, ex.ToString()))
                End Try
            End If
        End Using

        Return rowsAffected
    End Function

#Region "Legacy API"

    ''' <summary>
    ''' Declared without an As clause, so the Boolean result is returned as Object.
    ''' </summary>
    Public Shared Function LegacyInsertFirmware(firmware As Valvivio.EPlexFirmware)
        Dim success As Boolean = False

        Try
            Using MyConnection As DbConnection = Common.GetNewConnection()
                ' Unlike the methods above, opening is not checked through Common.OpenConnection;
                ' a failure throws and is handled by the outer Catch, giving False.
                MyConnection.Open()

                Using cmdSearch As DbCommand = Common.GetNewCommand("spInsertFirmwareFile", MyConnection)
                    cmdSearch.CommandType = CommandType.StoredProcedure
                    ' Values are bound when each parameter is created, and no IsLegacy parameter
                    ' is sent to this procedure.
                    cmdSearch.Parameters.Add(Common.CreateParameterWithValue("@FirmwareName", DbDataType.NVarChar, 50, firmware.Name))
                    cmdSearch.Parameters.Add(Common.CreateParameterWithValue("@FirmwareFamilyID", DbDataType.Int, 4, firmware.Family))
                    cmdSearch.Parameters.Add(Common.CreateParameterWithValue("@FirmwareTypeID", DbDataType.Int, 4, firmware.FirmwareType))
                    cmdSearch.Parameters.Add(Common.CreateParameterWithValue("@FirmwareVersion", DbDataType.NVarChar, 50, firmware.Version))
                    cmdSearch.Parameters.Add(Common.CreateParameterWithValue("@FirmwareFile", DbDataType.Image, -1, firmware.Data))
                    cmdSearch.ExecuteNonQuery()
                End Using

                MyConnection.Close()
            End Using

            ' Reached only when opening, executing and closing all finished without an exception.
            success = True

        Catch sqlEx As SqlClient.SqlException
            ' SqlException is caught ahead of the general handler, but both write the exception
            ' text and its stack trace, each followed by a newline.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, sqlEx.ToString, sqlEx.StackTrace))
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try

        Return success
    End Function

#End Region

End Class

End Namespace
