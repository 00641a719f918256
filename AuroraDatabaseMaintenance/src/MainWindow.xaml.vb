' Runs maintenance tasks against a local database server from one window. The window signs the
' user in, either when it is built (unless the command line carries the accounts-only switch) or
' through the login controls. CheckUser then requires the Master role before it enables the
' buttons, and each button hands its work to a DatabaseMaintenance instance or to the class's
' shared methods. The signed-in principal in _user owns a heartbeat that starts after the role
' check, stops during a restore or edition upgrade, and starts again afterwards. The edition
' upgrade adds a temporary login that the Exited handler or Unloaded removes.
Imports System.IO
Imports System.Security.Principal
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio
Imports Valvivio.DAL

Public Class MainWindow

    ''' <summary>
    ''' Holds the principal returned by the last login attempt. Later handlers cast it to
    ''' ValvivioPrincipal without a type test, so they assume CheckUser has already accepted it.
    ''' </summary>
    Private _user As System.Security.Principal.IPrincipal          ' So can log in/out to rewite messages
    ''' <summary>
    ''' Created in the constructor whether or not the login succeeded. Instance operations such as
    ''' backup, purge and resize go through it, while location and database-user settings are called
    ''' on the class itself.
    ''' </summary>
    Private dbMaintenance As DatabaseMaintenance
    Private appTitle As String
    ''' <summary>
    ''' Set once the upgrade has added a database login. While it is empty, Unloaded does not try to
    ''' remove a database login.
    ''' </summary>
    Private currentUser As String = String.Empty
    ''' <summary>
    ''' Declared WithEvents so SQLUpgradeProcess_Exited is attached to each new Process assigned
    ''' here. EnableRaisingEvents must also be set before Start, or Exited is never raised.
    ''' </summary>
    Private WithEvents SQLUpgradeProcess As Process

    'This variable will store the BackupFile path returned by backup method. Will be used to find and delete the file that created during backup.
    Private BackupFilePath As String

    ''' <summary>
    ''' Replaced with a new source for every purge-by-date run. The cancel button cancels whichever
    ''' source was created last.
    ''' </summary>
    Dim cts As CancellationTokenSource
    ''' <summary>
    ''' Reset at the start of each purge-by-date run and set by the cancel button. It chooses
    ''' between the finished and cancelled messages when PurgeByDate returns without throwing.
    ''' </summary>
    Private PurgeByDateCancelled As Boolean

    ''' <summary>
    ''' Mirrors BackupLocationTextBox. It is refreshed after each login attempt and after either
    ''' backup-location button.
    ''' </summary>
    Dim DatabaseBackupLocation As String
    ''' <summary>
    ''' Read once at construction and set to True after the user is created. It chooses whether
    ''' DatabaseUserButton changes the password or creates the user.
    ''' </summary>
    Dim DatabaseUserExists As Boolean

    ''' <summary>
    ''' Builds the window, optionally signs in without typed credentials, checks that the server is
    ''' local, and sets which optional buttons are visible. The buttons stay disabled until
    ''' CheckUser enables them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' All action controls start disabled, so nothing can run before a principal with the
        ' Master role is accepted.
        ButtonsGrid.IsEnabled = False
        FullSQLButton.IsEnabled = False
        DatabaseUserButton.IsEnabled = False

        appTitle = Valvivio.FileAttributes.AssemblyTitle
        ' The window title combines the assembly title with the executing assembly's version, and
        ' every message box reuses appTitle.
        Title = String.Format("{0} - Version {1}", appTitle, System.Reflection.Assembly.GetExecutingAssembly().GetName().Version)

        ' Subscribe to the PasswordBox paste command
        UserPassword.CommandBindings.Add(New CommandBinding(ApplicationCommands.Paste, AddressOf Me.OnCancelPasteCommand))

        ' With this argument on the command line, no automatic login takes place. The user then
        ' has to sign in through the login controls.
        If Not Environment.GetCommandLineArgs().Contains("valvivioAccountsOnly") Then
            Try
                Using New WaitCursor
                    ' This login overload takes no name or password. If it returns Nothing,
                    ' CheckUser is skipped below and the login controls stay in use.
                    _user = ValvivioPrincipal.Login()
                End Using

                ' Being able to connect is checked again even when Login did not throw.
                If Not DbExtensions.DatabaseState.CanConnect Then
                    MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    EndApp()
                End If

            Catch ex As Common.DbException
                MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                EndApp()

            Catch ex As ValvivioClientOutOfDateException
                MessageBox.Show(String.Format(Utils.GetResource("ClientOutOfDateMessage"), appTitle), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                EndApp()

            Catch ex As NoLicensesAvailableException
                MessageBox.Show(ex.Message, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                EndApp()

            Catch ex As ValvivioDatabaseVersionException
                MessageBox.Show(Utils.GetResource("DatabaseVersionIncorrect"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                EndApp()
            End Try

            ' The thread principal is assigned even when _user is Nothing.
            Thread.CurrentPrincipal = _user
            If _user IsNot Nothing Then
                ' This makes the principal the default for threads created later in the
                ' application domain.
                AppDomain.CurrentDomain.SetThreadPrincipal(Thread.CurrentPrincipal)
                CheckUser()

            End If
        End If

        ' The maintenance object is needed for the local-server check and for every later button,
        ' so it is created outside the login block.
        dbMaintenance = New DatabaseMaintenance
        Try


            ' Maintenance here works only against a server on this machine. Otherwise the user
            ' sees a warning and EndApp is called.
            If Not dbMaintenance.IsLocalServer Then
                MessageBox.Show(String.Format(Utils.GetResource("LocalServerWarning"), appTitle), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                EndApp()
            End If

            ' Both conditions are required: the licence must allow "FullSQL" and the installed
            ' server must be Express. The button is only made visible here, and CheckUser enables
            ' it.
            If Valvivio.SoftwareRegistration.IsLicensedFor("FullSQL") AndAlso DatabaseMaintenance.IsSQLServerExpress Then
                FullSQLButton.Visibility = Windows.Visibility.Visible
            End If
            ' Shown only for a CYVORIA licence. The caption depends on whether the read-only user
            ' already exists.
            If SoftwareRegistration.IsCYVORIALicense Then
                DatabaseUserButton.Visibility = Windows.Visibility.Visible
                ' Check if database user exists
                DatabaseUserExists = CheckIfDatabaseUserExists()
                If DatabaseUserExists Then
                    DatabaseUserButton.Content = "Change Db User Password"
                Else
                    DatabaseUserButton.Content = "Add Database User"
                End If
            End If
        Catch ex As Exception
            ' Any other failure during setup is shown with the full exception text, and
            ' construction then finishes.
            MessageBox.Show(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' The backup-folder button stays hidden until a backup succeeds. The cancel-purge button stays
    ''' disabled until a purge starts.
    ''' </summary>
    Private Sub MainWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'Set default visibility of buttons
        BackupPathButton.Visibility = Windows.Visibility.Hidden

        'Disable Cancel Purge Button
        CancelPurgeByDateButton.IsEnabled = False

        'Give the Login name TextBox focus
        UserName.Focus()

    End Sub

    ''' <summary>
    ''' Clears the paste-blocking binding. It also removes a database login left by the SQL upgrade
    ''' that the Exited handler did not remove, either because the installer is still running or
    ''' because the removal failed.
    ''' </summary>
    Private Sub MainWindow_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        UserPassword.CommandBindings.Clear()

        ' currentUser is non-empty only between a successful AddDatabaseUser and a successful
        ' removal in SQLUpgradeProcess_Exited.
        If currentUser.Length > 0 Then
            If Not dbMaintenance.RemoveDatabaseUser(currentUser) Then
                MessageBox.Show("Failed to remove login", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Marking the paste command handled stops the PasswordBox from pasting, so the password has to
    ''' be typed.
    ''' </summary>
    Private Sub OnCancelPasteCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Signs in with the typed name and password. Only an authenticated principal of the expected
    ''' type goes on to CheckUser. After any attempt, the window rebinds to the thread principal and
    ''' reloads the backup location.
    ''' </summary>
    Private Sub LoginButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LoginButton.Click
        Try
            Using New WaitCursor
                ' Login failures that throw are mapped to messages and EndApp below. A failure
                ' that does not throw falls through to the authentication test.
                _user = ValvivioPrincipal.Login(UserName.Text, UserPassword.Password)
            End Using

            If Not DbExtensions.DatabaseState.CanConnect Then
                MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                EndApp()
            End If

        Catch ex As Common.DbException
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            EndApp()

        Catch ex As ValvivioClientOutOfDateException
            MessageBox.Show(String.Format(Utils.GetResource("ClientOutOfDateMessage"), appTitle), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            EndApp()

        Catch ex As FailedLoginAttemptsExceededException
            MessageBox.Show(String.Format(Utils.GetResource("FailedLoginAttemptsExceeded"), appTitle), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            EndApp()

        Catch ex As NoLicensesAvailableException
            MessageBox.Show(ex.Message, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            EndApp()

        Catch ex As ValvivioDatabaseVersionException
            MessageBox.Show(Utils.GetResource("DatabaseVersionIncorrect"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            EndApp()
        End Try

        Thread.CurrentPrincipal = _user
        ' CheckUser casts without a type test, so it runs only for an authenticated
        ' ValvivioPrincipal. Otherwise the typed name and password stay for another try.
        If _user IsNot Nothing AndAlso TypeOf _user Is ValvivioPrincipal AndAlso _user.Identity.IsAuthenticated Then
            UserName.Clear()
            UserPassword.Clear()

            CheckUser()
        End If

        ' The DataContext is cleared before it is set. Without this, assigning the same principal
        ' object again would not refresh the bindings.
        RootGrid.DataContext = Nothing
        RootGrid.DataContext = Thread.CurrentPrincipal

        ' The backup location is read after every attempt, including one that did not sign in.
        DatabaseBackupLocation = DatabaseMaintenance.GetDatabaseBackupLocation
        BackupLocationTextBox.Text = DatabaseBackupLocation

    End Sub

    ''' <summary>
    ''' Accepts only a principal in the Master role. Any other principal is disposed and EndApp is
    ''' called. On success it starts the heartbeat, hides the login controls and enables the action
    ''' controls. It casts _user directly, so callers must pass a ValvivioPrincipal.
    ''' </summary>
    Private Sub CheckUser()
        If Not CType(_user, ValvivioPrincipal).IsInRole("Master") Then
            MessageBox.Show(String.Format(Utils.GetResource("NoPermissionToRun"), appTitle), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            CType(_user, ValvivioPrincipal).Dispose()
            EndApp()
        End If

        ' Keep software connection busy
        CType(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()

        'User is loged in showing only buttons
        LoginControls.Visibility = Windows.Visibility.Collapsed
        ' These three are disabled in the constructor, and this is where they are enabled again.
        ButtonsGrid.IsEnabled = True
        FullSQLButton.IsEnabled = True
        DatabaseUserButton.IsEnabled = True

    End Sub

    Private Sub BackupButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BackupButton.Click
        Backup()
    End Sub

    ''' <summary>
    ''' Runs a backup after the user confirms overwriting any existing file. It reports where the
    ''' file went and records the folder for the folder button. BackupFilePath is cleared before the
    ''' attempt, so a failed backup leaves no stale path behind.
    ''' </summary>
    Private Sub Backup()
        'Clear backup path label
        BackupPathLabel.Content = String.Empty

        'Title that will be displayed for message boxes
        Dim returnMsgBoxTitle As String = String.Concat(appTitle, " - ", Utils.GetResource("BackupDatabase"))

        Try
            'Check backup file is used as an other process if exists ask user to overwrite or cancel
            If dbMaintenance.BackupFileExists = True Then
                ' Answering No ends the method before any backup starts.
                If MessageBox.Show(Utils.GetResource("FileAlreadyExistOverwriteIt"), returnMsgBoxTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                    Exit Sub
                End If
            End If
        Catch ex As ValvivioDatabaseException
            ' If the existence check itself fails, the backup is not attempted.
            MessageBox.Show(ex.Message, returnMsgBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try

        'Initialise paths
        Dim qualifiedBackupFilePath As String = String.Empty
        Dim backupFileName As String = String.Empty
        ' The folder button opens this path, so it is emptied before the attempt and set again
        ' only after success.
        BackupFilePath = String.Empty

        Try
            Using New WaitCursor
                ' The two path variables are read after this call. The label and BackupFilePath
                ' show whatever Backup leaves in them.
                dbMaintenance.Backup(qualifiedBackupFilePath, backupFileName, True)
            End Using
            MessageBox.Show(Utils.GetResource("DatabaseBackupCompleted"), returnMsgBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)

            ' The BackupFile resource is formatted with the folder as {0} and the file name as
            ' {1}.
            BackupPathLabel.Content = String.Format(Utils.GetResource("BackupFile"), qualifiedBackupFilePath, backupFileName)

            BackupPathButton.Visibility = Windows.Visibility.Visible
            BackupFilePath = qualifiedBackupFilePath
        Catch ex As ValvivioDatabaseException
            MessageBox.Show(ex.Message, returnMsgBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a .kad file, warns about other open software connections, and restores the database
    ''' with the heartbeat stopped. A successful restore ends with EndApp. A restore that returns
    ''' False shows the tampered-backup message.
    ''' </summary>
    Private Sub RestoreButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles RestoreButton.Click
        Dim returnMsgBoxTitle As String = appTitle & " - " & Utils.GetResource("RestoreBackup")

        'Initialise paths
        Dim backupFile As String = String.Empty
        Try
            Dim openFileDialog As New Microsoft.Win32.OpenFileDialog()
            ' The default file name is only a suggestion in the dialog. The filter limits the list
            ' to .kad files.
            openFileDialog.FileName = "Aurora Database Backup File"
            openFileDialog.DefaultExt = ".kad"
            openFileDialog.Filter = "Aurora Database Backup File (*.kad)|*.kad"
            openFileDialog.FilterIndex = 0
            openFileDialog.Multiselect = False

            ' Display OpenFileDialog by calling ShowDialog method 
            Dim result? As Boolean = openFileDialog.ShowDialog()

            ' Get the selected file path
            If result = True Then
                backupFile = openFileDialog.FileName
                ' The extension is checked again here, because the user can type a name the filter
                ' did not list. For example, "archive.bak" is rejected and "archive.kad" is
                ' accepted.
                If Path.GetExtension(backupFile) <> ".kad" Then
                    MessageBox.Show(Utils.GetResource("SelectDatabaseRestoreFile"), returnMsgBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If

                ' A blank path after the dialog means there is nothing to restore.
                If String.IsNullOrWhiteSpace(backupFile) Then
                    Exit Sub
                End If

            Else
                Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        ' Starts as Yes so the restore goes ahead without a question when no other connections are
        ' reported.
        Dim stopConnections As MessageBoxResult = MessageBoxResult.Yes

        ' Get software connections
        Dim description As String = SoftwareConnection.GetSoftwareConnections(CType(_user, ValvivioPrincipal).ID, appTitle)
        ' A non-empty description lists other connections. The user must answer Yes to restore
        ' while they are open.
        If description <> String.Empty Then
            description &= String.Format(Utils.GetResource("RestoreCloseConnectionsMessage"))
            stopConnections = MessageBox.Show(description, appTitle, MessageBoxButton.YesNo, MessageBoxImage.Error)
        End If

        ' Continue with restoring the database if user chose to do so 
        If stopConnections = MessageBoxResult.Yes Then
            Using New WaitCursor
                ' The heartbeat is stopped for the restore and started again after the Try,
                ' whether Restore returned True or False or threw ValvivioDatabaseException.
                Try
                    ' Stop heartbeat while restoring the database
                    CType(_user, ValvivioPrincipal).SoftwareConnection.StopHeartBeat()
                    ' True means the restore completed. False is reported as a backup that failed
                    ' verification.
                    If dbMaintenance.Restore(backupFile) Then
                        MessageBox.Show(String.Format(Utils.GetResource("DatabaseRestoreCompletedMessage"), appTitle), returnMsgBoxTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                        EndApp()
                    Else
                        MessageBox.Show(Utils.GetResource("DatabaseBackupTampered"), returnMsgBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                Catch ex As ValvivioDatabaseException
                    MessageBox.Show(ex.Message, returnMsgBoxTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
                ' Restart heartbeat 
                CType(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Shows the table sizes that GetTableSizes returns as text. An empty string is treated the
    ''' same as an exception.
    ''' </summary>
    Private Sub TableSizeButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles TableSizeButton.Click
        Try
            Dim tableSizesList As String = String.Empty
            Using New WaitCursor
                tableSizesList = dbMaintenance.GetTableSizes
            End Using
            ' An empty result gets the same error message as a thrown exception.
            If tableSizesList = String.Empty Then
                MessageBox.Show(Utils.GetResource("DataRetrievingError"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                MessageBox.Show(tableSizesList, appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("DataRetrievingError"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub CompressButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CompressButton.Click
        ' The prompt puts three line breaks after the task text and two after the time warning,
        ' then asks to continue. The default button is No.
        If MessageBox.Show(String.Format("{1}{0}{0}{0}{2}{0}{0}{3}", Environment.NewLine, Utils.GetResource("CompressDatabase"), Utils.GetResource("DatabaseTimeWarning"), Utils.GetResource("DoYouWishToContinue")), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
            CompressDatabase()
        End If
    End Sub

    ''' <summary>
    ''' Shrinks the database. Both the compress button and the photo reduction call this. A failure
    ''' is logged with its title, the exception text and the stack trace, and the message box uses
    ''' the window's Title.
    ''' </summary>
    Private Sub CompressDatabase()

        Using New WaitCursor
            Try
                dbMaintenance.ShrinkUsingSQL()
                MessageBox.Show(Utils.GetResource("DatabaseCompressCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                Dim returnMessage As String = Utils.GetResource("CompressDatabaseError")
                Dim logMessage As String = String.Format("{0}{1}{2}{1}{3}", "Database Compression Error", Environment.NewLine, ex.ToString(), ex.StackTrace)
                ErrorManagement.LogError(logMessage)
                MessageBox.Show(returnMessage, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End Using

    End Sub

    ''' <summary>
    ''' No confirmation is asked before pending packages are purged. Any exception shows the failure
    ''' message.
    ''' </summary>
    Private Sub PurgePackagesButton_Click(sender As Object, e As RoutedEventArgs) Handles PurgePackagesButton.Click
        Try
            Using New WaitCursor
                dbMaintenance.PurgeServerPackages()
            End Using
            MessageBox.Show(Utils.GetResource("PurgePendingPackagesCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)

        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("PurgePendingPackagesFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Purges transactions only after a Yes answer to the instructions. No is the default button.
    ''' </summary>
    Private Sub PurgeTransactionsButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PurgeTransactionsButton.Click
        Try
            If MessageBox.Show(Utils.GetResource("RemoveTransactionsInstructions"), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Using New WaitCursor
                    dbMaintenance.Purge()
                End Using
                MessageBox.Show(Utils.GetResource("PurgeTransactionCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If

        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("PurgeTransactionFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Works like the transaction purge, but for the system log.
    ''' </summary>
    Private Sub PurgeSystemLogsButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PurgeSystemLogsButton.Click
        Try
            If MessageBox.Show(Utils.GetResource("RemoveSystemLogsInstructions"), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Using New WaitCursor
                    dbMaintenance.PurgeSystemLog()
                End Using
                MessageBox.Show(Utils.GetResource("PurgeSystemLogCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If

        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("PurgeSystemLogFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Works like the transaction purge, but for deleted records.
    ''' </summary>
    Private Sub PurgeDeletedButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PurgeDeletedButton.Click
        Try
            If MessageBox.Show(Utils.GetResource("RemoveDeletedInstructions"), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Using New WaitCursor
                    dbMaintenance.PurgeDeleted()
                End Using
                MessageBox.Show(Utils.GetResource("PurgeDeletedCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If

        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("PurgeDeletedFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub BackupPathButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BackupPathButton.Click
        ' Opens Explorer with the folder path recorded by the last successful backup.
        Process.Start("explorer.exe", BackupFilePath)
    End Sub

    ''' <summary>
    ''' Shrinks stored photos larger than one size toward a target size, and then offers to compress
    ''' the database.
    ''' </summary>
    Private Sub ReducePhotoButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ReducePhotoButton.Click
        Try
            ' Each combo box tag is read as a whole number and multiplied by 1024. A tag of 500
            ' becomes 512000. A missing selection or a non-numeric tag throws and shows the
            ' failure message.
            Dim originalSize As Integer = CInt(CType(OriginalSizeComboBox.SelectedItem, ComboBoxItem).Tag) * 1024
            Dim targetSize As Integer = CInt(CType(TargetSizeComboBox.SelectedItem, ComboBoxItem).Tag) * 1024

            ' Only a target larger than the original is rejected. Equal sizes pass.
            If originalSize < targetSize Then
                MessageBox.Show(Utils.GetResource("PhotoSizesError"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            If MessageBox.Show(String.Format("{1}{0}{0}{0}{2}{0}{0}{3}", Environment.NewLine, Utils.GetResource("ReducePhotoSizeInstructions"), Utils.GetResource("DatabaseTimeWarning"), Utils.GetResource("DoYouWishToContinue")), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Dim totalCount As Integer
                Using New WaitCursor
                    totalCount = dbMaintenance.ResizeImages(originalSize, targetSize)
                End Using

                ' A positive count offers compression, because resizing alone may not release
                ' space. A count of zero only reports the result.
                If totalCount > 0 Then
                    If MessageBox.Show(String.Format(Utils.GetResource("ReducePhotoSizeCompletedWithQuestion"), totalCount), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        CompressDatabase()
                    End If
                Else
                    MessageBox.Show(String.Format(Utils.GetResource("ReducePhotoSizeCompleted"), totalCount), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End If

        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("ReducePhotoSizeFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Upgrades the server edition. The Windows user must be an administrator and must pick an
    ''' installer. A login for that user is added first, the heartbeat is stopped and the installer
    ''' is started. The window stays disabled until SQLUpgradeProcess_Exited runs.
    ''' </summary>
    Private Sub FullSQLButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles FullSQLButton.Click
        Dim heartBeatStopped As Boolean = False
        Try
            ' This check also fills windowsUser through its ByRef argument, and AddDatabaseUser
            ' below depends on that value, so the check has to run first.
            Dim windowsUser As String = String.Empty
            If Not IsUserAdministrator(windowsUser) Then
                MessageBox.Show("You have to be a system administrator to run SQL Server upgrade", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            Dim installerFilePath As String = String.Empty
            Dim openFileDialog As New Microsoft.Win32.OpenFileDialog()
            openFileDialog.FileName = "Setup"
            openFileDialog.DefaultExt = ".exe"
            openFileDialog.Filter = "Setup (*.exe)|*.exe"
            openFileDialog.FilterIndex = 0
            openFileDialog.Multiselect = False

            ' Display OpenFileDialog by calling ShowDialog method 
            Dim result? As Boolean = openFileDialog.ShowDialog()

            ' Get the selected file name
            If result = True Then installerFilePath = openFileDialog.FileName

            ' A cancelled dialog leaves the path empty, so nothing changes and no login is added.
            If installerFilePath.Length > 0 Then
                If Not dbMaintenance.AddDatabaseUser(windowsUser) Then
                    MessageBox.Show("Failed to create login", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                ' Recording the user here lets Exited or Unloaded remove the login later.
                currentUser = windowsUser

                CType(_user, ValvivioPrincipal).SoftwareConnection.StopHeartBeat()
                ' The flag lets the Catch restart the heartbeat only when this method stopped it.
                heartBeatStopped = True
                ' Asks the installer for an edition upgrade of the instance named AURORA.
                Dim actionArgument As String = "/ACTION=editionupgrade /INSTANCENAME=AURORA"
                ' The process of an earlier run has exited by now. It is disposed here, not in
                ' Exited, which runs while the process holds its own lock.
                If SQLUpgradeProcess IsNot Nothing Then SQLUpgradeProcess.Dispose()
                SQLUpgradeProcess = New Process
                SQLUpgradeProcess.EnableRaisingEvents = True
                SQLUpgradeProcess.StartInfo.FileName = installerFilePath
                SQLUpgradeProcess.StartInfo.Arguments = actionArgument
                SQLUpgradeProcess.Start()

                ' The window is disabled while the installer runs, so no other maintenance can
                ' start in the meantime.
                Me.IsEnabled = False
            End If
        Catch ex As Exception
            ' On failure the window is enabled again and a stopped heartbeat is restarted. A login
            ' that was already added stays in currentUser until Unloaded removes it.
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Me.IsEnabled = True
            If heartBeatStopped Then
                CType(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()
            End If
        End Try

    End Sub

    Public Function IsUserAdministrator(ByRef currentUser As String) As Boolean
        Dim isAdmin As Boolean = False

        Try
            Dim user As WindowsIdentity = WindowsIdentity.GetCurrent()
            Dim principal As WindowsPrincipal = New WindowsPrincipal(user)
            currentUser = user.Name
            ' Membership is checked against the process token. A non-elevated token under UAC is
            ' not counted as an administrator.
            isAdmin = principal.IsInRole(WindowsBuiltInRole.Administrator)
        Catch ex As UnauthorizedAccessException
            isAdmin = False
        Catch ex As Exception
            isAdmin = False
        End Try

        Return isAdmin
    End Function

    ''' <summary>
    ''' Reports the installer's exit code, removes the temporary login, restarts the heartbeat and
    ''' enables the window again.
    ''' </summary>
    Private Sub SQLUpgradeProcess_Exited(ByVal sender As Object, ByVal e As System.EventArgs) Handles SQLUpgradeProcess.Exited
        ' The process raises Exited on a worker thread; continue on the UI thread
        If Not Dispatcher.CheckAccess() Then
            ' Invoke runs this handler again on the UI thread and waits for it. The worker-thread
            ' call then returns without doing anything.
            Dispatcher.Invoke(Sub() SQLUpgradeProcess_Exited(sender, e))
            Exit Sub
        End If

        ' The exit code is shown with an error icon whatever its value.
        MessageBox.Show(String.Format("SQL Server upgrade is finished{0}Exit code:    {1}", Environment.NewLine, SQLUpgradeProcess.ExitCode), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)

        Try
            ' currentUser is cleared only after a successful removal, so Unloaded tries again if
            ' this removal fails.
            If Not dbMaintenance.RemoveDatabaseUser(currentUser) Then
                MessageBox.Show("Failed to remove login", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                currentUser = String.Empty
            End If
            CType(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()
        Catch ex As Exception
            ' Show error message and log the error
            Dim returnMessage As String = "SQL Server Upgrade Error"
            Dim logMessage As String = String.Format("{0}{1}{2}{1}{3}", "SQL Server Upgrade Error", Environment.NewLine, ex.ToString(), ex.StackTrace)
            ErrorManagement.LogError(logMessage)
            MessageBox.Show(returnMessage, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' The window is enabled again even if removing the login or starting the heartbeat
            ' throws.
            Me.IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Shows a modal dialog filled with the connections table. Any failure is logged and
    ''' summarised.
    ''' </summary>
    Private Sub SoftwareConnectionsButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SoftwareConnectionsButton.Click
        Try
            Dim softwareConnectionsDialog As New SoftwareConnections
            softwareConnectionsDialog.ConnectionsDataTable = dbMaintenance.GetSoftwareConnections
            softwareConnectionsDialog.ShowDialog()
        Catch ex As Exception
            ' Show error message and log the error
            Dim returnMessage As String = "Unable to get Software Connections"
            Dim logMessage As String = String.Format("{0}{1}{2}{1}{3}", "Unable to get Software Connections", Environment.NewLine, ex.ToString(), ex.StackTrace)
            ErrorManagement.LogError(logMessage)
            MessageBox.Show(returnMessage, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes transactions older than the chosen period without blocking the UI. Other controls
    ''' are disabled and the cancel button is enabled until the purge ends.
    ''' </summary>
    Private Async Sub PurgeByDateButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PurgeByDateButton.Click
        If PurgeDaysComboBox.SelectedIndex < 0 Then
            MessageBox.Show("Please select period", Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        PurgeByDateCancelled = False

        Dim period As String = PurgeDaysComboBox.SelectedValue.ToString()
        ' The selected item's tag holds the number of days. A non-numeric tag throws before any
        ' controls are disabled.
        Dim days As Integer = CInt(CType(PurgeDaysComboBox.SelectedItem, ComboBoxItem).Tag)
        ' The cutoff is local midnight today minus the chosen days, passed through
        ' Utils.ConvertDateToUTCDate. With a tag of 30, it is midnight 30 days before today.
        Dim purgeDate As Date = Utils.ConvertDateToUTCDate(DateAdd(DateInterval.Day, -days, New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)))

        PurgeByDateButton.Content = "Purging..."
        CancelPurgeByDateButton.ToolTip = "Purging... Please Wait"
        ' This disables the other actions and enables the cancel button, which is the only control
        ' ChangeButtonStatus sets the opposite way.
        ChangeButtonStatus(False)

        Dim deletedCount As Long = 0
        cts = New CancellationTokenSource

        Try
            ' Await resumes on the UI thread, so the message boxes and the Finally block can touch
            ' controls.
            deletedCount = Await dbMaintenance.PurgeByDate(cts.Token, purgeDate)

            ' A purge that returns normally after a cancel request still reports as cancelled,
            ' together with the count it returned.
            If Not PurgeByDateCancelled Then
                MessageBox.Show(String.Format("Purge transactions older than {1} finished{0}Deleted {2} transactions", Environment.NewLine, period, deletedCount), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                MessageBox.Show(String.Format("Purge transactions older than {1} cancelled{0}Deleted {2} transactions", Environment.NewLine, period, deletedCount), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As OperationCanceledException
            ' When cancellation throws, deletedCount is still 0, so the message reports zero
            ' deletions.
            MessageBox.Show(String.Format("Purge transactions older than {1} cancelled{0}Deleted {2} transactions", Environment.NewLine, period, deletedCount), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(String.Format("Purge transactions older than {1} error{0}Deleted {2} transactions", Environment.NewLine, period, deletedCount), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Restores the captions and control states whatever the outcome.
            ChangeButtonStatus(True)
            PurgeByDateButton.Content = "Purge"
            CancelPurgeByDateButton.Content = "Cancel"
            CancelPurgeByDateButton.ToolTip = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Sends cancellation two ways: through DatabaseMaintenance.CancelPurgeByDate and through the
    ''' token passed to PurgeByDate. The flag makes a normal return be reported as cancelled.
    ''' </summary>
    Private Sub CancelPurgeByDateButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelPurgeByDateButton.Click
        PurgeByDateCancelled = True

        CancelPurgeByDateButton.Content = "Cancelling..."
        CancelPurgeByDateButton.ToolTip = "Cancelling... Please Wait"

        dbMaintenance.CancelPurgeByDate()

        If cts IsNot Nothing Then
            cts.Cancel()
        End If
    End Sub

    ''' <summary>
    ''' Creates the read-only database user or changes its password. DatabaseUserExists decides
    ''' which. The Windows user must be an administrator.
    ''' </summary>
    Private Sub DatabaseUserButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles DatabaseUserButton.Click
        Dim windowsUser As String = String.Empty
        If Not IsUserAdministrator(windowsUser) Then
            MessageBox.Show("You have to be a system administrator to add the read-only database user", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            Dim databaseUserDialog = New ValvivioDialogWindow
            ' Only a result of True gives a password in Answer. Any other result, including
            ' closing the dialog, is reported as a password that is not complex enough.
            If databaseUserDialog.ShowDialog = True Then
                Dim newPassword As String = databaseUserDialog.Answer

                Try
                    ' Change db user password
                    If DatabaseUserExists Then
                        If DatabaseMaintenance.ChangeDatabaseUserPassword(newPassword) Then
                            MessageBox.Show("Database user password for user Aurora_RO_User successfully changed!", appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                        Else
                            MessageBox.Show("Error updating database user password for user Aurora_RO_User!", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        If DatabaseMaintenance.SetDatabaseUser(newPassword) Then
                            ' After creation the button switches to changing the password, so the
                            ' next click does not try to create the user again.
                            DatabaseUserExists = True
                            DatabaseUserButton.Content = "Change Db User Password"
                            MessageBox.Show("Read-only database user Aurora_RO_User successfully created!", appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                        Else
                            MessageBox.Show("Error creating read-only database user Aurora_RO_User!", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If

                Catch ex As Security.SecurityException
                    MessageBox.Show(ex.Message, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Catch ex As Exception
                    MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End Try
            Else
                If DatabaseUserExists Then
                    MessageBox.Show($"Password is not complex enough!{Environment.NewLine}{Environment.NewLine}Database user password is NOT changed!", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    MessageBox.Show($"Password is not complex enough!{Environment.NewLine}{Environment.NewLine}Database user Aurora_RO_User is NOT created!", appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the shared check. Any exception is shown and counted as "user does not exist".
    ''' </summary>
    Private Function CheckIfDatabaseUserExists() As Boolean
        Dim result As Boolean
        Try
            result = DatabaseMaintenance.CheckIfDatabaseUserExists()
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Enables or disables the maintenance controls together. The cancel-purge button always gets
    ''' the opposite state. Controls not listed here, such as the location buttons, keep their state
    ''' during a purge.
    ''' </summary>
    Private Sub ChangeButtonStatus(isEnabled As Boolean)
        BackupButton.IsEnabled = isEnabled
        RestoreButton.IsEnabled = isEnabled
        TableSizeButton.IsEnabled = isEnabled
        CompressButton.IsEnabled = isEnabled
        PurgePackagesButton.IsEnabled = isEnabled
        PurgeTransactionsButton.IsEnabled = isEnabled
        PurgeSystemLogsButton.IsEnabled = isEnabled
        PurgeDeletedButton.IsEnabled = isEnabled
        ReducePhotosLabel.IsEnabled = isEnabled
        OriginalSizeComboBox.IsEnabled = isEnabled
        TargetLabel.IsEnabled = isEnabled
        TargetSizeComboBox.IsEnabled = isEnabled
        ReducePhotoButton.IsEnabled = isEnabled
        SoftwareConnectionsButton.IsEnabled = isEnabled
        PurgeLabel.IsEnabled = isEnabled
        PurgeDaysComboBox.IsEnabled = isEnabled
        PurgeByDateButton.IsEnabled = isEnabled
        CancelPurgeByDateButton.IsEnabled = Not isEnabled
    End Sub

    ''' <summary>
    ''' Saves a chosen folder as the backup location, then updates the field and the text box. A
    ''' cancelled dialog changes nothing.
    ''' </summary>
    Private Sub BrowseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles BrowseButton.Click
        Try
            Using fbd As New Forms.FolderBrowserDialog()
                If fbd.ShowDialog() = Forms.DialogResult.OK Then
                    Dim selectedPath As String = fbd.SelectedPath
                    DatabaseMaintenance.SetDatabaseBackupLocation(selectedPath)
                    DatabaseBackupLocation = selectedPath
                    BackupLocationTextBox.Text = DatabaseBackupLocation

                End If
            End Using
        Catch ex As Exception
            DisplayExceptionMessageLogError("Database Backup Save File Path", Utils.GetResource("ErrorSettingPath"), Title, ex)
        End Try
    End Sub

    Private Sub DeletePathButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles DeletePathButton.Click
        Try
            ' After this call the location is read back rather than assumed, so the text box shows
            ' what GetDatabaseBackupLocation now reports.
            DatabaseMaintenance.SetDatabaseBackupLocation("L")
            DatabaseBackupLocation = DatabaseMaintenance.GetDatabaseBackupLocation
            BackupLocationTextBox.Text = DatabaseBackupLocation

        Catch ex As Exception
            DisplayExceptionMessageLogError("Database Backup Save File Path", Utils.GetResource("ErrorSettingPath"), Title, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Purges photos of deleted people only after a Yes answer. No is the default button.
    ''' </summary>
    Private Sub PurgeDeletedPeoplePhotosButton_Click(sender As Object, e As RoutedEventArgs) Handles PurgeDeletedPeoplePhotosButton.Click
        Try
            If MessageBox.Show(Utils.GetResource("PurgeDeletedPeoplePhotosQuestion"), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Using New WaitCursor
                    dbMaintenance.PurgeDeletedPeoplePhotos()
                End Using
                MessageBox.Show(Utils.GetResource("PurgeDeletedPeoplePhotosCompleted"), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(Utils.GetResource("PurgeDeletedPeoplePhotosFailed"), appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the database files to a chosen folder. Other connections must be closed, both file
    ''' statuses must be ONLINE, and the user confirms twice. The new path is read back to confirm
    ''' that the move took effect.
    ''' </summary>
    Private Sub SetDatabaseLocationButton_Click(sender As Object, e As RoutedEventArgs) Handles SetDatabaseLocationButton.Click

        ' Get software connections and inform user to close them to move database
        Dim description As String = SoftwareConnection.GetSoftwareConnections(CType(_user, ValvivioPrincipal).ID, appTitle)
        ' Unlike restore, this does not let the user go on while other connections are open.
        If description <> String.Empty Then
            description &= String.Format(Utils.GetResource("MoveDatabaseCloseConnectionsMessage"))
            MessageBox.Show(description, appTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        If MessageBox.Show(Utils.GetResource("DatabaseMoveQuestion"), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
            Try
                Dim dbStatus As String = Nothing
                Dim dbLogStatus As String = Nothing
                Dim physicalPath As String = Nothing
                Dim physicalLogPath As String = Nothing
                Dim newDBLocation As String = Nothing

                'Get the database location
                dbMaintenance.GetDatabaseLocation(dbStatus, dbLogStatus, physicalPath, physicalLogPath)

                'Ensure the database is online
                If dbStatus <> "ONLINE" OrElse dbLogStatus <> "ONLINE" Then
                    ' Both the data and log files must report ONLINE before a move is attempted.
                    MessageBox.Show("Please ensure that AURORA database is online before attempting again.", appTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
                    Exit Sub
                End If

                'Confirm the move with the user
                If MessageBox.Show(String.Format(Utils.GetResource("ConfirmDatabaseMoveQuestion"), physicalPath, dbStatus), appTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) <> MessageBoxResult.Yes Then
                    Exit Sub
                End If

                'Set the DB Location
                Try
                    Using fbd As New Forms.FolderBrowserDialog()
                        fbd.Description = "Please select the folder for the new AURORA database files location"

                        If fbd.ShowDialog() = Forms.DialogResult.OK Then
                            newDBLocation = fbd.SelectedPath
                            NewDatabaseLocationTextBox.Text = newDBLocation
                        End If
                    End Using

                    ' In Visual Basic, comparing a string with Nothing also matches an empty
                    ' string, so a cancelled dialog or an empty path ends the method here.
                    If newDBLocation = Nothing Then Exit Sub

                    dbMaintenance.SetDatabaseLocation(newDBLocation)

                    MessageBox.Show(Utils.GetResource("MoveDatabaseMessage"), appTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)

                    'Confirm the database was moved
                    dbMaintenance.GetDatabaseLocation(dbStatus, dbLogStatus, physicalPath, physicalLogPath)

                    ' Success means the data file now sits directly in the chosen folder. Choosing
                    ' C:\NewData expects C:\NewData\AURORA.mdf.
                    If physicalPath = $"{newDBLocation}\AURORA.mdf" Then
                        MessageBox.Show(String.Format(Utils.GetResource("DatabaseMovedMessage"), physicalPath, dbStatus), appTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    Else
                        MessageBox.Show(Utils.GetResource("DatabaseNotMovedMessage"), appTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    End If

                Catch ex As Exception
                    ' This inner Catch exits on its own, so the outer Catch only sees failures
                    ' from before the folder step.
                    DisplayExceptionMessageLogError("New AURORA database location file path", Utils.GetResource("ErrorSettingPath"), Title, ex)
                    Exit Sub
                End Try


            Catch ex As Exception
                DisplayExceptionMessageLogError("New AURORA database location has not been set", appTitle, Title, ex)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Logs the exception with a log title, its full text and its stack trace. Then it shows the
    ''' message, a blank line and the exception's message under the given title.
    ''' </summary>
    Friend Sub DisplayExceptionMessageLogError(logTitle As String, message As String, title As String, ex As Exception)
        Dim logMessage As String = String.Format("{0}{1}{2}{1}{3}", logTitle, Environment.NewLine, ex.ToString(), ex.StackTrace)

        ErrorManagement.LogError(logMessage)

        MessageBox.Show(String.Format("{0}{1}{1}{2}", message, Environment.NewLine, ex.Message), title, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

End Class
