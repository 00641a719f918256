' Maintains the AURORA SQL Server database for the application: SMO backups and restores, purges
' of alarms, system logs, visits and other tables, shrink and reindex runs, status and size
' queries, and a read-only login. Every member is Shared, and most open their own connection from
' GetNewConnection, return early when the shared DatabaseState.CanConnect flag is False, and clear
' that flag when opening fails, so later calls skip the server until the flag is set again.
' Outcomes go to SystemTransaction.InsertNew and errors to ErrorManagement.LogError. Stored times
' are UTC and are converted with ConvertDateToUTCDate and ConvertDateFromUTCDate. The selective
' Purge drives PurgeSystemLog, ShrinkUsingSQL and PurgePersonLastSeen in a fixed order.
Imports System.Data.Common
Imports Valvivio.Cryptography
Imports Microsoft.SqlServer.Management.Smo
Imports System.Text
Imports Valvivio.Enums
Imports System.Security.Cryptography
Imports System.Drawing

Namespace DAL
Friend Class DatabaseMaintenance

	'The GUID ID for the scheduled task and last run info for the one running "by hand" from the MDI menu
	Public Shared ManualBackupID As Guid = New Guid("dbdbdbdb-0000-0000-0000-0000dbdbdbdb")

#Region "Backup"

	''' <summary>
	''' Looks in the server's configured BackupDirectory for a backup whose name encodes the current
	''' local minute, so a match is found only during the minute the file name carries; for example,
	''' at 09:05 the name ends in "0905.kad".
	''' </summary>
	Friend Shared Function BackupFileExists() As Boolean

		'***************************************************************************************************
		'Purpose:	Determine if database backup file exists
		'Inputs:	None
		'Returns:	Boolean
		'***************************************************************************************************

		Dim fileEnding As String = String.Format("Aurora Database Full Backup {0:D2}-{1:D2}-{2:D2} {3:D2}{4:D2}.kad", Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute)

		' GetSQLServer is called afresh here, so the check uses whatever BackupDirectory the
		' server reports at that moment, which BackupDatabase changes while a backup to a custom
		' location runs.
		If System.IO.File.Exists(CStr(GetSQLServer.Properties("BackupDirectory").Value & "\" & fileEnding)) Then
			Return True
		Else
			Return False
		End If

	End Function

	''' <summary>
	''' Writes a full backup of AURORA to a .kad file and hands the file name and target folder back
	''' through the ByRef parameters. The folder comes from GetDatabaseBackupLocation, and the
	''' server's own BackupDirectory is the fallback. Otherwise that directory is repointed for the
	''' duration of the backup and restored in Finally. A manual run also stamps the last-run row
	''' keyed by ManualBackupID.
	''' </summary>
	Friend Shared Sub BackupDatabase(ByRef backupPath As String, ByRef backupFile As String, Optional manualBackup As Boolean = False)

		'AUR-431 fix naming of DB backup file
		backupFile = String.Format("Aurora Database Full Backup {0}-{1:D2}-{2:D2} {3:D2}{4:D2}.kad", Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute)

		' One SMO Server object is kept for the whole method, so the BackupDirectory change and
		' its reset in Finally go through the same instance.
		Dim sqlServer As Server = GetSQLServer()

		' get existing path on the SQL server for reset
		Dim originalSQLBackupPath = sqlServer.Properties("BackupDirectory").Value

		' get path to save the DB
		backupPath = GetDatabaseBackupLocation()

		' Stays False unless the server's BackupDirectory is changed below; Finally reads it to
		' decide whether to put the original value back.
		Dim needToResetBackupPath As Boolean
		' The backup device below is given only a file name, which SQL Server resolves against its
		' BackupDirectory, so the wanted folder is written into that server property with Alter()
		' instead of into the file name. When no location came back, the caller is told the
		' server's current directory instead.
		If backupPath Is String.Empty Then
			backupPath = sqlServer.Properties("BackupDirectory").Value

		Else
			needToResetBackupPath = True
			' Set the new DB backup location on the alter SQL server and save the change
			sqlServer.Properties("BackupDirectory").Value = backupPath
			sqlServer.Alter()
		End If

		Dim dbAurora As Database
		dbAurora = sqlServer.Databases("AURORA")

		Dim dbBackup As New Backup

		' Action Database with Incremental False produces a full backup, not a differential one.
		dbBackup.Action = BackupActionType.Database

		dbBackup.Database = "AURORA"
		' The backup set name repeats the file name: the fixed prefix, the date and a four-digit
		' hour-minute stamp, such as "0905" for 09:05.
		dbBackup.BackupSetName = backupFile
		dbBackup.Incremental = False
		dbBackup.Initialize = True
		'This ensures that when the new backup is formed if an old version of the database 
		' exists in the backup file it will be replaced and that ONLY the most recent backup
		' exists in the file not including previous backups in the same file.
		dbBackup.Devices.AddDevice(backupFile, Microsoft.SqlServer.Management.Smo.DeviceType.File)
		' The description holds a hash of a resource text and today's date as yyyy-MM-dd.
		' RestoreDatabase compares a backup's description against a hash of a fixed text and the
		' backup's start date, so the date parts on both sides must agree for a restore to
		' proceed.
		dbBackup.BackupSetDescription = Crypto.HashPassword(GetResource("FullBackup"), CStr(Now.ToString("yyyy-MM-dd")))


		Try
			' SqlBackup runs synchronously, so the system-log entries below are written only after
			' it returns without throwing.
			dbBackup.SqlBackup(sqlServer)

			' Manual runs are attributed to the signed-in principal and update the ManualBackupID
			' last-run row. Scheduled runs are logged with Guid.Empty as principal and leave that
			' row alone.
			If manualBackup Then
				Dim principalID As Guid
				' Falls back to DefaultPrincipalID when the thread principal is not a
				' ValvivioPrincipal.
				If TypeOf Threading.Thread.CurrentPrincipal Is Global.Valvivio.ValvivioPrincipal Then
					principalID = TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
				Else
					principalID = ValvivioPrincipal.DefaultPrincipalID
				End If
				SystemTransaction.InsertNew(SystemTransactionType.BackedUp, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, principalID, Nothing, "Manual database backup", Nothing)
				' The value 2 is passed through unchanged into ScheduledTaskLastRun.RunStatus.
				UpdateLastManualDatabaseBackupTime(2)
			Else
				SystemTransaction.InsertNew(SystemTransactionType.BackedUp, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Scheduled database backup", Nothing)
			End If
		Catch e As Exception
			Throw e
		Finally
			' reset database backup path
			If needToResetBackupPath Then
				' Puts back the directory read before the change, so later backups and
				' GetLocalDatabaseBackupLocation see the server's own setting. This runs whether
				' the backup succeeded or threw.
				sqlServer.Properties("BackupDirectory").Value = originalSQLBackupPath
				sqlServer.Alter()
			End If

		End Try

	End Sub

	''' <summary>
	''' Updates last manual database backup time
	''' </summary>
	''' <param name="runStatus">Run status</param>
	Friend Shared Sub UpdateLastManualDatabaseBackupTime(runStatus As Integer)

		' Writes the current UTC time and the given status into the ScheduledTaskLastRun row whose
		' ScheduledTask_ID is ManualBackupID. LastManualBackup reads the same row back and
		' converts it to local time.
		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Dim writeSQL As String = "UPDATE ScheduledTaskLastRun SET LastRun = @LastRun, RunStatus = @RunStatus WHERE ScheduledTask_ID = @ID"

		Dim n As Integer
		Using DbConnection As DbConnection = GetNewConnection
			Using dbCommand As DbCommand = GetNewCommand(writeSQL, DbConnection)

				' A failed open is logged and clears CanConnect, then the method leaves without
				' writing the error entry below.
				Try
					DbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				dbCommand.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, ManualBackupID))
				dbCommand.Parameters.Add(CreateParameterWithValue("@RunStatus", Enums.DbDataType.Int, 4, runStatus))
				' ToUniversalTime stores UTC, matching the ConvertDateFromUTCDate call in
				' LastManualBackup.
				dbCommand.Parameters.Add(CreateParameterWithValue("@LastRun", Enums.DbDataType.DateTime, 8, Now.ToUniversalTime))
				n = dbCommand.ExecuteNonQuery

			End Using
		End Using
		' Exactly one updated row is expected. The UPDATE does not insert, so a missing
		' ManualBackupID row yields zero, which is recorded as an error entry like any other
		' count.
		If n <> 1 Then
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Error updating manual database backup time", Nothing)
		End If

	End Sub

    ''' <summary>
    ''' Returns True only after a restore was actually run. A backup set named with "INCOMPLETE"
    ''' throws a ValvivioDatabaseException. A missing or non-matching description hash returns False
    ''' without touching the database.
    ''' </summary>
    Friend Shared Function RestoreDatabase(restoreFile As String) As Boolean

        'Return variable
        Dim databaseRestored As Boolean
        ' Unlike most members, this method makes no CanConnect check; the SMO server object is
        ' used both to read the file header and to run the restore.
        Dim sqlServer As Server = GetSQLServer()

        'Declare new instance of class
        Dim restore As New Restore
        ' ReplaceDatabase lets the restore overwrite the existing AURORA database; it is set again
        ' just before SqlRestore.
        restore.Action = RestoreActionType.Database
        restore.Database = "AURORA"
        restore.ReplaceDatabase = True
        restore.Devices.AddDevice(restoreFile, Microsoft.SqlServer.Management.Smo.DeviceType.File)

        'Determine if backup file is a valid Aurora DB backup file.
        databaseRestored = False
        ' ReadBackupHeader returns one row per backup set in the file, with columns including
        ' BackupName, BackupDescription and BackupStartDate.
        Dim backupHeader As DataTable = restore.ReadBackupHeader(sqlServer)

        Dim backupFileDescriptionHash As String = String.Empty
        Dim backupStartDate As DateTime = Nothing
        Dim backupName As String = String.Empty

        ' Every column of every row is scanned. With several backup sets in one file, the last
        ' row's description and start date are the ones compared, while an INCOMPLETE name in any
        ' row throws at once.
        For Each dr As DataRow In backupHeader.Rows
            For Each dc As DataColumn In backupHeader.Columns
                If dc.ColumnName = "BackupDescription" Then
                    backupFileDescriptionHash = dr(dc).ToString()
                End If
                If dc.ColumnName = "BackupStartDate" Then
                    backupStartDate = dr(dc)
                End If
                If dc.ColumnName = "BackupName" Then
                    If CStr(dr(dc)).Contains("INCOMPLETE") Then
                        databaseRestored = False
                        Throw New ValvivioDatabaseException(GetResource("DatabaseBackupIncomplete"))
                    End If
                End If
            Next
        Next


        ' Both the description and the start date must be present; if either is missing,
        ' databaseRestored stays False and the database is left untouched.
        If (Not (backupFileDescriptionHash = String.Empty)) AndAlso (Not (backupStartDate = Nothing)) Then
            Try
                ' The expected hash is rebuilt from a fixed text and the backup's start date as
                ' yyyy-MM-dd, and must equal the stored description exactly. A
                ' CryptographicException from hashing counts as a mismatch.
                Dim actualBackupFileHash As String = Crypto.HashPassword("Valvivio Aurora Database - Full Backup", CStr(backupStartDate.ToString("yyyy-MM-dd")))
                If (actualBackupFileHash.Equals(backupFileDescriptionHash)) Then
                    databaseRestored = True
                End If
            Catch ex As CryptographicException
                databaseRestored = False
            End Try
        End If

        If databaseRestored = True Then

            ' Ends every session on AURORA so the restore can take over the database; this happens
            ' only after the file has been accepted.
            sqlServer.KillAllProcesses("AURORA")

            restore.Wait()

            ' CanConnect is switched back on so the members of this class reach the server again
            ' once the restore is under way.
            If DatabaseState.CanConnect = False Then
                DatabaseState.CanConnect = True
            End If

            ' The logical data and log files are sent to the server's default data and log
            ' folders, whatever paths the backup recorded. DefaultFile and DefaultLog are
            ' concatenated directly with the file names.
            restore.RelocateFiles.Add(New RelocateFile("AURORA", sqlServer.DefaultFile & "AURORA.mdf"))
            restore.RelocateFiles.Add(New RelocateFile("AURORA_log", sqlServer.DefaultLog & "AURORA_log.ldf"))

            restore.ReplaceDatabase = True

            restore.SqlRestore(sqlServer)

        End If

        Return databaseRestored

    End Function

	''' <summary>
	''' Removes .kad files in backupPath older than deleteDays days by calling
	''' master.sys.xp_delete_file, then logs the cutoff. The deletion runs on the SQL Server
	''' machine, so backupPath must be a folder that machine can reach.
	''' </summary>
	Friend Shared Sub DeleteDatabaseBackups(backupPath As String, deleteDays As Integer)

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		' The arguments are, in order: file type 0, the folder, the extension without a dot, the
		' cutoff date, and 0 so subfolders are not searched.
		Dim deleteBackupsSql As String = "EXEC master.sys.xp_delete_file 0, @path, 'KAD', @DeleteDate, 0;"

		' The cutoff is local midnight deleteDays ago. With deleteDays 7, files dated before
		' midnight seven days back are eligible; with 0, the cutoff is today's midnight.
		Dim deleteDate As Date = Today.AddDays(-deleteDays)

		Using dbcon As DbConnection = GetNewConnection
			Using dbCommand As DbCommand = GetNewCommand(deleteBackupsSql, dbcon)

				' OpenConnection reports failure by returning False; the method then leaves
				' without running the delete or writing the log entry.
				If OpenConnection(dbcon) = False Then
					Exit Sub
				End If

				dbCommand.Parameters.Add(CreateParameterWithValue("@path", Enums.DbDataType.NVarChar, 1000, backupPath))
				dbCommand.Parameters.Add(CreateParameterWithValue("@DeleteDate", Enums.DbDataType.DateTime, 8, deleteDate))

				dbCommand.ExecuteNonQuery()

			End Using
		End Using


		' The entry is written whenever the delete command completes, whether or not any file
		' matched.
		SystemTransaction.InsertNew(SystemTransactionType.BackupDeleted, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, String.Format("Removed database backups older than {0}", deleteDate), Nothing)

	End Sub

#End Region

#Region "First Last Transaction Dates"

	''' <summary>
	''' Finds the earliest and latest alarm times for the given sites and returns them in local time
	''' through firstDate and lastDate. Each end takes two steps: a TOP 1 query ordered by
	''' Alarm.DateTime picks a TransNumber, then a second query reads that row's DateTime. When a
	''' step finds nothing, the matching ByRef argument keeps the value the caller passed in.
	''' </summary>
	Friend Shared Sub CalculateTransactionDates(siteIDs As List(Of Guid), ByRef firstDate As Date, ByRef lastDate As Date)

		'***************************************************************************************************
		'Purpose:	Calculates the first and last transaction date
		'Inputs:	The site IDs to calculate over
		'Returns:	Nothing
		'***************************************************************************************************

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		' Site IDs are written into the SQL text as quoted literals; two IDs give "'id1','id2'"
		' once the trailing comma is cut off below.
		Dim sb As New StringBuilder
		For Each siteID As Guid In siteIDs
			sb.Append(String.Format("'{0}',", siteID.ToString))
		Next

		' Removes the comma after the last ID; the length check stops an empty list from throwing
		' here.
		If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)

		Dim getFirstDateSQL As String = String.Format("SELECT TOP 1 TransNumber FROM Alarm WHERE Site_ID IN ({0}) ORDER BY ALARM.DateTime", sb.ToString)
		Dim getLastDateSQL As String = String.Format("SELECT TOP 1 TransNumber FROM Alarm WHERE Site_ID IN ({0}) ORDER BY ALARM.DateTime DESC", sb.ToString)
		Dim firstTransNumber As Long = 0
		Dim lastTransNumber As Long = 0

		' One connection serves all four queries, which run in sequence, with each reader disposed
		' before the next command starts.
		Using dbCon As DbConnection = GetNewConnection(True)

			Try
				dbCon.Open()
			Catch e As Exception
				ErrorManagement.LogError(e.ToString)
				DatabaseState.CanConnect = False
				Exit Sub
			End Try

			' The ascending query returns the oldest alarm. Its TransNumber is kept in
			' lastTransNumber and used below to fill firstDate.
			Using dbCommandFirst As DbCommand = GetNewCommand(getFirstDateSQL, dbCon, 0)
				Using dbDataReaderFirst As DbDataReader = dbCommandFirst.ExecuteReader
					If dbDataReaderFirst.HasRows Then
						If dbDataReaderFirst.Read Then
							lastTransNumber = dbDataReaderFirst("TransNumber")
						End If
					End If
				End Using
			End Using

			' Zero remains when no row was read, and firstDate is then left as passed in.
			If lastTransNumber > 0 Then
				Using dbCommandFirst As DbCommand = GetNewCommand("SELECT [DateTime] AS AlarmDateTime FROM Alarm WHERE TransNumber = @TransNumber", dbCon)
					dbCommandFirst.Parameters.Add(CreateParameterWithValue("@TransNumber", Enums.DbDataType.Long, 8, "TransNumber", lastTransNumber))
					Using dbDataReaderFirst As DbDataReader = dbCommandFirst.ExecuteReader
						If dbDataReaderFirst.HasRows Then
							If dbDataReaderFirst.Read Then
								If Not dbDataReaderFirst("AlarmDateTime") Is Nothing Then
									' Alarm times are stored as UTC and are converted to local
									' time before being handed back.
									firstDate = ConvertDateFromUTCDate(CType(dbDataReaderFirst("AlarmDateTime"), DateTime))
								End If
							End If
						End If
					End Using
				End Using
			End If

			' The descending query returns the newest alarm. Its TransNumber goes into
			' firstTransNumber and sets lastDate below.
			Using dbCommandFirst As DbCommand = GetNewCommand(getLastDateSQL, dbCon, 0)
				Using dbDataReaderFirst As DbDataReader = dbCommandFirst.ExecuteReader
					If dbDataReaderFirst.HasRows Then
						If dbDataReaderFirst.Read Then
							firstTransNumber = dbDataReaderFirst("TransNumber")
						End If
					End If
				End Using
			End Using

			If firstTransNumber > 0 Then
				Using dbCommandFirst As DbCommand = GetNewCommand("SELECT [DateTime] AS AlarmDateTime FROM Alarm WHERE TransNumber = @TransNumber", dbCon)
					dbCommandFirst.Parameters.Add(CreateParameterWithValue("@TransNumber", Enums.DbDataType.Long, 8, "TransNumber", firstTransNumber))
					Using dbDataReaderFirst As DbDataReader = dbCommandFirst.ExecuteReader
						If dbDataReaderFirst.HasRows Then
							If dbDataReaderFirst.Read Then
								If Not dbDataReaderFirst("AlarmDateTime") Is Nothing Then
									lastDate = ConvertDateFromUTCDate(CType(dbDataReaderFirst("AlarmDateTime"), DateTime))
								End If
							End If
						End If
					End Using
				End Using
			End If

		End Using


	End Sub

#End Region

#Region "Daily counts"

	''' <summary>
	''' Counts alarms per calendar day and site name for the given sites, ordered by year, month and
	''' day, and returns them in a DataSet holding one table named "DailyCount". When the server
	''' cannot be reached or the open fails, the DataSet is returned with no tables.
	''' </summary>
	Friend Shared Function DailyCounts(siteIDs As List(Of Guid)) As DataSet

		'***************************************************************************************************
		'Purpose:	Return the daily counts
		'Inputs:	List of site ids
		'Returns:	DataTable: with daily breakdown
		'***************************************************************************************************

		Dim sb As New StringBuilder
		For Each siteID As Guid In siteIDs
			sb.Append(String.Format("'{0}',", siteID.ToString))
		Next

		If sb.Length > 0 Then sb.Remove(sb.Length - 1, 1)

		' Days are taken from the stored UTC [DateTime] without conversion, so grouping follows
		' UTC calendar days. The LEFT OUTER JOIN keeps alarms whose site row is missing, with a
		' null SiteName. Site IDs are embedded as quoted literals, as in
		' CalculateTransactionDates.
		Dim getDailyCountSQL As String = String.Format("SELECT COUNT(*) AS DailyCount, DATEPART(DAY, [DateTime]) AS AlarmDay, DATEPART(MONTH, [DateTime]) AS AlarmMonth, DATEPART(YEAR, [DateTime]) AS AlarmYear, [Site].Name AS SiteName FROM Alarm LEFT OUTER JOIN [Site] ON [Site].ID = Alarm.Site_ID WHERE Alarm.Site_ID IN ({0}) GROUP BY DATEPART(DAY, [DateTime]), DATEPART(MONTH, [DateTime]), DATEPART(YEAR, [DateTime]), [Site].Name ORDER BY DATEPART(YEAR, [DateTime]), DATEPART(MONTH, [DateTime]), DATEPART(DAY, [DateTime])", sb.ToString)

		Dim dt As New DataSet

		If Not DatabaseState.CanConnect Then
			Return dt
		End If

		Using dbCon As DbConnection = GetNewConnection
			Using DBDA As DbDataAdapter = GetNewDataAdapter(getDailyCountSQL, dbCon)

				Try
					dbCon.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
				End Try

				' A failed open was already logged above; this check returns the empty DataSet
				' instead of attempting Fill.
				If dbCon.State = ConnectionState.Open Then
					DBDA.Fill(dt, "DailyCount")
				End If

			End Using
		End Using

		Return dt

	End Function

#End Region

#Region "Shrink"

	''' <summary>
	''' Shrinks AURORA through SMO, leaving 5 percent free space, and records success or failure in
	''' the system log. Errors are logged and swallowed here, whereas ShrinkUsingSQL rethrows. No
	''' CanConnect check is made.
	''' </summary>
	Friend Shared Sub Shrink()

		'***************************************************************************************************
		'Purpose:	Shrinks the database
		'Inputs:	None
		'Returns:	Nothing
		'***************************************************************************************************

		Try

			' GetSQLServer is called inline, so a failure to reach the server also lands in the
			' Catch and is recorded as CompressFailed.
			GetSQLServer.Databases("AURORA").Shrink(5, ShrinkMethod.Default)
			SystemTransaction.InsertNew(SystemTransactionType.Compressed, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, Nothing, Nothing)

		Catch e As Exception
			SystemTransaction.InsertNew(SystemTransactionType.CompressFailed, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, Nothing, Nothing)
			' The format writes the exception text, a newline, the stack trace and another
			' newline; the same layout is used throughout this class.
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
		End Try

	End Sub

	''' <summary>
	''' Shrinks AURORA with DBCC SHRINKDATABASE over an ordinary connection. Success and failure are
	''' both logged against the current principal. Failures are rethrown, wrapped with a localized
	''' message, so callers such as the selective Purge see them. An open failure exits without
	''' logging either outcome.
	''' </summary>
	Friend Shared Sub ShrinkUsingSQL()

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		' The second argument of DBCC SHRINKDATABASE is the percentage of free space to leave, the
		' same value Shrink passes through SMO.
		Const getDailyCountSQL As String = "DBCC SHRINKDATABASE (AURORA, 5)"

		Try

			Using dbCon As DbConnection = GetNewConnection
				Using dbCommand As DbCommand = GetNewCommand(getDailyCountSQL, dbCon, 0)

					Try
						dbCon.Open()
					Catch e As Exception
						ErrorManagement.LogError(e.ToString)
						DatabaseState.CanConnect = False
						Exit Sub
					End Try

					dbCommand.ExecuteNonQuery()

				End Using
			End Using

			' The success entry is written only after both Using blocks have closed, so it follows
			' a completed shrink.
			SystemTransaction.InsertNew(SystemTransactionType.Compressed, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, Nothing, Nothing)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.CompressFailed, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, Nothing, Nothing)
			' The original exception is kept as InnerException, while the message comes from the
			' resource "ErrorEncounteredDuringDatabaseCompression".
			Throw New Exception(GetResource("ErrorEncounteredDuringDatabaseCompression"), e)
		End Try

	End Sub

	''' <summary>
	''' Runs the stored procedure sp_reindexAurora and logs Reindexed or ReindexFailed against the
	''' current principal. Failures are not rethrown, so callers learn of them only through the
	''' logs.
	''' </summary>
	Friend Shared Sub Reindex()

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Try

			Using dbCon As DbConnection = GetNewConnection
				Using dbCommand As DbCommand = GetNewCommand("sp_reindexAurora", dbCon, 0)
					dbCommand.CommandType = CommandType.StoredProcedure

					Try
						dbCon.Open()
					Catch e As Exception
						ErrorManagement.LogError(e.ToString)
						DatabaseState.CanConnect = False
						Exit Sub
					End Try

					dbCommand.ExecuteReader()

				End Using
			End Using

			SystemTransaction.InsertNew(SystemTransactionType.Reindexed, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, Nothing, Nothing)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.ReindexFailed, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, Nothing, Nothing)
		End Try

	End Sub


#End Region

#Region "Databae Status"

	''' <summary>
	''' Returns the combined size in GB of the AURORA data and log files and hands each part back
	''' through dbSize and dbLogSize. It returns 0.0 when the server is unreachable and -1 when the
	''' query fails, which lets callers tell the two apart.
	''' </summary>
	Friend Shared Function DatabaseSize(ByRef dbSize As Double, ByRef dbLogSize As Double) As Double

		If Not DatabaseState.CanConnect Then
			Return 0.0
		End If

		Try

			' Both parts are reset before querying, so a missing file row reports 0.0 for that
			' part instead of the caller's old value.
			dbSize = 0.0
			dbLogSize = 0.0

			' sys.master_files reports size in 8 KB pages: size*8 gives KB, and dividing by
			' 1024.0*1024.0 gives GB rounded to two decimals. For example, 131072 pages give
			' 1048576 KB, which is 1.00 GB.
			Dim getSQL As String = String.Format("SELECT DB_NAME(database_id) AS DatabaseName, Name, Physical_Name, " & _
			 "CAST(Size*8/(1024.0*1024.0) AS DECIMAL(10,2)) AS SizeInGB " & _
			 "FROM sys.master_files WHERE DB_NAME(database_id) = '{0}'", "AURORA")

			Using DbConnection As DbConnection = GetNewConnection

				Try
					DbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Return 0.0
				End Try

				Using dbCommand As DbCommand = GetNewCommand(getSQL, DbConnection)
					Using DBDR As DbDataReader = dbCommand.ExecuteReader
						If DBDR.HasRows Then
							Do While DBDR.Read
								' Logical names are compared upper-cased, so "Aurora" and
								' "AURORA_log" both match; files with other logical names are
								' ignored.
								If DBDR("Name").ToString.ToUpper = "AURORA" Then
									dbSize = DBDR("SizeInGB")
								End If
								If DBDR("Name").ToString.ToUpper = "AURORA_LOG" Then
									dbLogSize = DBDR("SizeInGB")
								End If
							Loop
						Else
							'leave database size to 0.0
						End If
					End Using
				End Using
			End Using

			Return dbSize + dbLogSize

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			Return -1
		End Try

	End Function

	''' <summary>
	''' Reports the online state and physical path of the AURORA data file and the AURORA_LOG file
	''' through four ByRef strings read from sys.master_files. All four are set to Nothing first, so
	''' after an early exit or error the caller sees Nothing for whatever was not read.
	''' </summary>
	Friend Shared Sub GetDatabaseLocation(ByRef dbStatus As String, ByRef dbLogStatus As String, ByRef dbLocation As String, ByRef dbLogLocation As String)

		dbStatus = Nothing
		dbLogStatus = Nothing
		dbLocation = Nothing
		dbLogLocation = Nothing

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Try

			Dim getSQL As String = String.Format("SELECT [name], physical_name AS DatabaseLocation, state_desc AS OnlineStatus" & _
			 " FROM sys.master_files WHERE DB_NAME(database_id) = '{0}'", "AURORA")

			Using DbConnection As DbConnection = GetNewConnection

				Try
					DbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				Using dbCommand As DbCommand = GetNewCommand(getSQL, DbConnection)
					Using DBDR As DbDataReader = dbCommand.ExecuteReader
						If DBDR.HasRows Then
							Do While DBDR.Read
								' state_desc supplies text such as ONLINE; the logical name
								' decides whether a row fills the data outputs or the log outputs.
								If DBDR("Name").ToString.ToUpper = "AURORA" Then
									dbStatus = DBDR("OnlineStatus")
									dbLocation = DBDR("DatabaseLocation")
								End If
								If DBDR("Name").ToString.ToUpper = "AURORA_LOG" Then
									dbLogStatus = DBDR("OnlineStatus")
									dbLogLocation = DBDR("DatabaseLocation")
								End If
							Loop
						End If
					End Using
				End Using
			End Using


		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
		End Try


	End Sub

	''' <summary>
	''' Points the AURORA data and log files at AURORA.mdf and AURORA_log.ldf inside the given
	''' folder by running ALTER DATABASE ... MODIFY FILE from master. The statement only changes the
	''' paths SQL Server has recorded: it does not move the files, and the new paths apply the next
	''' time the database is brought online.
	''' </summary>
	Public Shared Sub SetDatabaseLocation(dbLocationFilePath As String)

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		' The folder is expected without a trailing backslash; "D:\Data" becomes
		' "D:\Data\AURORA.mdf".
		Dim auroraPath As String = String.Format("{0}\AURORA.mdf", dbLocationFilePath)
		Dim auroraLogPath As String = String.Format("{0}\AURORA_log.ldf", dbLocationFilePath)

		Try

            ' Single quotes in the paths are doubled so each path stays inside its SQL string
            ' literal.
            Dim setSQL As String = String.Format("USE [master];" & _
                                                 "ALTER DATABASE AURORA MODIFY FILE " & _
                                                 "(NAME = 'AURORA',     FILENAME = '{0}');" & _
                                                 "ALTER DATABASE AURORA MODIFY FILE " & _
                                                 "(NAME = 'AURORA_Log', FILENAME = '{1}');", _
                                                 auroraPath.Replace("'", "''"), auroraLogPath.Replace("'", "''"))

            Using DbConnection As DbConnection = GetNewConnection

                Try
                    DbConnection.Open()
                Catch e As Exception
                    ErrorManagement.LogError(e.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Using dbCommand As DbCommand = GetNewCommand(setSQL, DbConnection, 0)
                    dbCommand.ExecuteNonQuery()
                End Using
            End Using

        Catch e As Exception
            ' Errors are logged and not rethrown, so this method gives the caller no indication of
            ' whether the change was applied.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
        End Try


	End Sub

	''' <summary>
	''' Determine if the SQL server environment is SQL Server Express edition
	''' </summary>
	''' <returns>True or False</returns>
	Friend Shared Function IsSQLServerExpress() As Boolean

		' Returns True only when SERVERPROPERTY('EngineEdition') reads 4; an unreachable server,
		' an open failure or a query error all give False.
		If Not DatabaseState.CanConnect Then
			Return False
		End If

		Try

			Dim edition As Integer
			Dim getSQL As String = "SELECT SERVERPROPERTY ('EngineEdition')"

			' This is the one member here that opens its connection through
			' GetNewConnectionNoSQLServerCheck instead of GetNewConnection.
			Using DbConnection As DbConnection = GetNewConnectionNoSQLServerCheck
				Try
					DbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Return False
				End Try

				Using dbCommand As DbCommand = GetNewCommand(getSQL, DbConnection)
					Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
						If dbDataReader.HasRows Then
							If dbDataReader.Read Then
								' edition stays 0 when no row is read, which falls through to
								' False.
								edition = dbDataReader(0)
							End If
						End If
					End Using
				End Using
			End Using

			'The value 4 below represents SQL Server Express Edition 
			If edition = 4 Then
				Return True
			Else
				Return False
			End If

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			Return False
		End Try

	End Function

	Friend Shared Function DatabaseVersion(ByRef majorVersion As Integer) As String

		Dim dbVersion As String = String.Empty

		If Not DatabaseState.CanConnect Then
			Return dbVersion
		End If

		Try

			' Integer division by 0x01000000, which is 2^24, keeps only the highest byte of
			' @@MICROSOFTVERSION, and that byte is what majorVersion receives.
			Dim getSQL As String = "SELECT @@version, @@MICROSOFTVERSION / 0x01000000"

			Using DbConnection As DbConnection = GetNewConnection

				Try
					DbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Return dbVersion
				End Try

				Using dbCommand As DbCommand = GetNewCommand(getSQL, DbConnection)
					Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
						If dbDataReader.HasRows Then
							If dbDataReader.Read Then
								dbVersion = dbDataReader(0)
								majorVersion = dbDataReader(1)
							End If
						End If
					End Using
				End Using
			End Using

			Return dbVersion

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			Return dbVersion
		End Try

	End Function

	''' <summary>
	''' True when no scheduled task of type 0 or 1 has a LastRun within the last seven days. Errors
	''' and an unreachable server give False, so a failed check is reported as not old.
	''' </summary>
	Friend Shared Function IsLastBackupOld() As Boolean

		If Not DatabaseState.CanConnect Then
			Return False
		End If

		Try

			Dim checkSQL As String

			' The seven-day window is measured on the server with GETUTCDATE, matching LastRun
			' values stored in UTC; NOLOCK lets the read proceed without waiting on open writes.
			checkSQL = "Select LastRun " & _
			 "FROM ScheduledTaskLastRun WITH (NOLOCK) " & _
			 "JOIN ScheduledTask WITH (NOLOCK) ON ScheduledTask.ID= ScheduledTaskLastRun.ScheduledTask_ID  " & _
			 "WHERE ScheduledTask.[Type] IN (0, 1) AND GETUTCDATE() < DATEADD(DAY, 7, LastRun)"

			Using dbConnection As DbConnection = GetNewConnection

				Try
					dbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Return False
				End Try

				Using dbCommand As DbCommand = GetNewCommand(checkSQL, dbConnection)
					Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
						' A matching row means a recent run exists, so the result is the inverse
						' of HasRows.
						If dbDataReader.HasRows Then
							Return False
						Else
							Return True
						End If
					End Using
				End Using
			End Using

		Catch e As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' True when at least one ScheduledTask row of type 1 is marked active; errors and an
	''' unreachable server give False.
	''' </summary>
	Friend Shared Function DoesAScheduledBackupExist() As Boolean

		If Not DatabaseState.CanConnect Then
			Return False
		End If

		Try
			Dim checkSQL As String
			checkSQL = "SELECT * FROM ScheduledTask WITH (NOLOCK) WHERE [Type] = 1 AND Active = 1"

			Using dbConnection As DbConnection = GetNewConnection

				Try
					dbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Return False
				End Try

				Using dbCommand As DbCommand = GetNewCommand(checkSQL, dbConnection)
					Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
						If dbDataReader.HasRows Then
							Return True
						Else
							Return False
						End If
					End Using
				End Using
			End Using

		Catch e As Exception
			Return False
		End Try

	End Function

	''' <summary>
	''' Reads LastRun from the ScheduledTaskLastRun row for the manual backup and returns it in
	''' local time through lastBackupDate. Returns True only when that row exists with a non-null
	''' value; otherwise lastBackupDate is left unchanged.
	''' </summary>
	Friend Shared Function LastManualBackup(ByRef lastBackupDate As Date) As Boolean

		Dim hasBackupData As Boolean = False

		If Not DatabaseState.CanConnect Then
			Return hasBackupData
		End If

		Try

			' The GUID written into this SQL text has the same value as ManualBackupID, so the two
			' must be changed together.
			Dim checkSQL As String = "SELECT LastRun FROM ScheduledTaskLastRun WHERE ScheduledTask_ID='dbdbdbdb-0000-0000-0000-0000dbdbdbdb'"

			Using dbConnection As DbConnection = GetNewConnection

				Try
					dbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Return hasBackupData
				End Try

				Using dbCommand As DbCommand = GetNewCommand(checkSQL, dbConnection)
					Using dbDataReader As DbDataReader = dbCommand.ExecuteReader

						' AndAlso short-circuits, so Read runs only when rows exist and the item
						' is checked only after a successful Read; a DBNull LastRun makes the
						' function return False.
						If dbDataReader.HasRows = True AndAlso
						 dbDataReader.Read = True AndAlso
						 dbDataReader.Item(0) IsNot Nothing AndAlso
								Not IsDBNull(dbDataReader.Item(0)) Then

							lastBackupDate = ConvertDateFromUTCDate(CType(dbDataReader.Item(0), DateTime))
							hasBackupData = True

						End If

					End Using
				End Using
			End Using

			Return hasBackupData

		Catch e As Exception
			Return hasBackupData
		End Try

	End Function

#End Region

#Region "Purge"

	''' <summary>
	''' Deletes Alarm rows for the given sites, optionally narrowed to transaction types and a local
	''' date range. It then, in order, optionally removes matching system logs, writes a Purged
	''' entry and its site items, optionally shrinks the database, and optionally removes
	''' PersonLastSeen rows left without alarms. Any error is logged, recorded as a failed purge and
	''' rethrown with a localized message.
	''' </summary>
	Friend Shared Sub Purge(siteIDs As List(Of Guid), siteNames As String, transactionTypes As List(Of TransactionType), allDates As Boolean, startDate As Date, endDate As Date, deleteSystemLogs As Boolean, compressDatabase As Boolean, deletePersonLastSeen As Boolean)

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		' Requires the thread principal to be a ValvivioPrincipal. This line is outside the Try,
		' so any other principal makes the method fail before anything is deleted.
		Dim principalID As Guid = TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID

		Dim datesPurged As String = String.Empty
		Dim transactionTypesPurged As String = String.Empty
		Dim siteID As Guid
		Dim systemLogMessage As String
		Dim sitePurgeSQL As String
		' Each site gets its own parameter name: three sites give "@ID0,@ID1,@ID2" for the IN
		' list. siteIDs(i) is later bound to "@ID" & i, so the list order must stay the same
		' between these steps.
		Dim siteParameters() As String = siteIDs.Select(Function(s, i) "@ID" + i.ToString).ToArray
		Dim siteParameterList As String = String.Join(",", siteParameters)

		Try
			Using dbConnection As DbConnection = GetNewConnection
				Try
					dbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				Using dbCommand As DbCommand = GetNewCommand

					' The {0} placeholder stays in the text and is filled with the site parameter
					' list only at the end, after the type and date conditions have been appended.
					sitePurgeSQL = "DELETE FROM Alarm WHERE Site_ID IN ({0}) "

					'First delete transactions based on transaction type
					If transactionTypes.Count > 0 Then
						' Transaction types are bound the same way, as "@TransactionType0",
						' "@TransactionType1" and so on. An empty list adds no type condition, so
						' every type is deleted for the selected sites.
						Dim transactionTypeParameters() As String = transactionTypes.Select(Function(s, i) "@TransactionType" + i.ToString).ToArray
						Dim transactionTypeParameterList As String = String.Join(",", transactionTypeParameters)
						sitePurgeSQL = sitePurgeSQL & String.Format("AND TransType IN ({0}) ", transactionTypeParameterList)
						For i As Integer = 0 To transactionTypeParameters.Length - 1
							dbCommand.Parameters.Add(CreateParameterCheckValue(transactionTypeParameters(i), DbDataType.Int, transactionTypes(i)))
						Next
					End If

					' With allDates False, the range is widened to whole local days, from 00:00:00
					' on the start day to 23:59:59 on the end day. Both bounds are converted to
					' UTC and matched with BETWEEN, which includes both ends, so a start and end
					' on the same day cover that whole day.
					If allDates = False Then
						startDate = New Date(startDate.Year, startDate.Month, startDate.Day, 0, 0, 0)
						endDate = New Date(endDate.Year, endDate.Month, endDate.Day, 23, 59, 59)
						sitePurgeSQL = sitePurgeSQL & "AND ([DateTime] BETWEEN @StartDate AND @EndDate)"
						' datesPurged keeps the local times for the log message and stays empty
						' when all dates are purged.
						datesPurged = String.Format("with date between {0} and {1}", startDate, endDate)
						dbCommand.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, ConvertDateToUTCDate(startDate)))
						dbCommand.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, ConvertDateToUTCDate(endDate)))
					End If

					For i As Integer = 0 To siteParameters.Length - 1
						dbCommand.Parameters.Add(CreateParameterCheckValue(siteParameters(i), DbDataType.UniqueIdentifier, siteIDs(i)))
					Next

					' GetNewCommand was called without arguments, so the text, connection and
					' timeout are set here; CommandTimeout 0 removes the time limit for a long
					' delete.
					dbCommand.CommandText = String.Format(sitePurgeSQL, siteParameterList)
					dbCommand.Connection = dbConnection
					dbCommand.CommandTimeout = 0
					dbCommand.ExecuteNonQuery()

				End Using
			End Using

			' Runs after the alarm delete and receives the already widened start and end dates, so
			' both deletes cover the same day range. PurgeSystemLog catches its own errors, so a
			' failure there does not stop the steps below.
			If deleteSystemLogs Then
				PurgeSystemLog(siteIDs, siteNames, allDates, startDate, endDate, principalID)
			End If

			If transactionTypes.Count > 0 Then
				Dim englishCulture As New System.Globalization.CultureInfo("en")
				' Type names are looked up in the English culture, so the log text does not depend
				' on the user's language.
				Dim transactionTypeStrings() As String = transactionTypes.Select(Function(s, i) GetEnumResource(s.ToString, englishCulture)).ToArray
				Dim transactionTypeAsStrings As String = String.Join(", ", transactionTypeStrings)
				transactionTypesPurged = String.Format("Transaction types: {0}", transactionTypeAsStrings)
			End If

			' The message is "Purged transactions" plus the date text, followed by indented lines
			' for the site names and the transaction types, separated by Environment.NewLine.
			systemLogMessage = String.Format("Purged transactions {1}{0}     Sites: {2}{0}     {3}", Environment.NewLine, datesPurged, siteNames, transactionTypesPurged)

			' siteID still holds its default Guid.Empty here, and SystemTransactionItems.InsertNew
			' lists every purged site under that same ID.
			SystemTransaction.InsertNew(SystemTransactionType.Purged, ObjectType.Transactions, siteID, Guid.Empty, Nothing, principalID, Nothing, systemLogMessage, Nothing)
			SystemTransactionItems.InsertNew(siteID, "Site", siteIDs)

			' ShrinkUsingSQL rethrows its failures, which land in the Catch below. The whole purge
			' is then reported as failed even though the rows are already gone, and the
			' PersonLastSeen step is skipped.
			If compressDatabase Then
				ShrinkUsingSQL()
			End If

			' This step must follow the alarm delete, because it removes PersonLastSeen rows that
			' no longer have any matching Alarm row.
			If deletePersonLastSeen Then
				PurgePersonLastSeen(siteIDs, siteNames)
			End If

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.Transactions, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Purge of transactions failed", Nothing)
			Throw New Exception(GetResource("ErrorEncounteredPurgingTransactions"), e)
		End Try

	End Sub

	''' <summary>
	''' Deletes all transactions through sp_deleteAllTransactions and logs the purge with Guid.Empty
	''' as principal; failures are logged, recorded and rethrown with a localized message.
	''' </summary>
	Friend Shared Sub Purge()

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Try

			Using dbCon As DbConnection = GetNewConnection

				Try
					dbCon.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				Using dbCommand As DbCommand = GetNewCommand("sp_deleteAllTransactions", dbCon, 0)
					dbCommand.CommandType = CommandType.StoredProcedure

					dbCommand.ExecuteReader()

				End Using
			End Using

			SystemTransaction.InsertNew(SystemTransactionType.Purged, ObjectType.Transactions, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Purge of all transactions", Nothing)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.Transactions, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Purge of all transactions failed", Nothing)
			Throw New Exception(GetResource("ErrorEncounteredPurgingAllTransactions"), e)
		End Try

	End Sub

	''' <summary>
	''' Deletes Alarm rows older than a cutoff set purgeDays before the end of today, and logs the
	''' cutoff under a title that says whether the SDK or the scheduler started the run. Errors are
	''' logged and recorded but not rethrown.
	''' </summary>
	Friend Shared Sub Purge(purgeDays As Integer, Optional isSDK As Boolean = False)

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Dim transactionTitle As String
		If isSDK Then
			transactionTitle = "Purge of transactions through SDK"
		Else
			transactionTitle = "Scheduled purge of transactions"
		End If

		Dim purgeDate As Date
		Dim purgeTransactionsSQL As String
		' With purgeDays 30, the cutoff is 23:59:59 local time thirty days ago. It is converted to
		' UTC, and rows strictly before it are deleted, which takes nearly all of that day plus
		' everything older. A purgeDays of 0 uses the end of today.
		Dim transactionEndDate As New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)

		Try
			purgeDate = transactionEndDate.AddDays(-purgeDays)
			purgeTransactionsSQL = "DELETE FROM Alarm WHERE [DateTime] < @EndDate"

			Using dbCon As DbConnection = GetNewConnection
				Try
					dbCon.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				Using dbCommand As DbCommand = GetNewCommand(purgeTransactionsSQL, dbCon, 0)

					dbCommand.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, ConvertDateToUTCDate(purgeDate)))

					dbCommand.ExecuteNonQuery()

				End Using
			End Using

			SystemTransaction.InsertNew(SystemTransactionType.Purged, ObjectType.Transactions, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, String.Format("{0} older than {1}", transactionTitle, purgeDate), Nothing)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.Transactions, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, String.Format("{0} failed", transactionTitle), Nothing)
		End Try

	End Sub

	''' <summary>
	''' Deletes the entire system log through sp_deleteAllSystemTransactions, then writes an entry
	''' recording that removal; because the entry comes after the delete, it survives it. Failures
	''' are logged, recorded and rethrown.
	''' </summary>
	Friend Shared Sub PurgeSystemLog()

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Try

			Using dbCon As DbConnection = GetNewConnection

				Try
					dbCon.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				Using dbCommand As DbCommand = GetNewCommand("sp_deleteAllSystemTransactions", dbCon, 0)
					dbCommand.CommandType = CommandType.StoredProcedure

					dbCommand.ExecuteReader()

				End Using
			End Using

			SystemTransaction.InsertNew(SystemTransactionType.Deleted, ObjectType.SystemLog, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, "Removal of all system logs", Nothing)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.SystemLog, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, Nothing, Nothing)
			Throw New Exception(GetResource("ErrorEncounteredPurgingAllSystemLogs"), e)
		End Try

	End Sub

	''' <summary>
	''' Automatically purges the system log files
	''' </summary>
	''' <param name="purgeDays">The number of days to save the system log files</param>
	''' <param name="isSDK">True if purge was initiated from the SDK, false otherwise</param>
	Friend Shared Sub PurgeSystemLog(purgeDays As Integer, Optional isSDK As Boolean = False)

		' No CanConnect check is made before opening here; an open failure still clears the flag
		' and exits.
		Dim purgeDate As Date
		Dim purgeTransactionsSQL As String
		Dim transactionEndDate As New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)

		' Uses the same cutoff rule as the Alarm purge by age: 23:59:59 local, purgeDays back,
		' converted to UTC, with strictly older SystemTransaction rows deleted. The entry logging
		' this delete is written afterwards, so it is kept.
		purgeDate = transactionEndDate.AddDays(-purgeDays)
		purgeTransactionsSQL = "DELETE FROM SystemTransaction WHERE TransactionDate < @EndDate"

		Dim transactionTitle As String
		If isSDK Then
			transactionTitle = "Removal of system logs through SDK"
		Else
			transactionTitle = "Scheduled removal of system logs"
		End If

		Try

			Using dbCon As DbConnection = GetNewConnection
				Try
					dbCon.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				Using dbCommand As DbCommand = GetNewCommand(purgeTransactionsSQL, dbCon, 0)

					dbCommand.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, ConvertDateToUTCDate(purgeDate)))
					dbCommand.ExecuteNonQuery()

				End Using
			End Using

			SystemTransaction.InsertNew(SystemTransactionType.Deleted, ObjectType.SystemLog, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, String.Format("{0} older than {1}", transactionTitle, purgeDate), Nothing)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.SystemLog, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, String.Format("{0} failed", transactionTitle), Nothing)
		End Try

	End Sub

	''' <summary>
	''' Removes SystemTransaction rows for the selected sites, along with rows that have no site,
	''' optionally limited to a date range, on behalf of the userID passed by the selective Purge.
	''' Errors are logged and recorded but never rethrown, so the caller carries on.
	''' </summary>
	Private Shared Sub PurgeSystemLog(siteIDs As List(Of Guid), siteNames As String, allDates As Boolean, startDate As Date, endDate As Date, userID As Guid)

		Try

			Dim datesPurged As String = String.Empty
			Dim sitesPurged As String = String.Empty
			Dim siteParameters() As String = siteIDs.Select(Function(s, i) "@ID" + i.ToString).ToArray
			Dim siteParameterList As String = String.Join(",", siteParameters)
			Dim sitePurgeSQL As String

			Using dbConnection As DbConnection = GetNewConnection
				Try
					dbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				Using dbCommand As DbCommand = GetNewCommand

					'Delete transactions
					sitePurgeSQL = "DELETE FROM SystemTransaction WHERE (Site_ID IN ({0}) OR Site_ID IS NULL) "
					' Rows with a null Site_ID are deleted whichever sites are chosen, which the
					' log text reports as including logs across all sites.
					If allDates = True Then
						datesPurged = String.Format("Removed system logs {0}     Sites: {1}{0}     (Including system logs across all site)", Environment.NewLine, siteNames)
					Else
						datesPurged = String.Format("Removed system logs with date between {1} and {2}{0}     Sites: {3}{0}     (Including system logs across all site)", Environment.NewLine, startDate, endDate, siteNames)
						' The dates arrive already widened to whole days by Purge; they are
						' converted to UTC here, and BETWEEN includes both ends.
						sitePurgeSQL = sitePurgeSQL & "AND (TransactionDate BETWEEN @StartDate AND @EndDate)"
						sitesPurged = String.Format("with date between {0} and {1}", startDate, endDate)
						dbCommand.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, ConvertDateToUTCDate(startDate)))
						dbCommand.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, ConvertDateToUTCDate(endDate)))
					End If

					For i As Integer = 0 To siteParameters.Length - 1
						dbCommand.Parameters.Add(CreateParameterCheckValue(siteParameters(i), DbDataType.UniqueIdentifier, siteIDs(i)))
					Next

					dbCommand.CommandText = String.Format(sitePurgeSQL, siteParameterList)
					dbCommand.Connection = dbConnection
					dbCommand.CommandTimeout = 0
					dbCommand.ExecuteNonQuery()

				End Using
			End Using

			' The message depends on allDates: without a range it lists only the sites; with one
			' it also shows the local start and end.
			SystemTransaction.InsertNew(SystemTransactionType.Deleted, ObjectType.SystemLog, Guid.Empty, Guid.Empty, Nothing, userID, Nothing, datesPurged, Nothing)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.SystemLog, Guid.Empty, Guid.Empty, Nothing, userID, Nothing, Nothing, Nothing)
		End Try

	End Sub

	''' <summary>
	''' Deletes PersonLastSeen rows for the given sites that have no Alarm row with the same person,
	''' credential and site, then logs the removal against the current principal. Errors are logged
	''' and recorded but not rethrown.
	''' </summary>
	Private Shared Sub PurgePersonLastSeen(siteIDs As List(Of Guid), siteNames As String)

		Dim transactionID As Guid = Guid.Empty
		Dim siteParameters() As String = siteIDs.Select(Function(s, i) "@ID" + i.ToString).ToArray
		Dim siteParameterList As String = String.Join(",", siteParameters)
		' NOT EXISTS is evaluated per PersonLastSeen row, so a row stays while at least one alarm
		' for that person, credential and site remains. The site filter uses the same "@ID0,@ID1"
		' style parameter list as Purge.
		Dim sitePurgeSQL As String = "DELETE FROM PersonLastSeen WHERE NOT EXISTS " &
						 "(SELECT * FROM Alarm    WHERE Alarm.Person_ID = PersonLastSeen.Person_ID " &
						 "   AND Alarm.Credential_ID = PersonLastSeen.Credential_ID    AND Alarm.Site_ID = PersonLastSeen.Site_ID) " &
						 "AND PersonLastSeen.Site_ID IN ({0})"
		Dim systemLogMessage As String

		Try

			'Now purge the PersonLastSeen transactions that no longer have ay associated pass AND fail transactions
			Using dbConnection As DbConnection = GetNewConnection
				Try
					dbConnection.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				Using dbCommand As DbCommand = GetNewCommand(String.Format(sitePurgeSQL, siteParameterList), dbConnection, 0)

					For i As Integer = 0 To siteParameters.Length - 1
						dbCommand.Parameters.Add(CreateParameterCheckValue(siteParameters(i), DbDataType.UniqueIdentifier, siteIDs(i)))
					Next

					dbCommand.ExecuteNonQuery()
				End Using
			End Using


			systemLogMessage = String.Format("Removed people transactions with no transaction history{0}     Sites: {1}", Environment.NewLine, siteNames)

			'Store the purge ID and assign it to the subsequent records
			SystemTransaction.InsertNew(SystemTransactionType.Deleted, ObjectType.Transactions, transactionID, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, systemLogMessage, Nothing)
			' transactionID stays Guid.Empty, so the entry and its site items are written under
			' that ID.
			SystemTransactionItems.InsertNew(transactionID, "Site", siteIDs)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.Transactions, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, "Removal of people transactions failed", Nothing)
		End Try

	End Sub

#End Region

#Region "Purge Server Packages"

	''' <summary>
	''' Empties ServerPackage with TRUNCATE TABLE and logs the removal of all pending packages;
	''' failures are logged, recorded and rethrown with a localized message.
	''' </summary>
	Friend Shared Sub PurgeServerPackages()

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Try

			Using dbCon As DbConnection = GetNewConnection

				Try
					dbCon.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				' TRUNCATE TABLE takes no WHERE clause, so it removes every package row at once.
				Using dbCommand As DbCommand = GetNewCommand("TRUNCATE TABLE ServerPackage", dbCon, 0)

					dbCommand.ExecuteNonQuery()

				End Using
			End Using

			SystemTransaction.InsertNew(SystemTransactionType.Deleted, ObjectType.Configuration, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, "Removal of all pending packages", Nothing)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.Configuration, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, "Removal of all pending packages", Nothing)
			Throw New Exception(GetResource("ErrorEncounteredPurgingAllPendingPackages"), e)
		End Try

	End Sub

#End Region

	''' <summary>
	''' Deletes rows older than two days from TRANSACTIONS, TransactionRequest and TransactionDevice
	''' in one batch, and logs the run with Guid.Empty as principal. Errors are logged and recorded
	''' but not rethrown.
	''' </summary>
	Friend Shared Sub PurgeEPlexOperations()

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Try

			Using dbCon As DbConnection = GetNewConnection

				Try
					dbCon.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				' Age is measured with the server's GETDATE, in server local time, with no UTC
				' conversion as in the other purges. If a later statement in the batch fails, the
				' earlier ones may already have deleted their rows.
				Using dbCommand As DbCommand = GetNewCommand("DELETE FROM TRANSACTIONS WHERE TRANSACTIONDATE < DATEADD(DD,-2,GETDATE());" &
															 " DELETE FROM TransactionRequest WHERE TransactionDateTime < DATEADD(DD,-2,GETDATE());" &
															 " DELETE FROM TransactionDevice WHERE TransactionDateTime < DATEADD(DD,-2,GETDATE());" &
															 " ", dbCon, 0)
					dbCommand.ExecuteNonQuery()
				End Using
			End Using

			SystemTransaction.InsertNew(SystemTransactionType.Deleted, ObjectType.Configuration, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Purge all E-Plex operations older than 2 days", Nothing)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.Configuration, Guid.Empty, Guid.Empty, Nothing, Guid.Empty, Nothing, "Purge all E-Plex operations older than 2 days", Nothing)
		End Try

	End Sub

	''' <summary>
	''' Automatically purges the visit files
	''' </summary>
	''' <param name="purgeDays">The number of days to save the system log files</param>
	''' <param name="isSDK">True if purge was initiated from the SDK, false otherwise</param>
	Friend Shared Sub PurgeVisits(purgeDays As Integer, Optional isSDK As Boolean = False)

		' Deletes visits that departed before a cutoff set purgeDays before the end of today, plus
		' visits with no departure whose Status is above 2 and which arrived before that cutoff.
		' The run is logged under a title naming the SDK or the scheduler, and errors are logged
		' but not rethrown.
		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Dim transactionTitle As String
		If isSDK = True Then
			transactionTitle = "Deletion of visits through SDK"
		Else
			transactionTitle = "Scheduled deletion of visits"
		End If

		Dim purgeDate As DateTime
		Dim utcPurgeDate As Date
		Dim purgeTransactionsSQL As String
		Dim transactionEndDate As New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)

		Try

			' With purgeDays 90, the cutoff is 23:59:59 local time ninety days ago, converted to
			' UTC for @visitDate.
			purgeDate = transactionEndDate.AddDays(-purgeDays)
			utcPurgeDate = ConvertDateToUTCDate(purgeDate)
			' A visit with no departure and a Status of 2 or lower is kept regardless of its age.
			purgeTransactionsSQL = "DELETE FROM Visit WHERE Departure < @visitDate OR (Departure IS NULL AND [Status] > 2 AND Arrival < @visitDate)"

			Using dbCon As DbConnection = GetNewConnection
				Try
					dbCon.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				Using dbCommand As DbCommand = GetNewCommand(purgeTransactionsSQL, dbCon, 0)

					dbCommand.Parameters.Add(CreateParameterWithValue("@visitDate", DbDataType.DateTime, 8, utcPurgeDate))
					dbCommand.ExecuteNonQuery()

				End Using
			End Using

			SystemTransaction.InsertNew(SystemTransactionType.Added, ObjectType.Visit, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, String.Format("{0} older than {1}", transactionTitle, purgeDate), Nothing)

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.Visit, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, String.Format("{0} failed", transactionTitle), Nothing)
		End Try

	End Sub

	''' <summary>
	''' Builds a localized summary from sp_getTableSizes. It reports row counts and KB for Alarm,
	''' for the two system log tables combined and for ValvivioImage, plus the KB of all other
	''' tables together. An unreachable server or an error returns an empty string.
	''' </summary>
	Friend Shared Function GetTableSizes() As String

		If Not DatabaseState.CanConnect Then
			Return String.Empty
		End If

		Dim tableSize As String
		Dim alarmNumber As Long = 0
		Dim justAlarmSizeKB As Long = 0
		Dim valvivioImageNumber As Long = 0
		Dim justValvivioImageKB As Long = 0
		Dim systemTransactionNumber As Long = 0
		Dim systemTransactionKB As Long = 0
		Dim otherKB As Long = 0

		Using dbCon As DbConnection = GetNewConnection

			Try
				dbCon.Open()
			Catch e As Exception
				ErrorManagement.LogError(e.ToString)
				DatabaseState.CanConnect = False
				Return String.Empty
			End Try

			Try

				Using dbCommand As DbCommand = GetNewCommand("sp_getTableSizes", dbCon)
					dbCommand.CommandType = CommandType.StoredProcedure
					Using dataReader As DbDataReader = dbCommand.ExecuteReader
						If dataReader.HasRows Then
							Do While dataReader.Read
								' Each procedure row carries TableName, NumberOfRows and SizeInKB;
								' tables outside the named cases contribute only their size.
								Select Case dataReader("TableName").ToString
									Case "Alarm"
										alarmNumber = dataReader("NumberOfRows")
										justAlarmSizeKB = dataReader("SizeInKB")
									' The two system log tables are summed. Alarm and
									' ValvivioImage each take their single row.
									Case "SystemTransaction", "SystemTransactionItems"
										systemTransactionNumber += dataReader("NumberOfRows")
										systemTransactionKB += dataReader("SizeInKB")
									Case "ValvivioImage"
										valvivioImageNumber = dataReader("NumberOfRows")
										justValvivioImageKB = dataReader("SizeInKB")
									Case Else
										otherKB += dataReader("SizeInKB")
								End Select
							Loop

						End If
					End Using
				End Using

				' The resource "TableSizeMessage" receives seven values in order: alarm rows,
				' alarm KB, system log rows, system log KB, image rows, image KB and other KB. For
				' example, system log tables of 100 rows/64 KB and 20 rows/16 KB are reported as
				' 120 rows and 80 KB.
				tableSize = String.Format(GetResource("TableSizeMessage"), alarmNumber, justAlarmSizeKB, systemTransactionNumber, systemTransactionKB, valvivioImageNumber, justValvivioImageKB, otherKB)

			Catch e As Exception
				ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
				tableSize = String.Empty
			End Try

		End Using

		Return tableSize

	End Function

	''' <summary>
	''' Creates a Windows login for currentUser with master as its default database and adds it to
	''' the sysadmin server role, running three commands in one transaction. Returns True after the
	''' commit; a failure is logged and returns False without a commit. No CanConnect check is made.
	''' </summary>
	Friend Shared Function AddDatabaseUser(currentUser As String) As Boolean

		Using dbCon As DbConnection = GetNewConnection

			Try
				dbCon.Open()
			Catch e As Exception
				ErrorManagement.LogError(e.ToString)
				DatabaseState.CanConnect = False
				Return False
			End Try

			'Note: When creating a Windows user here, you must be connected to the master database
			Dim AddUserSQL As String = "CREATE LOGIN """ & If(currentUser, String.Empty).Replace("""", """""") & """ FROM WINDOWS WITH DEFAULT_DATABASE=[master]"
			' The name is placed in double quotes as a delimited identifier, with embedded double
			' quotes doubled; a Nothing name becomes an empty string.
			Dim AddRoleSQL As String = "ALTER SERVER ROLE [sysadmin] ADD MEMBER """ & If(currentUser, String.Empty).Replace("""", """""") & """"

			' The transaction is disposed at End Using, and when the Catch returns False it has
			' not been committed.
			Using dbTrans As DbTransaction = dbCon.BeginTransaction

				Try

					' Switches the connection to master, as the note above requires, before the
					' login statements run.
					Using dbCommand As DbCommand = GetNewCommand("USE [master]", dbCon)
						dbCommand.Transaction = dbTrans
						dbCommand.ExecuteNonQuery()
					End Using

					Using dbCommand As DbCommand = GetNewCommand(AddUserSQL, dbCon)
						dbCommand.Transaction = dbTrans
						dbCommand.ExecuteNonQuery()
					End Using

					Using dbCommand As DbCommand = GetNewCommand(AddRoleSQL, dbCon)
						dbCommand.Transaction = dbTrans
						dbCommand.ExecuteNonQuery()
					End Using

					dbTrans.Commit()

					Return True

				Catch e As Exception
					ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
					Return False
				End Try

			End Using

		End Using

	End Function

	''' <summary>
	''' Drops the login named by currentUser from master in one batch. Returns True when the batch
	''' runs and False when opening or executing fails, with the error logged; no CanConnect check
	''' is made.
	''' </summary>
	Friend Shared Function RemoveDatabaseUser(currentUser As String) As Boolean

		'Note: When creating a Windows user here, you must be connected to the master database
		Dim removeUserSQL As String = "USE [master]; DROP LOGIN """ & If(currentUser, String.Empty).Replace("""", """""") & """;"

		Using dbCon As DbConnection = GetNewConnection

			Try
				dbCon.Open()
			Catch e As Exception
				ErrorManagement.LogError(e.ToString)
				DatabaseState.CanConnect = False
				Return False
			End Try

			Try

				Using dbCommand As DbCommand = GetNewCommand(removeUserSQL, dbCon)
					dbCommand.ExecuteNonQuery()
				End Using

				Return True

			Catch e As Exception
				ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
				Return False
			End Try

		End Using

	End Function

	''' <summary>
	''' Returns the sites in the principal's working set for its current session, plus every deleted
	''' site, as a DataTable with ID, Name, Description and Deleted. Returns Nothing when the server
	''' is unreachable or the connection does not open.
	''' </summary>
	Friend Shared Function GetAllSites(principal As Global.Valvivio.ValvivioPrincipal) As DataTable

		If Not DatabaseState.CanConnect Then
			Return Nothing
		End If

		Dim dt As New DataTable

		Using dbCon As DbConnection = GetNewConnection

			If Not OpenConnection(dbCon) Then
				Return Nothing
			End If

			' UNION removes duplicate rows, so a deleted site that is also a working site appears
			' once. ORDER BY Deleted, Name puts non-deleted sites first, with each group sorted by
			' name.
			Using dbCommand As DbCommand = GetNewCommand("SELECT ID, Name, [Description], Deleted FROM [Site] INNER JOIN ValvivioPrincipalWorkingSites ON [Site].ID = ValvivioPrincipalWorkingSites.Site_ID WHERE ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @PrincipalID AND ValvivioPrincipalWorkingSites.Session_ID = @SessionID UNION SELECT ID, Name, [Description], Deleted FROM [Site] WHERE Deleted = 1 ORDER BY Deleted, Name", dbCon)

				dbCommand.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, principal.ID))
				dbCommand.Parameters.Add(CreateParameterWithValue("@SessionID", DbDataType.UniqueIdentifier, principal.SessionID))
				Using DBDA As DbDataAdapter = GetNewDataAdapter(dbCommand)
					DBDA.Fill(dt)
				End Using

			End Using

		End Using

		Return dt

	End Function

	''' <summary>
	''' Runs sp_purgeDeleted with the current principal's ID and this machine's name. Success is not
	''' logged here; failures are logged, recorded and rethrown with a localized message.
	''' </summary>
	Friend Shared Sub PurgeDeleted()

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		' The ID is read before the Try, so the Catch can attribute a failure to this principal.
		Dim principalID As Guid = TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID

		Try

			Using dbCon As DbConnection = GetNewConnection

				Try
					dbCon.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Exit Sub
				End Try

				Using dbCommand As DbCommand = GetNewCommand("sp_purgeDeleted", dbCon, 0)
					dbCommand.CommandType = CommandType.StoredProcedure

					dbCommand.Parameters.Add(CreateParameterWithValue("@principalID", Enums.DbDataType.UniqueIdentifier, 16, principalID))
					dbCommand.Parameters.Add(CreateParameterWithValue("@workStation", Enums.DbDataType.NVarChar, 255, Environment.MachineName))

					dbCommand.ExecuteNonQuery()

				End Using
			End Using
		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, principalID, Nothing, "Purge of all deleted people and devices with no event history failed", Nothing)
			Throw New Exception(GetResource("ErrorEncounteredPurgingAllDeleted"), e)
		End Try

	End Sub

	''' <summary>
	''' Shrinks stored images of type 0 whose Contents exceed originalImageSize bytes to
	''' targetImageSize, one image at a time on a single connection, and returns how many were
	''' rewritten. A failure on one image is logged and that image is skipped; an unreachable server
	''' or an open failure returns 0.
	''' </summary>
	Friend Shared Function ResizeImages(originalImageSize As Integer, targetImageSize As Integer) As Integer

		If Not DatabaseState.CanConnect Then
			Return 0
		End If

		Dim numberOfImagesReloaded As Integer = 0

		Try

			' All IDs are collected, and the reader closed, before any image is loaded or updated,
			' so the per-image commands can run on the same connection.
			Dim imageList As New List(Of Guid)

			' get all images with original size
			Using dbCon As DbConnection = GetNewConnection

				Try
					dbCon.Open()
				Catch e As Exception
					ErrorManagement.LogError(e.ToString)
					DatabaseState.CanConnect = False
					Return 0
				End Try

				' DATALENGTH compares stored byte counts, so originalImageSize is in bytes; for
				' example, 200000 selects images larger than 200000 bytes.
				Using dbCommand As DbCommand = GetNewCommand("SELECT ID FROM ValvivioImage WHERE [Type] = 0 AND DATALENGTH(Contents) > @Size", dbCon, 0)

					dbCommand.Parameters.Add(CreateParameterWithValue("@Size", DbDataType.Int, 4, originalImageSize))

					Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
						If dbDataReader.HasRows Then
							Do While dbDataReader.Read
								imageList.Add(CType(dbDataReader.Item("ID"), Guid))
							Loop
						End If
					End Using
				End Using

				For Each imageId As Guid In imageList

					Dim imageBytes As Byte() = Nothing
					' Png is used when no row is read or when GetImageFormat returns Nothing for
					' the stored extension.
					Dim imageFormat As Imaging.ImageFormat = Imaging.ImageFormat.Png

					' gets the image and extension
					Using dbCommand As DbCommand = GetNewCommand("SELECT Contents, Extension FROM ValvivioImage WHERE ID = @ID", dbCon)

						dbCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, imageId))

						Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
							If dbDataReader.HasRows AndAlso dbDataReader.Read Then
								imageBytes = CType(dbDataReader.Item("Contents"), Byte())
								imageFormat = Global.Valvivio.ValvivioImage.GetImageFormat(CType(dbDataReader.Item("Extension"), Enums.ImageExtension))
								If imageFormat Is Nothing Then
									imageFormat = Imaging.ImageFormat.Png
								End If
							End If
						End Using
					End Using

					' resize the image
					Try
						' When ResizeImage returns Nothing, the row is left as it is and is not
						' counted.
						Dim resizedImage As Byte() = Global.Valvivio.ValvivioImage.ResizeImage(imageBytes, targetImageSize, imageFormat)
						If Not resizedImage Is Nothing Then

							' update the database to resized image
							Using dbCommand As DbCommand = GetNewCommand("UPDATE ValvivioImage SET [Contents] = @Contents WHERE ID = @ID", dbCon)

								dbCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, imageId))
								dbCommand.Parameters.Add(CreateParameterWithValue("@Contents", DbDataType.Image, -1, resizedImage))

								dbCommand.ExecuteNonQuery()

							End Using
							' An image is counted only after its UPDATE returns, so the result
							' equals the number of rows rewritten.
							numberOfImagesReloaded += 1
						End If
					Catch ex As Exception
						ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
						Continue For
					End Try

				Next
			End Using

		Catch ex As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
		End Try

		Return numberOfImagesReloaded

	End Function

#Region "Database Backup Location"

	''' <summary>
	''' Cancels the purge by date process by setting the RunPurgeInChunks status to false.
	''' </summary>
	Friend Shared Sub CancelPurgeByDate()

		' With no WHERE clause, every DatabaseMaintenance row gets RunPurgeInChunks = 0. No
		' CanConnect check is made, and an open failure just returns.
		Dim cancelPurgeSQL As String = "UPDATE DatabaseMaintenance SET RunPurgeInChunks = 0"

		Using dbCon As DbConnection = GetNewConnection

			If Not OpenConnection(dbCon) Then
				Exit Sub
			End If

			Using dbCommand As DbCommand = GetNewCommand(cancelPurgeSQL, dbCon)

				dbCommand.ExecuteNonQuery()

			End Using
		End Using

	End Sub

	''' <summary>
	''' Get the database backup location.
	''' </summary>
	''' <returns>NULL on error, EMPTY STRING if not set, the database backup location otherwise.</returns>
	''' <remarks></remarks>
	Public Shared Function GetDatabaseBackupLocation() As String

		' Returns Nothing when the server is unreachable or the open fails, which callers can tell
		' apart from the empty string used for not set.
		If Not DatabaseState.CanConnect Then
			Return Nothing
		End If

		Dim location As String = String.Empty

		Using dbCon As DbConnection = GetNewConnection

			If OpenConnection(dbCon) = False Then
				Return Nothing
			End If

			Using dbCommand As DbCommand = GetNewCommand("SELECT Location FROM ScheduledTask WHERE ID = @ID", dbCon)

				dbCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, DatabaseMaintenance.ManualBackupID))

				Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
					If dbDataReader.HasRows = True Then
						dbDataReader.Read()
						' The ManualBackupID task's stored Location is returned unchanged unless
						' it is null, empty or the marker "L"; in those cases the server's current
						' BackupDirectory is returned instead.
						If dbDataReader.Item("Location") Is DBNull.Value OrElse
						 dbDataReader.Item("Location") = "L" OrElse
						 String.IsNullOrEmpty(CType(dbDataReader.Item("Location"), String)) Then

							Return GetLocalDatabaseBackupLocation()

						Else
							Return CStr(dbDataReader.Item("Location"))
						End If
					End If
				End Using
			End Using
		End Using

		' Reached only when no ScheduledTask row has the ManualBackupID ID, so the empty string
		' means no location is set.
		Return location

	End Function

	''' <summary>
	''' Set the database backup location.
	''' </summary>
	''' <returns>Nothing</returns>
	Public Shared Sub SetDatabaseBackupLocation(databaseBackupLocation As String)

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		' The principal's ID is written as LastUpdateBy and into the log entries, so the thread
		' principal must be a ValvivioPrincipal when this runs.
		Dim principal As Global.Valvivio.ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)

		Dim rowsAffected As Integer
		' Every ScheduledTask row with a Type below 2 receives the same location, so tasks of type
		' 0 and 1 share one folder.
		Dim updateTimeSQL As String = "UPDATE ScheduledTask SET Location = @Location, LastUpdate = GETUTCDATE(), LastUpdateBy = @LastUpdateBy WHERE [Type] < 2"

		' Storing "L" instead of the path lets the location follow the server's BackupDirectory if
		' it changes later; GetDatabaseBackupLocation turns "L" back into the current directory.
		If databaseBackupLocation = GetLocalDatabaseBackupLocation() Then
			databaseBackupLocation = "L"
		End If

		Using dbCon As DbConnection = GetNewConnection
			If OpenConnection(dbCon) = False Then
				Exit Sub
			End If

			Using dbCommand As DbCommand = GetNewCommand(updateTimeSQL, dbCon)

				dbCommand.Parameters.Add(CreateParameterWithValue("@Location", DbDataType.NVarChar, 255, databaseBackupLocation))
				dbCommand.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, principal.ID))

				rowsAffected = dbCommand.ExecuteNonQuery()

			End Using

			' When no task rows match, the update affects nothing and an error entry is written
			' instead. Both entries are written on the connection that is already open.
			If rowsAffected < 1 Then
				SystemTransaction.InsertNew(dbCon, SystemTransactionType.[Error], ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, principal.ID, Nothing, "Error updating database backup location", Nothing)
			Else
				SystemTransaction.InsertNew(dbCon, SystemTransactionType.Updated, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, principal.ID, Nothing, "Updated database backup location", Nothing)
			End If
		End Using


	End Sub

	''' <summary>
	''' Reads BackupDirectory from the server through SMO. BackupDatabase changes this property only
	''' while a backup to a custom location runs.
	''' </summary>
	Friend Shared Function GetLocalDatabaseBackupLocation() As String

		Return CType(GetSQLServer.Properties("BackupDirectory").Value, String)

	End Function

#End Region

	''' <summary>
	''' True when a SQL login named Aurora_RO_User exists. sys.sql_logins lists only SQL Server
	''' authentication logins, so a Windows login with that name is not found.
	''' </summary>
	Public Shared Function CheckIfDatabaseUserExists() As Boolean

		If Not DatabaseState.CanConnect Then
			Return False
		End If

		Const readSQL As String = "SELECT Name FROM sys.sql_logins WHERE Name = @Name"

		Using dbCon As DbConnection = GetNewConnection

			If OpenConnection(dbCon) = False Then
				Return False
			End If

			Using dbCommand As DbCommand = GetNewCommand(readSQL, dbCon)

				dbCommand.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 20, "Aurora_RO_User"))

				Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
					If dbDataReader.HasRows = True Then
						Return True
					Else
						Return False
					End If

				End Using
			End Using
		End Using

	End Function

	''' <summary>
	''' Creates the SQL login Aurora_RO_User with the given password, maps it to a user in AURORA,
	''' grants SELECT on every table and then denies SELECT on the listed tables. Returns True with
	''' an Updated log entry when the batch runs, and False with an error entry when it fails or the
	''' connection does not open.
	''' </summary>
	Public Shared Function SetDatabaseUser(newPassword As String) As Boolean

		If Not DatabaseState.CanConnect Then
			Return False
		End If

		Dim principal As Global.Valvivio.ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)

		' The password sits in a string literal with single quotes doubled, and Nothing becomes an
		' empty password. DENY takes precedence over the GRANT issued through sp_msforeachtable,
		' so the listed tables stay unreadable for this user.
		Dim addDatabaseUserSQL As String = "USE [master] " +
									 "CREATE LOGIN Aurora_RO_User " +
									 "WITH PASSWORD = '" + If(newPassword, String.Empty).Replace("'", "''") + "', " +
									 "DEFAULT_DATABASE = AURORA; " +
									 "USE AURORA " +
									 "CREATE USER Aurora_RO_User FOR LOGIN Aurora_RO_User; " +
									 "EXEC sp_msforeachtable ""GRANT Select On ? To Aurora_RO_User; """ +
									 "DENY Select On ApplicationContact To Aurora_RO_User " +
									 "DENY Select On AvailableLicenses To Aurora_RO_User " +
									 "DENY Select On DatabaseMaintenance To Aurora_RO_User " +
									 "DENY Select On FailedLoginAttempts To Aurora_RO_User " +
									 "DENY Select On ValvivioIdentity To Aurora_RO_User " +
									 "DENY Select On ValvivioMetaData To Aurora_RO_User " +
									 "DENY Select On ValvivioPrincipal To Aurora_RO_User " +
									 "DENY Select On ValvivioPrincipalPreferences To Aurora_RO_User " +
									 "DENY Select On ValvivioPrincipalRoles To Aurora_RO_User " +
									 "DENY Select On ValvivioPrincipalSites To Aurora_RO_User " +
									 "DENY Select On ValvivioPrincipalWorkingSites To Aurora_RO_User " +
									 "DENY Select On License To Aurora_RO_User " +
									 "DENY Select On Lockdown To Aurora_RO_User " +
									 "DENY Select On ViewFilterPrincipals To Aurora_RO_User"


		Using dbCon As DbConnection = GetNewConnection

			If OpenConnection(dbCon) = False Then
				Return False
			End If

			' Add read only user
			Using dbCommand As DbCommand = GetNewCommand(addDatabaseUserSQL, dbCon)

				Try
					dbCommand.ExecuteNonQuery()
					SystemTransaction.InsertNew(dbCon, SystemTransactionType.Updated, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, principal.ID, Nothing, "Added read-only database user", Nothing)
					Return True
				Catch e As Exception
					SystemTransaction.InsertNew(dbCon, SystemTransactionType.[Error], ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, principal.ID, Nothing, "Error adding read-only database user", Nothing)
					Return False
				End Try

			End Using
		End Using

	End Function

	''' <summary>
	''' Sets a new password for Aurora_RO_User and keeps AURORA as its default database. Returns
	''' True with an Updated log entry, or False with an error entry.
	''' </summary>
	Public Shared Function ChangeDatabaseUserPassword(newPassword As String) As Boolean

		If Not DatabaseState.CanConnect Then
			Return False
		End If

		Dim principal As Global.Valvivio.ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)

		' The password goes into the statement text with single quotes doubled, and Nothing
		' becomes an empty password.
		Dim addDatabaseUserSQL As String = "ALTER LOGIN Aurora_RO_User " +
									 "With PASSWORD = '" + If(newPassword, String.Empty).Replace("'", "''") + "', " +
									 "DEFAULT_DATABASE = AURORA;"

		Using dbCon As DbConnection = GetNewConnection

			If OpenConnection(dbCon) = False Then
				Return False
			End If

			' Add read only user
			Using dbCommand As DbCommand = GetNewCommand(addDatabaseUserSQL, dbCon)
				dbCommand.Parameters.Add(CreateParameterWithValue("@Password", DbDataType.NVarChar, 100, newPassword))

				Try
					dbCommand.ExecuteNonQuery()
					SystemTransaction.InsertNew(dbCon, SystemTransactionType.Updated, ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, principal.ID, Nothing, "Updated read-only database user password", Nothing)
					Return True
				Catch e As Exception
					SystemTransaction.InsertNew(dbCon, SystemTransactionType.[Error], ObjectType.DatabaseMaintenance, Guid.Empty, Guid.Empty, Nothing, principal.ID, Nothing, "Error updating read-only database user password", Nothing)
					Return False
				End Try

			End Using
		End Using

	End Function

	''' <summary>
	''' Runs the stored procedure PurgeDeletedPeoplePhotos with the current principal and machine
	''' name. Success is not logged here; failures are logged, recorded against ValvivioImage and
	''' rethrown.
	''' </summary>
	Friend Shared Sub PurgeDeletedPeoplePhotos()

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Dim principalID As Guid = TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID

		Try

			Using dbCon As DbConnection = GetNewConnection

				If OpenConnection(dbCon) = False Then
					Exit Sub
				End If

				Using dbCommand As DbCommand = GetNewCommand("PurgeDeletedPeoplePhotos", dbCon, 0)
					dbCommand.CommandType = CommandType.StoredProcedure
					dbCommand.Parameters.Add(CreateParameterWithValue("@principalID", DbDataType.UniqueIdentifier, 16, principalID))
					dbCommand.Parameters.Add(CreateParameterWithValue("@workStation", DbDataType.NVarChar, 255, Environment.MachineName))

					dbCommand.ExecuteNonQuery()

				End Using
			End Using
		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
			SystemTransaction.InsertNew(SystemTransactionType.[Error], ObjectType.ValvivioImage, Guid.Empty, Guid.Empty, Nothing, TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, Nothing, "Removal of all deleted people photos", Nothing)
			Throw New Exception("Error encountered during removal of all deleted people photos", e)
		End Try

	End Sub

	''' <summary>
	''' Counts sites not marked deleted. The value -1 means the server was unreachable, the
	''' connection did not open or the query failed.
	''' </summary>
	Friend Shared Function NumberOfSitesInTheSystem() As Integer

		If Not DatabaseState.CanConnect Then
			Return -1
		End If

		Dim numberOfSites As Integer = -1

		Try

			Using dbCon As DbConnection = GetNewConnection

				If OpenConnection(dbCon) = False Then
					Return numberOfSites
				End If

				Using dbCommand As DbCommand = GetNewCommand("SELECT COUNT(ID) AS SiteCount FROM [Site] WHERE Deleted = 0", dbCon)

					Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
						If dbDataReader.HasRows = True Then
							dbDataReader.Read()
							numberOfSites = CType(dbDataReader("SiteCount"), Integer)
						End If
					End Using
				End Using
			End Using

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
		End Try

		Return numberOfSites

	End Function

	''' <summary>
	''' Fills in the server version text, the folder holding the AURORA data file and the count of
	''' non-deleted sites, using three queries on one connection. The outputs start as empty strings
	''' and -1 and keep those values for anything not read.
	''' </summary>
	Friend Shared Sub GetDatabaseInfo(ByRef databaseVersion As String, ByRef databaseFileLocation As String, ByRef numberOfSites As Integer)

		databaseVersion = String.Empty
		databaseFileLocation = String.Empty
		numberOfSites = -1

		If Not DatabaseState.CanConnect Then
			Exit Sub
		End If

		Dim majorVersion As Integer

		' Cuts the file name off physical_name by reversing the string and finding the last
		' backslash. For "D:\Data\AURORA.mdf" (18 characters), the reversed string has its first
		' backslash at position 11, so RIGHT keeps 18-11+1 = 8 characters, "\ataD\:D", which
		' reverses to "D:\Data\". type_desc 'ROWS' limits the query to data files.
		Dim fileLocationSQL As String = "SELECT REVERSE(RIGHT(REVERSE(physical_name),(LEN(physical_name)-CHARINDEX('\', REVERSE(physical_name),1))+1)) AS FileLocation " &
										"FROM sys.master_files WHERE database_id = DB_ID(N'AURORA') AND type_desc = 'ROWS'"


		Try

			Using dbCon As DbConnection = GetNewConnection

				If OpenConnection(dbCon) = False Then
					Exit Sub
				End If

				' Same query as DatabaseVersion; here the major version is needed only for the
				' default-path comparison below.
				Using dbCommand As DbCommand = GetNewCommand("SELECT @@version AS ServerVersion, @@MICROSOFTVERSION / 0x01000000", dbCon)

					Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
						If dbDataReader.HasRows AndAlso dbDataReader.Read Then
							databaseVersion = CType(dbDataReader(0), String)
							majorVersion = CType(dbDataReader(1), Integer)
						End If
					End Using
				End Using

				Using dbCommand As DbCommand = GetNewCommand(fileLocationSQL, dbCon)

					Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
						If dbDataReader.HasRows = True AndAlso dbDataReader.Read Then
							databaseFileLocation = CType(dbDataReader("FileLocation"), String)
						End If
					End Using
				End Using

				Using dbCommand As DbCommand = GetNewCommand("SELECT COUNT(ID) AS SiteCount FROM [Site] WHERE Deleted = 0", dbCon)

					Using dbDataReader As DbDataReader = dbCommand.ExecuteReader
						If dbDataReader.HasRows = True Then
							dbDataReader.Read()
							numberOfSites = CType(dbDataReader("SiteCount"), Integer)
						End If
					End Using
				End Using
			End Using
			'Only if it's the default value do we want to set it to empty. But the destinction is lost because 0 or -1 results in the default value
			If databaseFileLocation = String.Format("C:\Program Files\Microsoft SQL Server\MSSQL{0}.AURORA\MSSQL\DATA\", majorVersion) Then
				' With majorVersion 15, the folder is compared with "C:\Program Files\Microsoft
				' SQL Server\MSSQL15.AURORA\MSSQL\DATA\", and a match is reported as an empty
				' string. The comparison is case-sensitive, so a path that differs only in letter
				' case is returned unchanged.
				databaseFileLocation = String.Empty
			End If

		Catch e As Exception
			ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.ToString, e.StackTrace))
		End Try


	End Sub

End Class
End Namespace
