' Collects counts of system health problems for the current thread principal and exposes each as a
' number plus a localized text, with a combined severity derived from them. Refresh is the only
' path that reloads the values. It queries the data layer, stores the results in fields and raises
' PropertyChanged for what it touched, ending with HighestSeverity so bound views re-evaluate the
' summary after its inputs. The constructor decides whether database size is checked, and that
' flag and the panel connection count are shared across all instances. CheckPanelConnectionCount
' lets any caller raise the shared SpecialPropertyChanged event without an instance.
Imports System.ComponentModel
Imports Valvivio.Enums

Public Class HealthProblems
    Implements INotifyPropertyChanged

#Region " Declarations "
    ''' <summary>
    ''' Shared, so the most recently constructed instance decides it for every instance; it is False
    ''' only when the software is licensed for full SQL and the server is not SQL Server Express.
    ''' </summary>
    Private Shared _checkDB As Boolean = True

    Private _transactionsHealthProblem As Integer
    Private _numberOfInactivePanels As Integer
    Private _numberOfLowBatteries As Integer
    ''' <summary>
    ''' Cache of the last value computed by HighestSeverity; it is rewritten on each read of that
    ''' property, not in Refresh.
    ''' </summary>
    Private _highestSeverity As HealthProblemSeverity
    ''' <summary>
    ''' Database size as last read in Refresh; HighestSeverity compares it against 7.5 and 9.5.
    ''' </summary>
    Private _dbSize As Double = 0

    Private _oldBackup As Boolean = False

    Private _databaseBackupExists As Boolean = False

    ''' <summary>
    ''' Shared between instances; it holds 0 when the count reported by the data layer is 15 or
    ''' less, and otherwise the count itself.
    ''' </summary>
    Private Shared _panelConnectionLimit As Integer

#End Region

#Region " Events "
    ''' <summary>
    ''' Raised when a health problem Item has changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Public Shared Event ItemChanged(ByVal sender As Object)

    ''' <summary>
    ''' Raised when OUR Health Problem Severity Changed
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region " Properties "

    Public ReadOnly Property TransactionsHealthProblem As Integer
        Get
            Return _transactionsHealthProblem
        End Get
    End Property

    Public ReadOnly Property TransactionsHealthProblemText As String
        Get
            ' Zero yields empty text so nothing shows; from 1000 upward a separate resource string
            ' is used, e.g. 250 formats NewTransactions and 1200 formats NewTransactions1000.
            If TransactionsHealthProblem = 0 Then Return String.Empty
            Dim retString As String = String.Format(Utils.GetResource("NewTransactions"), TransactionsHealthProblem)
            If TransactionsHealthProblem >= 1000 Then
                retString = String.Format(Utils.GetResource("NewTransactions1000"), TransactionsHealthProblem)
            End If
            Return retString
        End Get
    End Property

    Public ReadOnly Property NumberOfInactivePanels As Integer
        Get
            Return _numberOfInactivePanels
        End Get
    End Property

    Public ReadOnly Property NumberOfInactivePanelsText As String
        Get
            If NumberOfInactivePanels = 0 Then Return String.Empty
            Return String.Format(Utils.GetResource("InactivePanels"), NumberOfInactivePanels)
        End Get
    End Property


    Public ReadOnly Property NumberOfLowBatteries As Integer
        Get
            Return _numberOfLowBatteries
        End Get
    End Property

    Public ReadOnly Property NumberOfLowBatteriesText As String
        Get
            If NumberOfLowBatteries = 0 Then Return String.Empty
            Return String.Format(Utils.GetResource("LocksWithLowBatteries"), NumberOfLowBatteries)
        End Get
    End Property

    ''' <summary>
    ''' Each rule below overrides the one before, so the result ranks Critical over Unregistered
    ''' over Warning, and Normal is returned only when none matched. Example with CheckDB True,
    ''' registered software and an existing backup: a size of 8.0 matches only the first rule and
    ''' gives Warning, while 9.6 also matches the last rule and gives Critical.
    ''' </summary>
    Public ReadOnly Property HighestSeverity As HealthProblemSeverity
        Get
            ' isNormal is set True once any problem rule has matched; it stays False only when the
            ' result must be Normal.
            Dim isNormal As Boolean = False

            ' Size thresholds count only while CheckDB is True; a panel count above 15 appears
            ' here only because Refresh stores 0 for counts of 15 or less.
            If NumberOfInactivePanels > 0 Or NumberOfLowBatteries > 0 Or (DatabaseSizeHealthProblem >= 7.5 And CheckDB) Or PanelConnectionLimit > 15 Or BackupIsOld Then
                _highestSeverity = HealthProblemSeverity.Warning
                isNormal = True
            End If

            If Not Valvivio.SoftwareRegistration.BasicSoftwareIsRegistered Then
                _highestSeverity = HealthProblemSeverity.Unregistered
                isNormal = True
            End If

            ' A missing scheduled backup alone is Critical, and since DatabaseBackupExists starts
            ' False, a new instance reports Critical until Refresh has set it.
            If TransactionsHealthProblem > 0 Or (DatabaseSizeHealthProblem >= 9.5 And CheckDB) Or Not DatabaseBackupExists Then
                _highestSeverity = HealthProblemSeverity.Critical
                isNormal = True
            End If

            If Not isNormal Then
                _highestSeverity = HealthProblemSeverity.Normal
                isNormal = True
            End If
            Return _highestSeverity
        End Get
    End Property

    Public ReadOnly Property DatabaseSizeHealthProblem As Double
        Get
            Return _dbSize
        End Get
    End Property

    Public ReadOnly Property DatabaseSizeHealthProblemText As String
        Get
            ' Unlike the other texts, this one is formatted even when the size is 0, so it never
            ' returns empty.
            Return String.Format(Utils.GetResource("DatabaseSizeWithParameter"), DatabaseSizeHealthProblem)
        End Get
    End Property

    Public Shared ReadOnly Property CheckDB As Boolean
        Get
            Return _checkDB
        End Get
    End Property

    Public ReadOnly Property DatabaseBackupExists As Boolean
        Get
            Return _databaseBackupExists
        End Get
    End Property

    Public ReadOnly Property DatabaseBackupExistsText As String
        Get
            If DatabaseBackupExists Then Return String.Empty
            Return Utils.GetResource("NoBackupExists")
        End Get
    End Property

    Public ReadOnly Property BackupIsOld As Boolean
        Get
            Return _oldBackup
        End Get
    End Property

    Public ReadOnly Property BackupIsOldText As String
        Get
            If Not BackupIsOld Then Return String.Empty
            Return Utils.GetResource("YourDatabaseIsOld")
        End Get
    End Property

    Public ReadOnly Property PanelConnectionLimit As Integer
        Get
            Return _panelConnectionLimit
        End Get
    End Property

    Public ReadOnly Property PanelConnectionLimitText As String
        Get
            ' The value is 0 whenever the count is 15 or less, so the message shows only above
            ' that threshold; the count itself is not part of the text.
            If PanelConnectionLimit = 0 Then
                Return String.Empty
            End If
            Return Utils.GetResource("HealthProblemCommsService")
        End Get
    End Property

#End Region

    Sub New()
        ' Because the field is shared, this overwrites the setting for instances that already
        ' exist.
        If SoftwareRegistration.IsLicensedFor(LicenseType.FullSQL) AndAlso Not DatabaseMaintenance.IsSQLServerExpress() Then
            _checkDB = False
        Else
            _checkDB = True
        End If
    End Sub

    Public Shared Sub CheckPanelConnectionCount()
        ' The argument names PanelConnectionLimit, but the handler raises the parameterless
        ' SpecialPropertyChanged, so listeners learn only that something changed.
        PanelConnectionCheckChanged(New PropertyChangedEventArgs("PanelConnectionLimit"))
    End Sub

    ''' <summary>
    ''' Refresh the health problems
    ''' </summary>
    Public Sub Refresh()
        Try
            Dim carryOn = True
            ' When CMAC features and forced working sites are on, queries run only if the
            ' principal's Sites and EnrolledSites counts differ. Otherwise, or when the thread
            ' principal is not a ValvivioPrincipal, the counts are zeroed.
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites Then
                carryOn = False
                Dim kp = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
                If kp IsNot Nothing AndAlso kp.Sites.Count <> kp.EnrolledSites.Count Then
                    carryOn = True
                End If
            End If

            If carryOn Then
                'Transactions
                Dim origTransactions = _transactionsHealthProblem
                ' TryCast passes Nothing if the thread principal is not a ValvivioPrincipal.
                _transactionsHealthProblem = DAL.HealthProblems.GetHealthProblemTransactions(TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
                ' Notifications fire only on a change, and in pairs so that both the number and
                ' its text binding update.
                If _transactionsHealthProblem <> origTransactions Then
                    OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(TransactionsHealthProblem)))
                    OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(TransactionsHealthProblemText)))
                End If

                'inactive panels
                Dim origInactivePanels As Integer = _numberOfInactivePanels
                _numberOfInactivePanels = DAL.HealthProblems.GetInactivePanels(TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
                If _numberOfInactivePanels <> origInactivePanels Then
                    OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(NumberOfInactivePanels)))
                    OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(NumberOfInactivePanelsText)))
                End If

                'locks with low batteries
                Dim origLowBatteriesLocks As Integer = _numberOfLowBatteries
                _numberOfLowBatteries = DAL.HealthProblems.GetLowBatteryLockCount(TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
                If _numberOfLowBatteries <> origLowBatteriesLocks Then
                    OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(NumberOfLowBatteries)))
                    OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(NumberOfLowBatteriesText)))
                End If

                ' The raw count is thresholded before it is stored: e.g. 12 stores 0 and clears
                ' the text, while 20 stores 20 and makes HighestSeverity at least Warning.
                Dim origPanelConnectionLimit As Integer = DAL.HealthProblems.GetPanelConnectionCounts(TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
                If origPanelConnectionLimit <= 15 Then
                    _panelConnectionLimit = 0
                Else
                    _panelConnectionLimit = origPanelConnectionLimit
                End If
                ' Raised on every refresh, whether or not the stored value changed.
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(PanelConnectionLimit)))
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(PanelConnectionLimitText)))

            Else
                'idle state!
                _transactionsHealthProblem = 0
                ' In the idle branch every count is zeroed and notified unconditionally, even if
                ' it was already 0.
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(TransactionsHealthProblem)))
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(TransactionsHealthProblemText)))

                _numberOfInactivePanels = 0
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(NumberOfInactivePanels)))
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(NumberOfInactivePanelsText)))

                _numberOfLowBatteries = 0
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(NumberOfLowBatteries)))
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(NumberOfLowBatteriesText)))

                _panelConnectionLimit = 0
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(PanelConnectionLimit)))
                OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(PanelConnectionLimitText)))

            End If

            ' When CheckDB is False the size is neither read nor updated, and HighestSeverity
            ' ignores it.
            If CheckDB Then
                'db size
                Dim origdbSize = _dbSize
                ' The comparison after this call detects whether the call changed _dbSize.
                DAL.DatabaseMaintenance.DatabaseSize(_dbSize, 0)
                If _dbSize <> origdbSize Then
                    OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(DatabaseSizeHealthProblem)))
                    OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(DatabaseSizeHealthProblemText)))
                End If
            End If

            'backup last written
            _oldBackup = DAL.DatabaseMaintenance.IsLastBackupOld()
            ' Both backup flags are read and notified on every refresh, whatever carryOn was.
            OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(BackupIsOld)))
            OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(BackupIsOldText)))

            'database backup not done
            _databaseBackupExists = DAL.DatabaseMaintenance.DoesAScheduledBackupExist()
            OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(DatabaseBackupExists)))
            OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(DatabaseBackupExistsText)))

            ' Raised last so that listeners re-read HighestSeverity after all of its inputs have
            ' been stored.
            OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(HighestSeverity)))

        Catch ex As Exception
            ' Any failure ends the refresh at that step. Fields already updated keep their new
            ' values, the rest keep their old ones, and the exception text and stack trace are
            ' logged instead of thrown.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
        End Try
    End Sub

    ''' <summary>
    ''' Re-raises only the text properties, so bindings re-read the resource strings without any
    ''' data-layer query.
    ''' </summary>
    Public Sub RefreshText()
        OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(TransactionsHealthProblemText)))
        OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(BackupIsOldText)))
        OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(NumberOfInactivePanelsText)))
        OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(NumberOfLowBatteriesText)))
        OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(PanelConnectionLimitText)))
        OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(DatabaseSizeHealthProblemText)))
        OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(DatabaseBackupExistsText)))
    End Sub

    ''' <summary>
    ''' An Item has changed.  Refresh our Message Ticker with new resuls.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event SpecialPropertyChanged()

    ''' <summary>
    ''' e is not used; the shared event is raised through MTDispatchHelper.BeginInvoke rather than
    ''' directly.
    ''' </summary>
    Protected Shared Sub PanelConnectionCheckChanged(e As System.ComponentModel.PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub()
                                         RaiseEvent SpecialPropertyChanged()
                                     End Sub)
    End Sub

    ''' <summary>
    ''' Every instance notification goes through MTDispatchHelper.BeginInvoke; the lambda captures
    ''' e, so each queued raise carries its own argument.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

End Class
