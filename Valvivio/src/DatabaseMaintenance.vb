' Provides the business layer for database administration: backup, restore, purging, shrink,
' reindex, size and location queries, read-only user setup and a background version check. Almost
' every call is forwarded to DAL.DatabaseMaintenance or DAL.Common. Most methods first require the
' current thread's principal to be a ValvivioPrincipal in the Master role and throw
' SecurityException otherwise. A few shared methods instead return an empty string or -1 to
' callers without the right principal or role. Backup, Restore and BackupFileExists log failures
' from the DAL call through ErrorManagement and rethrow them as ValvivioDatabaseException.
' PurgeByDate is the one method that builds and runs SQL itself, all on one connection that it
' opens and disposes.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Threading
Imports Valvivio.Enums

Public Class DatabaseMaintenance

    ''' <summary>
    ''' Backing field for DatabaseUpdateBGWorker. It is Shared, so one worker serves the whole
    ''' process, and it stays Nothing until the property is first read.
    ''' </summary>
    Private Shared _databaseUpdateBGWorker As BackgroundWorker
    ''' <summary>
    ''' Creates the worker on first read, with progress reporting on and
    ''' DAL.Common.CheckDatabaseVersion as its DoWork handler. The handler is attached only inside
    ''' the Nothing branch, so later reads return the same worker without adding the handler again.
    ''' Callers start it with RunWorkerAsync and attach any progress or completion handlers
    ''' themselves.
    ''' </summary>
    Public Shared ReadOnly Property DatabaseUpdateBGWorker As BackgroundWorker
        Get
            If _databaseUpdateBGWorker Is Nothing Then
                _databaseUpdateBGWorker = New BackgroundWorker()
                _databaseUpdateBGWorker.WorkerReportsProgress = True
                AddHandler _databaseUpdateBGWorker.DoWork, AddressOf DAL.Common.CheckDatabaseVersion
            End If

            Return _databaseUpdateBGWorker
        End Get
    End Property

    ''' <summary>
    ''' Instance wrapper over DAL.Common.IsLocalServer with no role check.
    ''' </summary>
    Public Function IsLocalServer() As Boolean
        Return DAL.Common.IsLocalServer
    End Function

    ''' <summary>
    ''' Has no role check. Each of the three handlers logs the exception's full text followed by its
    ''' stack trace, then throws a new ValvivioDatabaseException that carries only the message. The
    ''' original type and stack survive only in the log.
    ''' </summary>
    Public Function BackupFileExists() As Boolean
        Try
            Return DAL.DatabaseMaintenance.BackupFileExists
        Catch ex As ValvivioDatabaseException
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            Throw New ValvivioDatabaseException(ex.Message)
        Catch ex As Microsoft.SqlServer.Management.Common.ConnectionFailureException
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            Throw New ValvivioDatabaseException(ex.Message)
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            Throw New ValvivioDatabaseException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' backupPath and backupFile are ByRef, so any values the DAL backup writes into them reach the
    ''' caller. manualBackup is passed through unchanged.
    ''' </summary>
    Public Sub Backup(ByRef backupPath As String,
                      ByRef backupFile As String,
                      Optional manualBackup As Boolean = False)

        ' The caller must be a ValvivioPrincipal in the Master role. Otherwise a SecurityException
        ' is thrown before any database work.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        Try
            DAL.DatabaseMaintenance.BackupDatabase(backupPath,
                                                   backupFile,
                                                   manualBackup)

        Catch ex As Microsoft.SqlServer.Management.Smo.SmoException
            ' The SmoException handler builds two texts: a detailed log entry, and a shorter
            ' thrown message that names only the deepest nested cause.
            Dim innerEx As String = String.Empty

            If Not ex.InnerException Is Nothing Then
                innerEx = ex.InnerException.ToString()
            End If

            ' The log text starts as the SMO message, a blank line, and the full ToString of the
            ' direct inner exception.
            Dim message As String = String.Format("{1}{0}{0}{2}",
                                                  Environment.NewLine,
                                                  ex.Message,
                                                  innerEx)
            Dim lastException As String = String.Empty

            ' Walks below the direct inner exception, appending each deeper message on its own
            ' line and keeping the last one seen. Example: a SmoException wrapping A, which wraps
            ' B, which wraps C, visits B then C, so lastException becomes C's message. If A has no
            ' inner exception the loop never runs and lastException stays empty.
            If Not ex.InnerException Is Nothing Then
                Dim transExp As Exception = ex.InnerException
                While Not transExp.InnerException Is Nothing
                    transExp = transExp.InnerException
                    lastException = transExp.Message.ToString()
                    message = message & transExp.Message & Environment.NewLine
                End While
            End If
            ErrorManagement.LogError(message)
            ' The thrown message is the SMO message, a blank line, then the deepest cause found
            ' above, or nothing if there was none.
            Throw New ValvivioDatabaseException(String.Format("{1}{0}{0}{2}",
                                                             Environment.NewLine,
                                                             ex.Message,
                                                             lastException))
        Catch ex As Microsoft.SqlServer.Management.Common.ConnectionFailureException
            ' Connection failures here are rethrown as ValvivioDatabaseException without an entry
            ' in the error log.
            Throw New ValvivioDatabaseException(ex.Message)
        Catch ex As Exception
            ' Any other failure is logged with its full text and stack trace before it is rethrown
            ' as ValvivioDatabaseException.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            Throw New ValvivioDatabaseException(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Every exception from the restore is logged and rethrown as ValvivioDatabaseException. False
    ''' is therefore returned only when RestoreDatabase itself returned False without throwing.
    ''' </summary>
    Public Function Restore(restoreFile As String) As Boolean

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        Dim result As Boolean

        Try
            result = DAL.DatabaseMaintenance.RestoreDatabase(restoreFile)

        Catch ex As Microsoft.SqlServer.Management.Smo.SmoException
            ' Same two-text handling as in Backup: the full inner exception goes to the log and
            ' the deepest nested message goes into the thrown exception.
            Dim innerEx As String = String.Empty

            If Not ex.InnerException Is Nothing Then
                innerEx = ex.InnerException.ToString()
            End If

            Dim message As String = String.Format("{1}{0}{0}{2}", Environment.NewLine, ex.Message, innerEx)
            Dim lastException As String = String.Empty

            If Not ex.InnerException Is Nothing Then
                Dim transExp As Exception = ex.InnerException
                While Not transExp.InnerException Is Nothing
                    transExp = transExp.InnerException
                    lastException = transExp.Message.ToString()
                    message = message & transExp.Message & Environment.NewLine
                End While
            End If

            ErrorManagement.LogError(message)
            Throw New ValvivioDatabaseException(String.Format("{1}{0}{0}{2}", Environment.NewLine, ex.Message, lastException))

        Catch ex As Microsoft.SqlServer.Management.Common.ConnectionFailureException
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            Throw New ValvivioDatabaseException(ex.Message)

        Catch ex As ValvivioDatabaseException
            ' A ValvivioDatabaseException from the DAL is logged by its message only, without a
            ' stack trace, and rethrown as a new instance.
            ErrorManagement.LogError(ex.Message)
            Throw New ValvivioDatabaseException(ex.Message)

        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            Throw New ValvivioDatabaseException(ex.Message)
        End Try

        'Release all needed objects and caches after restore 
        If result Then
            ' Runs only after a successful restore. It releases held licenses, clears the recorded
            ' software connections, then writes a system log transaction of type 21 with no
            ' further details. A failure in these steps is swallowed, so it cannot turn a
            ' completed restore into an error.
            Try
                DAL.AvailableLicenses.ReleaseAll()
                DAL.SoftwareConnections.ClearAllConnections()
                ' this need to go on the transaction table
                Valvivio.SystemTransaction.InsertNew(21, ObjectType.SystemLog, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Catch ex As Exception
                'ignore, can not log an error into the log
            End Try
        End If

        ' A False result from the DAL skips the cleanup above and is returned as is.
        Return result

    End Function

    ''' <summary>
    ''' firstDate and lastDate are ByRef outputs that the DAL fills for the given sites.
    ''' </summary>
    Public Sub CalculateTransactionDates(siteIDs As List(Of Guid),
                                         ByRef firstDate As DateTime,
                                         ByRef lastDate As DateTime)

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException
        ' An empty site list is rejected with ArgumentNullException carrying the localized
        ' PleaseSelectSite text, so the DAL is never called with no sites.
        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, GetResource("PleaseSelectSite"))

        DAL.DatabaseMaintenance.CalculateTransactionDates(siteIDs, firstDate, lastDate)

    End Sub

    ''' <summary>
    ''' Returns the DAL's DataSet for the given sites, behind the same Master check and empty-list
    ''' rejection as CalculateTransactionDates.
    ''' </summary>
    Public Function DailyCounts(siteIDs As List(Of Guid)) As DataSet

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException
        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, GetResource("PleaseSelectSite"))

        Return DAL.DatabaseMaintenance.DailyCounts(siteIDs)

    End Function

    ''' <summary>
    ''' Shrink and ShrinkUsingSQL call two separate DAL routines behind the same Master gate; this
    ''' class does not choose between them. Like most methods below, they do not wrap DAL
    ''' exceptions, which reach the caller unchanged.
    ''' </summary>
    Public Sub Shrink()

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.Shrink()

    End Sub

    Public Sub ShrinkUsingSQL()

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.ShrinkUsingSQL()

    End Sub

    ''' <summary>
    ''' Master-only; forwards straight to the DAL reindex.
    ''' </summary>
    Public Sub Reindex()

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.Reindex()

    End Sub

    ''' <summary>
    ''' Not role-gated. Returns a Double from the DAL and also fills dbSize and dbLogSize through
    ''' ByRef.
    ''' </summary>
    Public Function DatabaseSize(ByRef dbSize As Double, ByRef dbLogSize As Double) As Double

        Return DAL.DatabaseMaintenance.DatabaseSize(dbSize, dbLogSize)

    End Function

    ''' <summary>
    ''' All four parameters are ByRef outputs filled by the DAL; Master only.
    ''' </summary>
    Public Sub GetDatabaseLocation(ByRef dbStatus As String,
                                   ByRef dbLogStatus As String,
                                   ByRef dbLocation As String,
                                   ByRef dbLogLocation As String)

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.GetDatabaseLocation(dbStatus, dbLogStatus, dbLocation, dbLogLocation)

    End Sub


    ''' <summary>
    ''' Passes the new location to the DAL exactly as given.
    ''' </summary>
    Public Sub SetDatabaseLocation(dbLocation As String)

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.SetDatabaseLocation(dbLocation)

    End Sub

    ''' <summary>
    ''' Shared and not role-gated, so it reads nothing from Thread.CurrentPrincipal.
    ''' </summary>
    Public Shared Function IsSQLServerExpress() As Boolean

        Return DAL.DatabaseMaintenance.IsSQLServerExpress

    End Function

    ''' <summary>
    ''' majorVersion is ByRef with a default of 11. A caller that passes a variable sees whatever
    ''' the DAL writes into it; a caller that omits it cannot see that value.
    ''' </summary>
    Public Function DatabaseVersion(Optional ByRef majorVersion As Integer = 11) As String

        Return DAL.DatabaseMaintenance.DatabaseVersion(majorVersion)

    End Function

    ''' <summary>
    ''' The Boolean result comes from the DAL, and lastBackupDate is filled through ByRef. No role
    ''' check.
    ''' </summary>
    Public Function LastManualBackup(ByRef lastBackupDate As DateTime) As Boolean

        Return DAL.DatabaseMaintenance.LastManualBackup(lastBackupDate)

    End Function

    ''' <summary>
    ''' There are three Purge overloads, all Master-only: one with no arguments, one with a day
    ''' count and an isSDK flag, and one detailed form taking sites, transaction types, a date range
    ''' and cleanup switches. Each passes its arguments to the DAL overload of the same shape.
    ''' </summary>
    Public Sub Purge()

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.Purge()

    End Sub

    Public Sub Purge(purgeDays As Integer, Optional isSDK As Boolean = False)

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.Purge(purgeDays, isSDK)

    End Sub

    ''' <summary>
    ''' All nine arguments are forwarded unchanged and in the same order.
    ''' </summary>
    Public Sub Purge(siteIDs As List(Of Guid),
                     siteNames As String,
                     transactionTypes As List(Of TransactionType),
                     allDates As Boolean,
                     startTime As DateTime,
                     endTime As DateTime,
                     deleteSystemLogs As Boolean,
                     compressDatabase As Boolean,
                     deletePersonLastSeen As Boolean)

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.Purge(siteIDs,
                                      siteNames,
                                      transactionTypes,
                                      allDates,
                                      startTime,
                                      endTime,
                                      deleteSystemLogs,
                                      compressDatabase,
                                      deletePersonLastSeen)

    End Sub

    ''' <summary>
    ''' Mirrors the first two Purge overloads: Master-only, with or without a day count and isSDK
    ''' flag.
    ''' </summary>
    Public Sub PurgeSystemLog()

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.PurgeSystemLog()

    End Sub

    Public Sub PurgeSystemLog(purgeDays As Integer, Optional isSDK As Boolean = False)

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.PurgeSystemLog(purgeDays, isSDK)

    End Sub

    Public Sub PurgeServerPackages()

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.PurgeServerPackages()

    End Sub

    ''' <summary>
    ''' Returns the DAL's table-size report as a single string.
    ''' </summary>
    Public Function GetTableSizes() As String

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        Return DAL.DatabaseMaintenance.GetTableSizes()

    End Function

    ''' <summary>
    ''' AddDatabaseUser and RemoveDatabaseUser pass currentUser to the DAL and return its Boolean
    ''' result; both are Master-only.
    ''' </summary>
    Public Function AddDatabaseUser(currentUser As String) As Boolean

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        Return DAL.DatabaseMaintenance.AddDatabaseUser(currentUser)

    End Function

    Public Function RemoveDatabaseUser(currentUser As String) As Boolean

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        Return DAL.DatabaseMaintenance.RemoveDatabaseUser(currentUser)

    End Function

    Public Function GetAllSites() As DataTable

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        ' The principal is cast again and handed to the DAL, so the DAL receives the same Master
        ' ValvivioPrincipal that passed the check above.
        Return DAL.DatabaseMaintenance.GetAllSites(TryCast(Thread.CurrentPrincipal, ValvivioPrincipal))

    End Function

    Public Sub PurgeDeleted()

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.PurgeDeleted()

    End Sub

    ''' <summary>
    ''' Takes the same day count and isSDK flag as the matching Purge and PurgeSystemLog overloads.
    ''' </summary>
    Public Sub PurgeVisits(purgeDays As Integer, Optional isSDK As Boolean = False)

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.PurgeVisits(purgeDays, isSDK)

    End Sub

    Public Function ResizeImages(originalImageSize As Integer, targetImageSize As Integer) As Integer

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        ' Returns the DAL's Integer result for resizing from originalImageSize to targetImageSize.
        Return DAL.DatabaseMaintenance.ResizeImages(originalImageSize, targetImageSize)

    End Function

    Public Shared Function BaseClassLibraryIsOutOfDate() As Boolean?

        Return DAL.Common.CheckBaseClassLibraryOutOfDate().Value

    End Function

    ''' <summary>
    ''' Shared and not role-gated; returns DAL.Common.ServerLocation directly. GetDatabaseInfo, by
    ''' contrast, blanks the location for callers outside Master and Administrator.
    ''' </summary>
    Public Shared Function DatabaseLocation() As String

        Return DAL.Common.ServerLocation

    End Function

    ''' <summary>
    ''' No role check; the list comes from DAL.SoftwareConnections, the same component Restore
    ''' clears after a successful restore.
    ''' </summary>
    Public Function GetSoftwareConnections() As DataTable

        Return DAL.SoftwareConnections.GetSoftwareConnections()

    End Function

    ''' <summary>
    ''' No role check; forwards to DAL.DatabaseMaintenance.CancelPurgeByDate.
    ''' </summary>
    Public Sub CancelPurgeByDate()

        DAL.DatabaseMaintenance.CancelPurgeByDate()

    End Sub

    Public Shared Function GetDatabaseBackupLocation() As String

        ' A thread whose principal is not a ValvivioPrincipal gets an empty string and never
        ' reaches the Master role check.
        If TypeOf (Thread.CurrentPrincipal) IsNot ValvivioPrincipal Then
            Return String.Empty
        End If

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        Return DAL.DatabaseMaintenance.GetDatabaseBackupLocation()

    End Function

    ''' <summary>
    ''' Master-only; the path is passed to the DAL as given.
    ''' </summary>
    Public Shared Sub SetDatabaseBackupLocation(databaseBackupLocation As String)

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.SetDatabaseBackupLocation(databaseBackupLocation)

    End Sub

    ''' <summary>
    ''' Gated only by the CYVORIA license, with no role check. Without that license it throws a
    ''' SecurityException whose text is "Message".
    ''' </summary>
    Public Shared Function CheckIfDatabaseUserExists() As Boolean

        If Not SoftwareRegistration.IsCYVORIALicense Then Throw New Security.SecurityException("Message")

        Return DAL.DatabaseMaintenance.CheckIfDatabaseUserExists()

    End Function

    Public Shared Function SetDatabaseUser(newPassword As String) As Boolean

        ' The Master check runs before the license check, so a non-Master user gets the Master
        ' message even without a CYVORIA license.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException("You have to be a Master user to add the read-only database user")
        If Not SoftwareRegistration.IsCYVORIALicense Then Throw New Security.SecurityException("CYVORIA License is required to setup read-only database user")

        Return DAL.DatabaseMaintenance.SetDatabaseUser(newPassword)

    End Function

    ''' <summary>
    ''' Uses the same order of checks and the same messages as SetDatabaseUser, including the
    ''' add-user wording on the Master check.
    ''' </summary>
    Public Shared Function ChangeDatabaseUserPassword(newPassword As String) As Boolean

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException("You have to be a Master user to add the read-only database user")
        If Not SoftwareRegistration.IsCYVORIALicense Then Throw New Security.SecurityException("CYVORIA License is required to setup read-only database user")

        Return DAL.DatabaseMaintenance.ChangeDatabaseUserPassword(newPassword)

    End Function

    Public Sub PurgeDeletedPeoplePhotos()

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException

        DAL.DatabaseMaintenance.PurgeDeletedPeoplePhotos()

    End Sub

    ''' <summary>
    ''' Uses the shared IsInAnyRole helper rather than casting the principal. It returns -1 instead
    ''' of throwing when the caller is neither Master nor Administrator.
    ''' </summary>
    Public Shared Function NumberOfSitesInTheSystem() As Integer

        If Not ValvivioPrincipal.IsInAnyRole("Master", "Administrator") Then Return -1

        Return DAL.DatabaseMaintenance.NumberOfSitesInTheSystem()

    End Function

    Public Shared Sub GetDatabaseInfo(ByRef databaseVersion As String,
                                      ByRef databaseLocation As String,
                                      ByRef sitesNo As Integer)

        ' The DAL is called before any role check, so databaseVersion is filled for every caller;
        ' only the location and site count are blanked below.
        DAL.DatabaseMaintenance.GetDatabaseInfo(databaseVersion, databaseLocation, sitesNo)

        ' A caller that is not a ValvivioPrincipal gets an empty location and sitesNo -1.
        If TypeOf (Thread.CurrentPrincipal) IsNot ValvivioPrincipal Then
            databaseLocation = String.Empty
            sitesNo = -1
            Exit Sub
        End If

        If Not ValvivioPrincipal.IsInAnyRole("Master", "Administrator") Then
            databaseLocation = String.Empty
            sitesNo = -1
            Exit Sub
        End If

    End Sub

    Public Async Function PurgeByDate(ct As Threading.CancellationToken, olderThan As Date) As Task(Of Long)
        Dim rowsAffected As Long = -1
        Dim purgeCommand As DbCommand = Nothing

        If olderThan = Date.MinValue Then Return -1

        ' Both drops are guarded by OBJECT_ID checks, so running this when the keys are already
        ' gone does nothing.
        Dim dropForeignKeysSQL As String =
            "IF OBJECT_ID('FK_TransactionResponse_Alarm') IS NOT NULL " &
            "   ALTER TABLE TransactionResponse DROP CONSTRAINT FK_TransactionResponse_Alarm;" &
            "IF OBJECT_ID('FK_NorravioKeyInfo_Alarm') IS NOT NULL " &
            "   ALTER TABLE NorravioKeyInfo DROP CONSTRAINT FK_NorravioKeyInfo_Alarm;"

        ' Removes NorravioKeyInfo and TransactionResponse rows whose Alarm reference no longer
        ' exists. These are the rows the dropped ON DELETE CASCADE keys would otherwise have
        ' removed.
        Dim deleteOrphanCustomProperties As String = "IF EXISTS (SELECT 1 FROM NorravioKeyInfo) " &
        "   BEGIN " &
        "       DELETE FROM NorravioKeyInfo WHERE Alarm_ID NOT IN (SELECT ID FROM Alarm); " &
        "   END;" &
        "IF EXISTS (SELECT 1 FROM TransactionResponse) " &
        "   BEGIN " &
        "       DELETE FROM TransactionResponse WHERE Transaction_ID NOT IN (SELECT ID FROM Alarm);" &
        "   END;"

        ' Re-adds each key only if it is missing, WITH NOCHECK so existing rows are not validated
        ' against Alarm, and restores ON DELETE CASCADE for later deletes.
        Dim createForeignKeysSql As String =
            "IF OBJECT_ID('FK_TransactionResponse_Alarm') IS NULL " &
            "   ALTER TABLE TransactionResponse WITH NOCHECK " &
            "   ADD CONSTRAINT FK_TransactionResponse_Alarm FOREIGN KEY(Transaction_ID) " &
            "   REFERENCES Alarm (ID) " &
            "   ON DELETE CASCADE; " &
            "IF OBJECT_ID('FK_NorravioKeyInfo_Alarm') IS NULL " &
            "   ALTER TABLE NorravioKeyInfo WITH NOCHECK " &
            "   ADD CONSTRAINT FK_NorravioKeyInfo_Alarm FOREIGN KEY(Alarm_ID) " &
            "   REFERENCES Alarm (ID) " &
            "   ON DELETE CASCADE; "

        ' Clears the RunPurgeInChunks column on every DatabaseMaintenance row once the purge
        ' sequence has finished.
        Dim setRunPurgeInChunksFalseSQL =
            "UPDATE DatabaseMaintenance SET " &
            "RunPurgeInChunks = 0"

        Using connection = DAL.Common.GetNewConnection
            ' A failed open returns -1 before any SQL runs, so the keys are never dropped in that
            ' case.
            If Not DAL.Common.OpenConnection(connection) Then Return -1
            ' Errors from the drop are swallowed, so the purge still runs even if a key could not
            ' be dropped.
            Try
                Using dropForeignKeysCommand = DAL.Common.GetNewCommand(dropForeignKeysSQL, connection)
                    dropForeignKeysCommand.ExecuteNonQuery()
                End Using
            Catch exc As Exception
            End Try

            purgeCommand = DAL.Common.GetNewCommand(0)

            Try
            Using purgeCommand
                purgeCommand.Connection = connection
                purgeCommand.CommandText = "sp_PurgeInChunks"
                purgeCommand.CommandType = CommandType.StoredProcedure

                ' 5000 is passed as @RowsToDelete and olderThan as @DateTime. @DeletedRows is an
                ' output parameter, read after the call completes.
                purgeCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@RowsToDelete", DbDataType.Int, 5000))
                purgeCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, olderThan))
                purgeCommand.Parameters.Add(DAL.Common.CreateParameter("@DeletedRows", DbDataType.Int))
                purgeCommand.Parameters("@DeletedRows").Direction = ParameterDirection.Output
                Await purgeCommand.ExecuteNonQueryAsync()
                ' A DBNull output leaves rowsAffected at -1.
                If Not IsDBNull(purgeCommand.Parameters("@DeletedRows").Value) Then
                    rowsAffected = CType(purgeCommand.Parameters("@DeletedRows").Value, Long)
                End If
            End Using

            ' Orphan cleanup runs only when at least one row was reported deleted; with 0 or -1 it
            ' is skipped.
            If rowsAffected > 0 Then
                Using deleteOrphanCustomPropertiesCommand = DAL.Common.GetNewCommand(deleteOrphanCustomProperties, connection)
                    deleteOrphanCustomPropertiesCommand.ExecuteNonQuery()
                End Using
            End If

            Finally
            ' Runs even if the purge or the orphan cleanup throws, so the foreign keys are put
            ' back before the exception leaves the method.
            Using createForeignKeysCommand = DAL.Common.GetNewCommand(createForeignKeysSql, connection)
                createForeignKeysCommand.ExecuteNonQuery()
            End Using
            End Try
            ' Sits outside the Finally, so it is reached only when the purge sequence finished
            ' without an exception; a failed purge leaves RunPurgeInChunks unchanged.
            Using setRunPurgeInChunksFalseCommand = DAL.Common.GetNewCommand(setRunPurgeInChunksFalseSQL, connection)
                setRunPurgeInChunksFalseCommand.ExecuteNonQuery()
            End Using
        End Using

        Return rowsAffected
    End Function

End Class
