' Wraps pending panel package rows and keeps a per-panel list of them in step with the data layer.
' PendingPackage reads each value from its DataRow, mostly from the original row version, and
' derives a package type from the requested action, memory location and package columns.
' PendingPackagesList loads a panel's packages through DAL, then follows the shared PackageAdded
' and PackageDeleted events to insert or remove items whose Panel_ID matches its panel. Refresh
' repopulates the rows and asks each item to compare its current Status with the value last read,
' raising PropertyChanged through MTDispatchHelper when they differ. Dispose must be called to
' detach the list from the shared events.
Imports System.ComponentModel
Imports Valvivio.Enums

Public Class PendingPackage
   Inherits Base
   Implements INotifyPropertyChanged

#Region "Property Changed Event Args and Delegates"

   ''' <summary>
   ''' One shared instance serves every "Status" notification, so raising it allocates nothing.
   ''' </summary>
   Protected Shared ReadOnly StatusEventArgs As New PropertyChangedEventArgs("Status")
#End Region

#Region "Common Panel Properties"

   Public ReadOnly Property DateCreated As Date
      Get
         ' Always reads the original row version and converts the stored UTC value to local time
         ' through Utils.
         Return Utils.ConvertDateFromUTCDate(DirectCast(_row("DateCreated", DataRowVersion.Original), Date))
      End Get
   End Property

   Public ReadOnly Property DateCompleted As Date?
      Get
         ' Deleted or detached rows yield Nothing, and so does a DBNull current value; otherwise
         ' the original version is converted from UTC.
         If _row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Detached AndAlso Not IsDBNull(_row("DateCompleted")) Then
            Return Utils.ConvertDateFromUTCDate(DirectCast(_row("DateCompleted", DataRowVersion.Original), Date))
         End If
         Return Nothing
      End Get
   End Property

   Public ReadOnly Property PackageType As PackageType
      Get
         ' DBNull in MemoryLocation or Package becomes Nothing before the lookup. All three inputs
         ' come from the original version, so unaccepted edits do not change the type.
         Return GetPackageType(_row("RequestedAction", DataRowVersion.Original), If(IsDBNull(_row("MemoryLocation", DataRowVersion.Original)), Nothing, _row("MemoryLocation", DataRowVersion.Original)), If(IsDBNull(_row("Package", DataRowVersion.Original)), Nothing, _row("Package", DataRowVersion.Original)))
      End Get
   End Property
#End Region

   ''' <summary>
   ''' Baseline for change detection, holding the Status value seen at the last read of the Status
   ''' property.
   ''' </summary>
   Dim _status As Integer
   Public ReadOnly Property Status As PackageStatus
      Get
         ' A deleted or detached row reports Successful and leaves the baseline untouched.
         ' Otherwise the read refreshes _status, so a later CheckStatusChange only fires for
         ' values set after this read.
         If _row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Detached Then
            _status = _row("Status")
            Return _row("Status")
         End If
         Return PackageStatus.Successful
      End Get
   End Property

   Protected Friend Sub New(ByVal row As DataRow)
      MyBase.new(row)
   End Sub

   Public Sub Save() 'save not implemented on these objects
      Throw New NotImplementedException
   End Sub

   Protected Friend Overrides Sub Delete()
      Throw New NotImplementedException
   End Sub

   ''' <summary>
   ''' Called by PendingPackagesList.Refresh after the rows are repopulated. Because _status is only
   ''' updated by the Status getter, the event repeats on each check until a listener reads Status
   ''' again.
   ''' </summary>
   Protected Friend Sub CheckStatusChange()
      If _row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Detached AndAlso _row("Status") <> _status Then
         OnPropertyChanged(StatusEventArgs)
      End If
   End Sub

   ''' <summary>
   ''' Besides the status check, raises "DateCompleted" when the current column has a value and the
   ''' original version is empty or converts to a different local time.
   ''' </summary>
   Protected Friend Sub CheckStatusHistoryChange()
      If _row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Detached Then
         If _row("Status") <> _status Then
            OnPropertyChanged(StatusEventArgs)
         End If
         If Not IsDBNull(_row("DateCompleted")) Then
            If Not DateCompleted.HasValue OrElse DateCompleted.Value <> Utils.ConvertDateFromUTCDate(DirectCast(_row("DateCompleted"), Date)) Then
               OnPropertyChanged(New PropertyChangedEventArgs("DateCompleted"))
            End If
         End If
      End If
   End Sub

   Public Shared Function GetPendingPackageHistory(ByVal ID As Guid) As PendingPackage
      Return DAL.ServerPackageHistory.GetServerPackageHistory(ID)
   End Function

   ''' <summary>
   ''' Chooses first by RequestedAction, then by MemoryLocation, or by Package for action 49. For
   ''' example, action 26 with location 929 gives ReaderInfo, and action 49 with Package "U" gives
   ''' CredentialUpdate. Actions 200 and 203 map to ArmPartition whatever the location.
   ''' </summary>
   Private Shared Function GetPackageType(ByVal RequestedAction As Integer, ByVal MemoryLocation As String, Optional ByVal Package As String = Nothing) As PackageType
      Select Case RequestedAction
         Case 1
            Select Case MemoryLocation
               Case 1536 To 1616
                  Return PackageType.FloorTimedUnlock
            End Select
         Case 6
            Select Case MemoryLocation
               Case Is = 918
                  Return PackageType.FloorStatus
               Case Is = 1712
                  Return PackageType.AuxOutputStatus
            End Select
         Case 7
            Select Case MemoryLocation
               Case Is = 512 'TZAndFloor
                  Return PackageType.TZToggle
               Case Is = 162
                  Return PackageType.InputToggle
               Case Is = 1728, Is = 1736 'aux output and IOCB Output
                  Return PackageType.AuxOutputToggle
               Case Is = 9552
                  Return PackageType.IOCBInputToggle
               Case Is = 9632
                  Return PackageType.IOCBOutputToggle
            End Select
         Case 12
            Select Case MemoryLocation
               Case Is = 785
                  Return PackageType.FloorHoldTimer
            End Select
         Case 15
            Select Case MemoryLocation
               Case Is = 2545
                  Return PackageType.RTEInformation
            End Select
         Case 24
            Select Case MemoryLocation
               Case Is = 2496, Is = 11008 'aux and input rules
                  Return PackageType.IORule
               Case Is = 6912
                  Return PackageType.IOCBTimer
               Case Is = 8448, Is = 9296
                  Return PackageType.IOCBRule
               Case Is = 9488
                  Return PackageType.AssignTZToIOCBInput
               Case Is = 9728 'assign tz to output
                  Return PackageType.AssignTZToIOCBOutput
            End Select
         Case 26
            Select Case MemoryLocation
               Case Is = 366, Is = 400, Is = 2315
                  Return PackageType.AntiPassback
               Case Is = 880, Is = 848, Is = 1077, Is = 1079
                  Return PackageType.Present3
               Case Is = 929
                  Return PackageType.ReaderInfo
               Case Is = 2545
                  Return PackageType.RTE
               Case Is = 11712
                  Return PackageType.DualCustody
               Case Is = 1280
                  Return PackageType.FPIGroupRange
            End Select
         Case 31
            Select Case MemoryLocation
               Case Is = 1168
                  Return PackageType.PowerFailOutput
               Case Is = 1169
                  Return PackageType.DuressOutput
               Case Is = 1170
                  Return PackageType.InvalidCodeOutput
               Case Is = 1171
                  Return PackageType.PowerFailTime
            End Select
         Case 34
            Select Case MemoryLocation
               Case Is = 1288
                  Return PackageType.Password
               Case Is = 246
                  Return PackageType.HardwareSettings
            End Select
         Case 49
            Select Case Package
               Case Is = "N"
                  Return PackageType.NewCredential
               Case Is = "D"
                  Return PackageType.CredentialDelete
               Case Is = "U", Is = "085"
                  Return PackageType.CredentialUpdate
            End Select
         Case 200, 203
            Return PackageType.ArmPartition
      End Select
      ' Reached when no inner case returned. If the action number itself is a defined PackageType
      ' value, that member is returned, so an action with an unlisted location can still map by
      ' its number alone. Anything else becomes Unknown.
      If [Enum].IsDefined(GetType(PackageType), RequestedAction) Then
         Return CType([Enum].ToObject(GetType(PackageType), RequestedAction), PackageType)
      End If
      Return PackageType.Unknown
   End Function

   Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
      Throw New NotImplementedException
   End Sub

   Protected Overrides Sub RaisePropertyChangedEvents()
      Throw New NotImplementedException
   End Sub

   Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

   ''' <summary>
   ''' Hands the raise to MTDispatchHelper.BeginInvoke instead of raising inline. The lambda
   ''' captures e, so the same args object reaches every handler.
   ''' </summary>
   Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
      MTDispatchHelper.BeginInvoke(Sub()
                                      RaiseEvent PropertyChanged(Me, e)
                                   End Sub)
   End Sub
End Class

''' <summary>
''' Observable collection of one panel's pending packages that tracks the data layer's shared add
''' and delete events.
''' </summary>
Public Class PendingPackagesList
   Inherits HelperClasses.MTObservableCollection(Of PendingPackage)
   Implements IDisposable

   Protected Shared ReadOnly TotalPendingEventArgs As New PropertyChangedEventArgs("TotalPending")

   ''' <summary>
   ''' Holds the Panel passed to the constructor. It is cast back to Panel for ID filtering and used
   ''' late-bound in Refresh.
   ''' </summary>
   Private _parent As Object

   Public Sub New(Panel As Panel)
      MyBase.New(DAL.ServerPackage.GetPanelPackages(Panel.ID))
      _parent = Panel
      ' Subscribing to shared events makes the DAL reference this list, so it stays alive and
      ' keeps receiving rows until Dispose removes the handlers.
      AddHandler DAL.ServerPackage.PackageDeleted, AddressOf PackageRemoved
      AddHandler DAL.ServerPackage.PackageAdded, AddressOf PackageAdded
   End Sub

   Private _refreshTimer As Timers.Timer
   ''' <summary>
   ''' Created lazily with a 1000 ms interval and wired to AutoRefresh. Constructing a
   ''' System.Timers.Timer does not start it.
   ''' </summary>
   Private ReadOnly Property RefreshTimer As Timers.Timer
      Get
         If _refreshTimer Is Nothing Then
            _refreshTimer = New Timers.Timer(1000)
            AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
         End If
         Return _refreshTimer
      End Get
   End Property

   Private _lastRefresh As Date = Date.Now
   ''' <summary>
   ''' The private setter raises the list's own PropertyChanged directly, on whichever thread
   ''' assigns the value. When AutoRefresh assigns it, that is a timer thread.
   ''' </summary>
   Public Property LastRefresh As Date
      Get
         Return _lastRefresh
      End Get
      Private Set(value As Date)
         _lastRefresh = value
         RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(LastRefresh)))
      End Set
   End Property

   Private Sub PackageAdded(ByVal row As DataRow)
      ' Rows for other panels arrive on the same shared event, so only rows whose Panel_ID equals
      ' this panel's ID are wrapped.
      Dim PanelID As Guid = If(row("Panel_ID"), Nothing)
      If Equals(CType(_parent, Panel).ID, PanelID) Then
         ' Inserting at index 0 puts the newest package first.
         InsertItem(0, New PendingPackage(row))
      End If
   End Sub

   Private Sub PackageRemoved(ByVal row As DataRow)
      ' A deleted row only exposes its original values, so Panel_ID and ID are read from
      ' DataRowVersion.Original.
      Dim PanelID As Guid = If(row("Panel_ID", DataRowVersion.Original), Nothing)
      If Equals(CType(_parent, Panel).ID, PanelID) Then
         ' Matches by ID against a snapshot of Items. A row not in the list gives -1 and nothing
         ' is removed.
         Dim index = Items.ToList().FindIndex(Function(x) Equals(x.ID, row("ID", DataRowVersion.Original)))
         If index >= 0 And index < Items.Count Then
            If index >= 0 Then
               Remove(Items(index))
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' Runs on each timer tick and keeps local changes while repopulating.
   ''' </summary>
   Private Sub AutoRefresh(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
      Refresh(True)
      LastRefresh = Date.Now
   End Sub

   Public Sub Refresh(Optional keepChanges As Boolean = False)
      ' Status checks and the LastRefresh stamp happen only when PanelPackagesPopulate returns
      ' True. keepChanges is passed through unchanged.
      If DAL.ServerPackage.PanelPackagesPopulate(_parent.ID, keepChanges) Then
         For Each Package In Items 'Check for status change
            Package.CheckStatusChange()
         Next
         LastRefresh = Date.Now
      End If
   End Sub

   Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

   Private disposedValue As Boolean ' To detect redundant calls

   ''' <summary>
   ''' Handlers are removed only when disposing is True, while the timer is disposed in both paths.
   ''' The flag makes repeated calls do nothing.
   ''' </summary>
   Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
         If disposing Then
            RemoveHandler DAL.ServerPackage.PackageDeleted, AddressOf PackageRemoved
            RemoveHandler DAL.ServerPackage.PackageAdded, AddressOf PackageAdded
         End If

         If _refreshTimer IsNot Nothing Then
            _refreshTimer.Dispose()
         End If
      End If
      Me.disposedValue = True
   End Sub

   ' This code added by Visual Basic to correctly implement the disposable pattern.
   Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub

End Class
