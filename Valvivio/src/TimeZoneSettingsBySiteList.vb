' Keeps one site's time zone settings as an observable list with up to three built-in entries (not
' applicable, all day, always) at the front, and records which items were added or removed and how
' many schedules the site's ValvivioSchedule time zones hold. The constructor loads the items from
' JoinSiteTimeZones and subscribes to item events, site time zone table changes and removals from
' the application-wide time zone pool, so the list, its tracking lists and the schedule count
' follow changes made elsewhere. Create and Clone give a new setting the lowest free Number for
' its schedule type. Save writes deletions, every item and queued comms package rows in one
' transaction, then accepts and reloads. Delete(setting) commits a single removal at once, queuing
' packages for panel devices that use the time zone, and undoes the removal if the write fails;
' RejectChanges returns the list to its last accepted state.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Security
Imports System.Threading
Imports System.Data.Common
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.HelperClasses

''' <summary>
''' Represents a strongly-typed, observable collection of <see cref="TimeZoneSettingsBySite">TimeZoneSettingsBySite</see> objects.
''' </summary>
Public Class TimeZoneSettingsBySiteList
    Inherits MTObservableCollection(Of TimeZoneSettingsBySite)

#Region "Private Instance Fields"
    ''' <summary>
    ''' The site that owns these settings. Its ID filters the table and pool events handled below,
    ''' and it is passed to every new setting and to the Comms package builders.
    ''' </summary>
    Private _parent As Site
    ''' <summary>
    ''' Settings inserted since the last accept or reject. Removing one of them only takes it out of
    ''' this list, so a setting that was never saved never reaches _deletedItems.
    ''' </summary>
    Private _addedItems As New List(Of TimeZoneSettingsBySite)
    ''' <summary>
    ''' Settings removed since the last accept. Save deletes and saves them before the remaining
    ''' items, InsertItem takes a reinserted setting back out of this list, and RejectChanges
    ''' appends them to the end of the collection again.
    ''' </summary>
    Private _deletedItems As New List(Of TimeZoneSettingsBySite)
    ''' <summary>
    ''' Set by InsertItem, RemoveItem and the item event handlers. AcceptChanges and RejectChanges
    ''' clear it, and Refresh clears it unless keepChanges is True.
    ''' </summary>
    Private _wasModified As Boolean = False
    ''' <summary>
    ''' Running total of schedules in ValvivioSchedule time zones. InsertItem and Save compare it
    ''' with MaxSchedules.
    ''' </summary>
    Private _numberOfSchedules As Integer

#End Region

#Region "Public Constants"

    ''' <summary> Gets the maximum number of time zones allowed by the application.</summary>
    Public Const MaxTimeZones As Integer = 255
    ''' <summary> Gets the maximum number of schedules allowed by the application.</summary>
    Public Const MaxSchedules As Integer = 510

#End Region

#Region "Internal Instance Fields"

    ''' <summary>
    ''' Package rows that Save and Delete(setting) queue for the panels. They are written through
    ''' ServerPackage in the same transaction as the data, then accepted or rejected and cleared.
    ''' </summary>
    Private _CommsTZRows As New List(Of DataRow)
    ''' <summary>
    ''' Set when a setting raises PropertyChanged for TimeZone or FirstPersonIn, so that Save builds
    ''' package rows even when nothing was added.
    ''' </summary>
    Private _getCommsPackages As Boolean = False

#End Region

#Region "Public Instance Fields"

    ''' <summary> 
    ''' Gets the number of schedules that exists in the current instance of <see cref="TimeZoneSettingsBySiteList">TimeZoneSettingsBySiteList</see>.
    ''' </summary>
    Public ReadOnly Property NumberOfSchedules
        Get
            ' Counts only schedules of ValvivioSchedule time zones. InsertItem, RemoveItem,
            ' ScheduleCountChanged and the row handlers keep it in step, and Refresh reloads it.
            Return _numberOfSchedules
        End Get
    End Property

    ''' <summary> Gets a value indicating whether the current instance of <see cref="TimeZoneSettingsBySiteList">TimeZoneSettingsBySiteList</see> was modified.</summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

#End Region

#Region "Public Instance Methods"

    ''' <summary>
    ''' Hidden so that a list cannot be built without a site.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only code in the same assembly or in derived types can build the list, and always for a
    ''' given site.
    ''' </summary>
    Protected Friend Sub New(ByVal site As Site)

        ' The base collection starts with the site's stored settings, in the order the data layer
        ' returns them.
        MyBase.New(JoinSiteTimeZones.GetSiteTimeZones(site))

        ' The schedule count is read from the data layer, not summed from the loaded items.
        _numberOfSchedules = JoinSiteTimeZones.GetNumberOfSchedules(site.ID)

        _parent = site

        ' Handlers are attached only to the loaded settings. The built-in entries inserted next go
        ' through InsertItem, which attaches no handlers to the built-in IDs.
        For Each tzSetting As TimeZoneSettingsBySite In Me.Items
            AddHandler tzSetting.TimeZone.SchedulesChanged, New EventHandler(Of TScheduleCountChangeEventArgs)(AddressOf ScheduleCountChanged)
            AddHandler tzSetting.PropertyChanged, AddressOf TimeZonePropertyChanged
            AddHandler tzSetting.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected
        Next

        'Insert No Access schedule
        If TimeZone.NotApplicable IsNot Nothing Then
            ' Insert runs the overridden InsertItem, which sets _wasModified; the flag is cleared
            ' again at the end of the constructor. The not applicable entry gets Number 0.
            MyBase.Insert(0, New TimeZoneSettingsBySite(TimeZone.NotApplicable, site, 0))
        End If

        'Insert 24 Hours schedule
        If TimeZone.AllDay IsNot Nothing Then
            ' The all day entry gets Number MaxTimeZones (255) and the always entry gets 256.
            ' These Numbers can end up last after Sort, and Create and Clone use that last Number
            ' to bound their candidate range.
            MyBase.Insert(1, New TimeZoneSettingsBySite(TimeZone.AllDay, site, MaxTimeZones))
        End If

        'Insert In Schedule Ever schedule 
        If TimeZone.Always IsNot Nothing Then
            MyBase.Insert(2, New TimeZoneSettingsBySite(TimeZone.Always, site, 256))
        End If

        ' The table handler reacts only to rows for this site. The pool handler acts only when
        ' time zones are removed from the pool.
        AddHandler JoinSiteTimeZones.SiteTimeZonesChanged, AddressOf TimeZoneSettingsBySiteChanged
        AddHandler ApplicationSettings.TimeZones.CollectionChanged, AddressOf TimeZonePoolChanged

        ' Cleared because the built-in inserts above went through InsertItem, which marks the list
        ' as modified.
        _wasModified = False

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method returned a new instance of a <see cref="TimeZoneSettingsBySite">TimeZoneSettingsBySite</see> that hasn't 
    ''' been saved yet.
    ''' </summary>
    ''' <returns>A <see cref="TimeZoneSettingsBySite">TimeZoneSettingsBySite</see></returns>
    ''' -----------------------------------------------------------------------------
    Public Function Create(ByVal Type As ScheduleTypes) As TimeZoneSettingsBySite

        ' The thread principal must be a ValvivioPrincipal; CType throws otherwise.
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-TimeZones") Then
            ' Raised before any number is picked or any time zone is created in the pool.
            Throw New SecurityException
        ElseIf Type = ScheduleTypes.ValvivioSchedule AndAlso Me.Items.Where(Function(x) x.TimeZone.Type = Type).Count = MaxTimeZones Then
            ' The limit counts every item whose time zone has the requested type, so a 256th
            ' ValvivioSchedule item fails here. Other types have no item limit in this method.
            Throw New ArgumentOutOfRangeException(Nothing, $"{Utils.GetResource("ReachedMaxTimeZones")} ({MaxTimeZones})")
        End If

        ' number1 becomes the new setting's Number, and number2 is the list position where it is
        ' inserted.
        Dim number1, number2 As Integer
        Dim numberIDs As New List(Of Integer)
        ' The sort runs on a copy, so the order of the list itself does not change.
        Dim tempList As List(Of TimeZoneSettingsBySite) = Me.Items.ToList

        tempList.Sort()

        Dim num As Integer

        ' Each type draws its Numbers from its own starting value: 1 for ValvivioSchedule, 4001
        ' for BestSchedule and 1001 for any other type.
        If Type = ScheduleTypes.ValvivioSchedule Then
            num = 1
        ElseIf Type = ScheduleTypes.BestSchedule Then
            num = 4001
        Else
            num = 1001
        End If
        ' Candidate numbers run from the type's start to the last Number after Sort, plus one. For
        ' example, ValvivioSchedule items whose highest sorted Number is 256 and with 1 and 2
        ' taken give candidates 1 to 257, and the result is 3.
        For i As Integer = num To tempList(tempList.Count - 1).Number + 1
            numberIDs.Add(i)
        Next

        ' Keeps only the candidates that no item in the list already uses as its Number. The query
        ' runs lazily each time it is enumerated below.
        Dim tempListOfAvailableIDs = numberIDs.Where(Function(n) Me.Items.FirstOrDefault(Function(x) x.Number = n) Is Nothing)

        ' The candidate list is empty when the type's start is past the last Number plus one. For
        ' example, a BestSchedule with 256 last gives a range of 4001 to 257, which is empty, so
        ' number1 falls back to 4001.
        If tempListOfAvailableIDs.Select(Function(n) n).Count > 0 Then
            number1 = tempListOfAvailableIDs.Min
        Else
            If Type = ScheduleTypes.ValvivioSchedule Then
                number1 = 1
            ElseIf Type = ScheduleTypes.BestSchedule Then
                number1 = 4001
            Else
                number1 = 1001
            End If
        End If

        ' For example, Number 3 gives position 6. The setting is inserted there only while 6 is
        ' below Count minus one; otherwise it is appended.
        number2 = number1 + 3

        ' The new time zone is created in the application pool before the setting is built around
        ' it.
        Dim tz As TimeZone = ApplicationSettings.TimeZones.CreateTimeZone(Type)
        Dim newTzSetting As New TimeZoneSettingsBySite(tz, _parent, number1)
        ' The default name joins the resource text with the chosen Number, so Number 3 gives
        ' "<resource> # 3".
        tz.Name = $"{Utils.GetResource("TimeZone")} # {number1.ToString}"
        ' Both Insert and Add run the overridden InsertItem, which puts the setting in
        ' _addedItems, adds its schedules to the count, attaches handlers and marks the list
        ' modified.
        If number2 < Me.Items.Count - 1 Then
            Me.Insert(number2, newTzSetting)
        Else
            Me.Add(newTzSetting)
        End If
        Return newTzSetting

    End Function

    ''' <summary>
    ''' An empty name makes the other overload build the default numbered name.
    ''' </summary>
    Public Function Clone(ByVal tzSettingsBySiteToClone As TimeZoneSettingsBySite) As TimeZoneSettingsBySite
        Return Clone(tzSettingsBySiteToClone, String.Empty)
    End Function

    ''' <summary>
    ''' Uses the same Number and position rules as Create, but takes the schedule type from the
    ''' setting being copied and copies its time zone in the pool.
    ''' </summary>
    Public Function Clone(ByVal tzSettingsBySiteToClone As TimeZoneSettingsBySite, ByVal tzName As String) As TimeZoneSettingsBySite

        ' The cloning rights are the same "Add-TimeZones" role that Create requires.
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-TimeZones") Then
            Throw New SecurityException
        ElseIf tzSettingsBySiteToClone.TimeZone.Type = ScheduleTypes.ValvivioSchedule AndAlso Me.Items.Where(Function(x) x.TimeZone.Type = tzSettingsBySiteToClone.TimeZone.Type).Count = MaxTimeZones Then
            Throw New ArgumentOutOfRangeException(Nothing, $"{Utils.GetResource("ReachedMaxTimeZones")} ({MaxTimeZones})")
        End If

        Dim number1, number2 As Integer
        Dim numberIDs As New List(Of Integer)
        Dim tempList As List(Of TimeZoneSettingsBySite) = Me.Items.ToList

        tempList.Sort()

        Dim num As Integer = 0

        If tzSettingsBySiteToClone.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
            num = 1
        ElseIf tzSettingsBySiteToClone.TimeZone.Type = ScheduleTypes.BestSchedule Then
            num = 4001
        Else
            num = 1001
        End If

        ' The candidate range works the same way as in Create: from the type's start to the last
        ' Number after Sort, plus one.
        For i As Integer = num To tempList(tempList.Count - 1).Number + 1
            numberIDs.Add(i)
        Next

        ' Only Numbers that no current item holds remain as candidates.
        Dim tempListOfAvailableIDs = numberIDs.Where(Function(n) Me.Items.FirstOrDefault(Function(x) x.Number = n) Is Nothing)

        If tempListOfAvailableIDs.Select(Function(n) n).Count > 0 Then
            number1 = tempListOfAvailableIDs.Min
        Else
            If tzSettingsBySiteToClone.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
                number1 = 1
            ElseIf tzSettingsBySiteToClone.TimeZone.Type = ScheduleTypes.BestSchedule Then
                number1 = 4001
            Else
                number1 = 1001
            End If
        End If

        ' The insert position follows the Create rule, three past the new Number.
        number2 = number1 + 3

        ' CloneTimeZone makes the copy inside the pool, so the pool already holds the new time
        ' zone before the setting is added here.
        Dim tz As TimeZone = ApplicationSettings.TimeZones.CloneTimeZone(tzSettingsBySiteToClone.TimeZone)
        Dim newTzSetting As New TimeZoneSettingsBySite(tz, _parent, number1)
        ' A null or empty tzName gets the same default name Create gives.
        If String.IsNullOrEmpty(tzName) Then
            tz.Name = $"{Utils.GetResource("TimeZone")} # {number1.ToString}"
        Else
            tz.Name = tzName
        End If
        ' The insert goes through InsertItem, so the limits on items and schedules are checked
        ' again there.
        If number2 < Me.Items.Count - 1 Then
            Me.Insert(number2, newTzSetting)
        Else
            Me.Add(newTzSetting)
        End If
        Return newTzSetting

    End Function

    ''' <summary>
    ''' Deletions are marked first, then the PreSave calls, package building, deletion saves, item
    ''' saves and package rows follow in one transaction. The changes are accepted and the list
    ''' reloaded only when the commit succeeds.
    ''' </summary>
    Public Sub Save()

        Dim success As Boolean = False

        ' Checked before anything is touched, so a list over 510 schedules writes nothing.
        If _numberOfSchedules > MaxSchedules Then Throw New ArgumentOutOfRangeException(Nothing, $"{Utils.GetResource("ReachedMaxSchedules")} ({MaxSchedules})")

        ' Delete is called on each removed setting before a connection is opened; their Save calls
        ' come later, inside the transaction.
        For Each tzSetting In _deletedItems
            tzSetting.Delete()
        Next

        ' Without a connection the method returns without saving, accepting or raising an error.
        If DatabaseState.CanConnect Then
            Try
                ' A single connection and transaction cover every write, so any failure rolls back
                ' both the data and the package rows.
                Using conn As DbConnection = GetNewConnection()
                    conn.Open()
                    Using transaction As DbTransaction = conn.BeginTransaction
                        Try
                            ' PreSave is called on every item, built-in entries included, before
                            ' any package row is built or any row is saved.
                            For Each tzs In Me.Items
                                tzs.PreSave()
                            Next

                            ' Package rows are built only after an add or a TimeZone or
                            ' FirstPersonIn change. Without either, Save writes only the rows
                            ' already queued by other calls.
                            If _getCommsPackages Or _addedItems.Count > 0 Then

                                ' Only ValvivioSchedule settings get per-time-zone rows; the False
                                ' argument marks them as updates, not deletions.
                                For Each tzs In _addedItems.Where(Function(x) x.TimeZone.Type = ScheduleTypes.ValvivioSchedule)
                                    For Each tzRow In Comms.CreateSolusTimeZonePackageRows(_parent, tzs, False)
                                        _CommsTZRows.Add(tzRow)
                                    Next
                                Next

                                For Each tzs In Me.Items.Where(Function(x) x.WasModified AndAlso x.TimeZone.Type = ScheduleTypes.ValvivioSchedule)
                                    For Each tzRow In Comms.CreateSolusTimeZonePackageRows(_parent, tzs, False)
                                        _CommsTZRows.Add(tzRow)
                                    Next
                                Next

                                ' The rows for the site's time zone table are built once per Save,
                                ' not once for each setting.
                                For Each tzRow In Comms.CreateTimeZonePackageRows(_parent)
                                    _CommsTZRows.Add(tzRow)
                                Next

                            End If

                            ' Deletions are saved before the remaining items. Deleted
                            ' ValvivioSchedule items also queue delete packages, marked by the
                            ' True argument.
                            For Each tzs In _deletedItems
                                If tzs.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
                                    For Each tzRow In Comms.CreateSolusTimeZonePackageRows(_parent, tzs, True)
                                        _CommsTZRows.Add(tzRow)
                                    Next
                                End If
                                tzs.Save(transaction)
                            Next

                            ' Every remaining item is saved, including the built-in entries.
                            For Each tzs In Me.Items
                                tzs.Save(transaction)
                            Next

                            ' Each row is registered with ServerPackage and saved in the same
                            ' transaction, so the packages persist only together with the data.
                            For Each packageRow In _CommsTZRows
                                ServerPackage.Add(packageRow)
                                ServerPackage.Save(packageRow, transaction)
                            Next

                            ' success is set only after the commit, so any exception leaves the
                            ' list and its tracking lists unaccepted.
                            transaction.Commit()
                            success = True
                        Catch ex As DBConcurrencyException
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As SqlClient.SqlException
                            transaction.Rollback()

                            ' SQL Server errors 2627 and 2601 are duplicate key violations and 547
                            ' is a constraint conflict. All three are treated as concurrency
                            ' conflicts; any other SQL error is logged and wrapped.
                            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                Throw New ValvivioConcurrencyException
                            Else
                                ErrorManagement.LogError(ex.ToString)
                                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                            End If
                        Catch ex As System.ArgumentOutOfRangeException
                            transaction.Rollback()
                            Throw ex
                        Catch ex As Exception
                            ' Any other failure is logged with its stack trace, rolled back, and
                            ' raised with the generic saving message.
                            ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            transaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ' Catches SQL errors raised outside the inner handler, such as during opening. The
                ' database is marked unreachable and the method returns without an exception and
                ' without accepting anything.
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            ' AcceptChanges first clears the tracking lists and the package queue; Refresh(False)
            ' then reloads the list from the database and clears the flags.
            If success Then
                AcceptChanges()
                Refresh(False)
                _parent.RefreshTimeZoneStatuses()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Empties the whole list. Every setting that is not in _addedItems is queued in _deletedItems,
    ''' built-in entries included, while only the other settings are deleted and dropped from the
    ''' pool.
    ''' </summary>
    Friend Sub Delete()

        ' The loop runs over a copy because the collection is cleared afterwards.
        For Each tz In Me.Items.ToList()
            If _addedItems.Contains(tz) Then
                _addedItems.Remove(tz)
            Else
                _deletedItems.Add(tz)
            End If

            If tz.TimeZone.ID <> TimeZone.AllDayTimeZoneID AndAlso tz.TimeZone.ID <> TimeZone.NATimeZoneID AndAlso tz.TimeZone.ID <> TimeZone.AlwaysTimeZoneID Then
                tz.Delete()
                ' The False argument is passed to the pool's Delete for each non-built-in time
                ' zone.
                ApplicationSettings.TimeZones.Delete(tz.TimeZone, False)
            End If
        Next
        ' ClearItems does not run the RemoveItem override, so there is no role or reference check,
        ' handlers stay attached and the schedule count is not changed.
        MyBase.ClearItems()

    End Sub

    ''' <summary>
    ''' Removes one setting and commits the removal right away in its own transaction, together with
    ''' every queued package row. On failure the setting is put back at its old index.
    ''' </summary>
    Public Sub Delete(ByVal timeZoneSetting As TimeZoneSettingsBySite)

        Dim committed As Boolean = False

        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-TimeZones") Then
            ' Unlike Create, this needs the "Delete-TimeZones" role.
            Throw New SecurityException
        ElseIf timeZoneSetting.TimeZone.ID = TimeZone.AllDayTimeZoneID OrElse timeZoneSetting.TimeZone.ID = TimeZone.NATimeZoneID OrElse timeZoneSetting.TimeZone.ID = TimeZone.AlwaysTimeZoneID Then
            ' Raised for any of the three built-in time zones, including the always entry.
            Throw New InvalidOperationException("You are not permitted to delete the NA or 24hr schedules from the site")
        ElseIf timeZoneSetting.TimeZone.Type = ScheduleTypes.EPlexSchedule Then
            ' An EPlexSchedule in use anywhere is refused. Other types may be deleted while
            ' referenced, and then get device packages below.
            If timeZoneSetting.TimeZone.IsReferenced = True Then Throw New InvalidOperationException(Utils.GetDataValidationResource("EPlexScheduleAssigned"))
        End If

        ' Without a connection nothing happens and no error is raised.
        If DatabaseState.CanConnect Then

            ' A setting that is not in this list is ignored without an error.
            Dim index As Integer = MyBase.IndexOf(timeZoneSetting)
            If index >= 0 Then
                ' Marks where this call's rows begin, so a failure can drop just these rows and
                ' leave the rows queued by earlier edits.
                Dim firstNewRow As Integer = _CommsTZRows.Count
                ' Device packages are built only when the time zone is referenced and the site has
                ' panels.
                If timeZoneSetting.TimeZone.IsReferenced AndAlso _parent.Panels IsNot Nothing Then
                    For Each panel As Panel In _parent.Panels
                        ' On ACU panels, doors, readers, auxiliary outputs, inputs and IOCB inputs
                        ' and outputs are checked against the time zone.
                        If TypeOf (panel) Is ACU Then
                            If CType(panel, ACU).Doors.Any(Function(d) d.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID) Then
                                ' KC2A, KC4A and KC8A panels get one row for each matching door.
                                ' Other ACU types get the rows that
                                ' CreateAssignTZToDoorsPackageRow builds for the whole panel.
                                If (panel.PanelType = PanelType.KC2A) OrElse
                                   (panel.PanelType = PanelType.KC4A) OrElse
                                   (panel.PanelType = PanelType.KC8A) Then
                                    For Each door In CType(panel, ACU).Doors.Where(Function(d) d.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID)
                                        _CommsTZRows.Add(Comms.CreateSolusDoorPackageRow(door))
                                    Next
                                Else
                                    For Each rowDoor In Comms.CreateAssignTZToDoorsPackageRow(CType(panel, ACU))
                                        _CommsTZRows.Add(rowDoor)
                                    Next
                                End If
                            End If
                            ' Readers are handled the same way on every ACU type, with rows built
                            ' for the whole panel.
                            If CType(panel, ACU).Readers.Any(Function(r) r.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID) Then
                                For Each rowRdr In Comms.CreateAssignTZToReadersPackageRows(CType(panel, ACU))
                                    _CommsTZRows.Add(rowRdr)
                                Next
                            End If
                            ' CA8WLS and CA150WLN panels skip the output, input and IOCB checks.
                            If (panel.PanelType <> PanelType.CA8WLS) AndAlso (panel.PanelType <> PanelType.CA150WLN) Then
                                If CType(panel, ACU).AuxiliaryOutputs.Any(Function(a) a.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID) Then
                                    If (panel.PanelType = PanelType.KC2A) OrElse
                                       (panel.PanelType = PanelType.KC4A) OrElse
                                       (panel.PanelType = PanelType.KC8A) Then
                                        For Each output In CType(panel, ACU).AuxiliaryOutputs.Where(Function(o) o.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID)
                                            _CommsTZRows.Add(Comms.CreateSolusOutputPackageRow(output))
                                        Next
                                    Else
                                        ' Non-KC panels get a single output row for the whole
                                        ' panel.
                                        _CommsTZRows.Add(Comms.CreateAssignTZToOutputsPackageRow(CType(panel, ACU)))
                                    End If
                                End If
                                If CType(panel, ACU).Inputs.Any(Function(i) i.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID) Then
                                    If (panel.PanelType = PanelType.KC2A) OrElse
                                       (panel.PanelType = PanelType.KC4A) OrElse
                                       (panel.PanelType = PanelType.KC8A) Then
                                        For Each inp In CType(panel, ACU).Inputs.Where(Function(i) i.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID)
                                            _CommsTZRows.Add(Comms.CreateSolusInputPackageRow(inp))
                                        Next
                                    Else
                                        For Each inp In Comms.CreateAssignTZToInputsPackageRows(CType(panel, ACU))
                                            _CommsTZRows.Add(inp)
                                        Next
                                    End If
                                End If
                                ' CA100 and CA200 panels skip the IOCB check.
                                If CType(panel, ACU).PanelType <> PanelType.CA100 And CType(panel, ACU).PanelType <> PanelType.CA200 Then
                                    If CType(panel, ACU).IOCBInputs.Any(Function(i) i.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID) OrElse
                                       CType(panel, ACU).IOCBOutputs.Any(Function(i) i.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID) Then
                                        If (panel.PanelType = PanelType.KC2A) OrElse
                                           (panel.PanelType = PanelType.KC4A) OrElse
                                           (panel.PanelType = PanelType.KC8A) Then
                                            For Each io As IOCB In CType(panel, ACU).IOCBInputs.Where(Function(i) i.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID)
                                                _CommsTZRows.Add(Comms.CreateSolusIOCBInputPackageRow(io))
                                            Next
                                            For Each io As IOCB In CType(panel, ACU).IOCBOutputs.Where(Function(i) i.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID)
                                                _CommsTZRows.Add(Comms.CreateSolusIOCBOutputPackageRow(io))
                                            Next
                                        Else
                                            For Each rowIO In Comms.CreateAssignTZToIOCBPackageRows(CType(panel, ACU))
                                                _CommsTZRows.Add(rowIO)
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf TypeOf (panel) Is ECU Then
                            ' On ECU panels only the floors of the panel's bank are checked.
                            If CType(panel, ECU).Bank.Floors.Any(Function(f) f.AssignedTimeZone.ID = timeZoneSetting.TimeZone.ID) Then
                                For Each floorRow In Comms.CreateAssignTZFloorPackageRowsOnNewECU(CType(panel, ECU))
                                    _CommsTZRows.Add(floorRow)
                                Next
                            End If
                        End If
                    Next
                End If

                ' A ValvivioSchedule needs both the site time zone table and a delete package
                ' (True).
                If timeZoneSetting.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
                    For Each rowTZ In Comms.CreateTimeZonePackageRows(_parent)
                        _CommsTZRows.Add(rowTZ)
                    Next
                    For Each rowTZ In Comms.CreateSolusTimeZonePackageRows(_parent, timeZoneSetting, True)
                        _CommsTZRows.Add(rowTZ)
                    Next
                End If

                ' The base RemoveItem skips this class's override. The setting does not go into
                ' _deletedItems, its handlers stay attached, and the schedule count drops only
                ' after the commit.
                MyBase.RemoveItem(index)
                Dim tz = timeZoneSetting.TimeZone

                timeZoneSetting.Delete()

                ' The time zone leaves the pool before the write, and RejectChanges on the pool
                ' restores it if the write fails.
                ApplicationSettings.TimeZones.Remove(tz)

                Using conn As DbConnection = GetNewConnection()

                    Try
                        ' If the connection cannot open, the removal is undone, the database is
                        ' marked unreachable and the method returns without an error.
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        ApplicationSettings.TimeZones.RejectChanges(timeZoneSetting.TimeZone)
                        timeZoneSetting.RejectChanges()

                        ' Base InsertItem puts the setting back at its old index without the
                        ' override's tracking or limit checks.
                        MyBase.InsertItem(index, timeZoneSetting)
                        ' The rows are dropped without rejecting them, because they have not yet
                        ' been passed to ServerPackage.Add.
                        DiscardCommsRows(firstNewRow, False)

                        Exit Sub
                    End Try

                    Using transaction As DbTransaction = conn.BeginTransaction
                        Try
                            ' All queued rows are written here, including those left by earlier
                            ' edits, not only the rows built by this call.
                            For Each packageRow In _CommsTZRows
                                ServerPackage.Add(packageRow)
                                ServerPackage.Save(packageRow, transaction)
                            Next

                            ' The delete and the pool changes are saved in the same transaction as
                            ' the packages.
                            timeZoneSetting.CommitDelete(transaction)

                            ApplicationSettings.TimeZones.Save(transaction)

                            transaction.Commit()
                            committed = True
                        Catch ex As DBConcurrencyException
                            transaction.Rollback()

                            ApplicationSettings.TimeZones.RejectChanges(timeZoneSetting.TimeZone)
                            timeZoneSetting.RejectChanges()

                            MyBase.InsertItem(index, timeZoneSetting)
                            ' These rows were already passed to ServerPackage.Add, so they are
                            ' rejected as well as removed from the queue.
                            DiscardCommsRows(firstNewRow, True)

                            Throw New ValvivioConcurrencyException

                        Catch ex As Exception
                            ' Any other failure is logged and rolled back, and then undone the
                            ' same way as a concurrency conflict.
                            ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            transaction.Rollback()

                            ApplicationSettings.TimeZones.RejectChanges(timeZoneSetting.TimeZone)
                            timeZoneSetting.RejectChanges()

                            MyBase.InsertItem(index, timeZoneSetting)
                            DiscardCommsRows(firstNewRow, True)

                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)

                        End Try

                    End Using

                End Using

            End If

            ' After the commit the schedule count drops, and every queued row, older ones
            ' included, is accepted and the queue cleared.
            If committed Then
                If timeZoneSetting.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then _numberOfSchedules -= timeZoneSetting.TimeZone.Schedules.Count
                For Each packageRow In _CommsTZRows
                    ServerPackage.AcceptChanges(packageRow)
                Next

                _CommsTZRows.Clear()
                _getCommsPackages = False
                'Finally, accept changes.
                timeZoneSetting.AcceptChanges()
                ApplicationSettings.TimeZones.AcceptChanges(timeZoneSetting.TimeZone)
                _parent.RefreshTimeZoneStatuses()
            End If

        End If

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Determines whether a <see cref="TimeZone">TimeZone</see> is in the 
    ''' <see cref="TimeZoneSettingsBySiteList">TimeZoneSettingsBySiteList</see>.
    ''' </summary>
    ''' <param name="timeZone">A TimeZone object</param>
    ''' <returns><b>True</b> if the <see cref="TimeZone">TimeZone</see> is in the 
    ''' <see cref="TimeZoneSettingsBySiteList">TimeZoneSettingsBySiteList</see>; 
    ''' otherwise, <b>false</b>.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overloads Function Contains(ByVal timeZone As TimeZone) As Boolean
        ' Matches by time zone with the = operator, whereas the base Contains matches the setting
        ' itself.
        Return MyBase.Items.FirstOrDefault(Function(item) item.TimeZone = timeZone) IsNot Nothing
    End Function

    ''' <summary>
    ''' Undoes all edits since the last accept. New settings are removed, deleted settings come
    ''' back, the rest are reverted, and the pool and queued package rows are rejected.
    ''' </summary>
    Public Sub RejectChanges()
        Dim tempList As New List(Of TimeZone)
        For Each tz In _addedItems.ToArray()
            tempList.Add(tz.TimeZone)
            ' Rejecting can raise TimeZoneSettingsBySiteRejected, whose handler may already remove
            ' the setting from the list and from _addedItems. That is why both are checked again
            ' before removing.
            tz.RejectChanges()
            If _addedItems.Contains(tz) Then _addedItems.Remove(tz)
            Dim index = MyBase.IndexOf(tz)
            ' The base RemoveItem skips the override, so there is no role check and the setting
            ' does not go into _deletedItems.
            If index >= 0 Then MyBase.RemoveItem(index)
        Next

        For Each tz In _deletedItems
            ' Deleted settings are appended at the end, not at their old positions, through the
            ' base InsertItem so that no limits or tracking apply.
            MyBase.InsertItem(MyBase.Items.Count, tz)
        Next

        ' Every remaining setting except the three built-in ones is reverted, and its time zone is
        ' collected for a single pool rejection.
        For Each tz In MyBase.Items.ToArray()
            If (tz.TimeZone.ID = TimeZone.NATimeZoneID) = False AndAlso (tz.TimeZone.ID = TimeZone.AllDayTimeZoneID) = False AndAlso (tz.TimeZone.ID = TimeZone.AlwaysTimeZoneID) = False Then
                tz.RejectChanges()
                tempList.Add(tz.TimeZone)
            End If
        Next

        ApplicationSettings.TimeZones.RejectChanges(tempList)

        ' Rows queued by Save or Delete are rejected in ServerPackage before the queue is emptied.
        For Each row In _CommsTZRows
            ServerPackage.RejectChanges(row)
        Next
        _CommsTZRows.Clear()

        _addedItems.Clear()
        _deletedItems.Clear()
        _getCommsPackages = False
        _wasModified = False
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method refreshes all its children with data from the database
    ''' </summary>
    ''' <param name="keepChanges">A <see cref="System.Boolean">Boolean</see> value 
    ''' indicating whether you want to refresh the children with changes that were
    ''' made not saved.</param>
    ''' -----------------------------------------------------------------------------
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)

        ' Without a connection nothing is reloaded and the flags keep their values.
        If DatabaseState.CanConnect Then
            ' Kept because the inserts and the data events below can set _wasModified.
            Dim keepFlag As Boolean = _wasModified

            ' The schema is loaded only when the shared SiteTimeZones table has no columns yet.
            If DAL.Common.ds.Tables("SiteTimeZones").Columns.Count = 0 Then
                FillSchema(DAL.Common.ds.Tables("SiteTimeZones"))
            End If
            Dim notApplicableItem As TimeZone = TimeZone.NotApplicable
            Dim allDayitem As TimeZone = TimeZone.AllDay
            Dim alwaysItem As TimeZone = TimeZone.Always

            ' Each built-in entry is inserted again at its fixed position only when it is missing
            ' from the list.
            If notApplicableItem IsNot Nothing Then
                If Not Contains(notApplicableItem) Then
                    Me.Insert(0, New TimeZoneSettingsBySite(notApplicableItem, _parent, 0))
                End If
            End If

            If allDayitem IsNot Nothing Then
                If Not Contains(allDayitem) Then
                    Me.Insert(1, New TimeZoneSettingsBySite(allDayitem, _parent, MaxTimeZones))
                End If
            End If

            If alwaysItem IsNot Nothing Then
                If Not Contains(alwaysItem) Then
                    Me.Insert(2, New TimeZoneSettingsBySite(alwaysItem, _parent, 256))
                End If
            End If
            ' Populating the table can raise row events, which the table handler turns into list
            ' changes for this site.
            JoinSiteTimeZones.Populate(_parent.ID, keepChanges)

            ' Reloading the count here replaces any changes the row events made to it during
            ' Populate.
            _numberOfSchedules = JoinSiteTimeZones.GetNumberOfSchedules(_parent.ID)

            ' Only settings that are not built-in refresh their children, passing keepChanges on.
            For Each tzSettings As TimeZoneSettingsBySite In Me.Items
                If tzSettings.TimeZone.ID <> TimeZone.NATimeZoneID AndAlso tzSettings.TimeZone.ID <> TimeZone.AllDayTimeZoneID AndAlso tzSettings.TimeZone.ID <> TimeZone.AlwaysTimeZoneID Then
                    tzSettings.RefreshChildren(keepChanges)
                End If
            Next

            ' With keepChanges, the flag returns to its value before the refresh; otherwise the
            ' list counts as unchanged.
            If keepChanges Then
                _wasModified = keepFlag
            Else
                'Everything is brand new.
                _getCommsPackages = False
                _wasModified = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the site's rows into the shared table without updating the schedule count or the
    ''' flags, though the resulting row events still reach this list.
    ''' </summary>
    Public Sub GetTimeZonesForReport()

        If DatabaseState.CanConnect Then
            If DAL.Common.ds.Tables("SiteTimeZones").Columns.Count = 0 Then
                FillSchema(DAL.Common.ds.Tables("SiteTimeZones"))
            End If
            JoinSiteTimeZones.Populate(_parent.ID, False)
        End If
    End Sub

#End Region

#Region "Protected Instance Methods"

    ''' <summary>
    ''' Guards positions 0 and 1, enforces the item and schedule limits for ValvivioSchedule, and
    ''' tracks every setting that is not built-in.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TimeZoneSettingsBySite)

        '************************************************************************
        'Safety checks to ensure that only the No Access, 24 Hours and Always
        'schedule settings are placed at index 0 or 1
        '************************************************************************

        If index <= 1 And (item.TimeZone.ID <> TimeZone.NATimeZoneID AndAlso item.TimeZone.ID <> TimeZone.AllDayTimeZoneID AndAlso item.TimeZone.ID <> TimeZone.AlwaysTimeZoneID) Then
            Throw New ArgumentException("You cannot insert a schedule into the index position of 0 or 1 that is not 24 Hours or No Access")
        End If

        ' The duplicate checks for the built-in entries run only for positions 0 and 1.
        If index <= 1 And item.TimeZone.ID = TimeZone.NATimeZoneID And Me.Items.FirstOrDefault(Function(x) x.TimeZone.ID = TimeZone.NATimeZoneID) IsNot Nothing Then
            Throw New ArgumentException("The list already contains No Access schedule")
        End If

        If index <= 1 And item.TimeZone.ID = TimeZone.AllDayTimeZoneID And Me.Items.FirstOrDefault(Function(x) x.TimeZone.ID = TimeZone.AllDayTimeZoneID) IsNot Nothing Then
            Throw New ArgumentException("The list already contains 24 Hours schedule")
        End If

        If index <= 1 And item.TimeZone.ID = TimeZone.AlwaysTimeZoneID And Me.Items.FirstOrDefault(Function(x) x.TimeZone.ID = TimeZone.AlwaysTimeZoneID) IsNot Nothing Then
            Throw New ArgumentException("The list already contains 24 Hours schedule")
        End If

        ' This check runs after the checks above have already read item.TimeZone.
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide schedule settings by site")

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Check for existence of the site tz setting
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If MyBase.Contains(item) Then Throw New ArgumentException("This schedule setting by site already exists")

        ' For example, with 500 schedules counted, an item bringing 12 gives 512, which is over
        ' 510 and throws.
        If item.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
            If Me.Items.Where(Function(x) x.TimeZone.Type = item.TimeZone.Type).Count = MaxTimeZones Then Throw New ArgumentOutOfRangeException(Nothing, $"{Utils.GetResource("ReachedMaxTimeZones")} ({MaxTimeZones})")
            If _numberOfSchedules + item.TimeZone.Schedules.Count > MaxSchedules Then Throw New ArgumentOutOfRangeException(Nothing, $"{Utils.GetResource("ReachedMaxSchedules")} ({MaxSchedules})")
        End If


        ' Built-in entries are not tracked, counted or given handlers.
        If (item.TimeZone.ID <> TimeZone.NATimeZoneID) AndAlso (item.TimeZone.ID <> TimeZone.AllDayTimeZoneID) AndAlso (item.TimeZone.ID <> TimeZone.AlwaysTimeZoneID) Then
            ' A setting that was removed and is now inserted again leaves _deletedItems instead of
            ' joining _addedItems.
            If _deletedItems.Contains(item) Then
                _deletedItems.Remove(item)
            Else
                _addedItems.Add(item)
            End If
            If item.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
                _numberOfSchedules += item.TimeZone.Schedules.Count
            End If
            AddHandler item.TimeZone.SchedulesChanged, New EventHandler(Of TScheduleCountChangeEventArgs)(AddressOf ScheduleCountChanged)
            AddHandler item.PropertyChanged, AddressOf TimeZonePropertyChanged
            AddHandler item.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected
        End If

        ' Set for every insert, built-in entries included.
        _wasModified = True
        MyBase.InsertItem(index, item)

    End Sub

    ''' <summary>
    ''' Runs for Remove and RemoveAt on the list. Positions 0 to 2 are ignored without an error, and
    ''' a referenced time zone cannot be removed.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)

        '****************************************************************
        'The built-in schedule settings at index 0, 1 and 2 are never 
        'removed. A schedule that is still assigned cannot be removed.
        '****************************************************************

        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-TimeZones") Then
            Throw New SecurityException
        Else
            If index <> 0 And index <> 1 And index <> 2 Then
                Dim tImpl As TimeZoneSettingsBySite = MyBase.Items.Item(index)

                If tImpl.TimeZone.IsReferenced Then Throw New InvalidOperationException(Utils.GetResource("AssignedTimeZoneCannotBeDeleted"))
                If _addedItems.Contains(tImpl) Then
                    _addedItems.Remove(tImpl)
                Else
                    _deletedItems.Add(tImpl)
                End If

                If tImpl.TimeZone.ID <> TimeZone.NATimeZoneID AndAlso tImpl.TimeZone.ID <> TimeZone.AllDayTimeZoneID AndAlso tImpl.TimeZone.ID <> TimeZone.AlwaysTimeZoneID Then
                    ' Removing the time zone from the pool can run TimeZonePoolChanged, which may
                    ' already take the setting out of this list and lower the count. The checks
                    ' below confirm the setting is still at index before acting again.
                    ApplicationSettings.TimeZones.Remove(tImpl.TimeZone)
                    If index < MyBase.Items.Count AndAlso MyBase.Items(index) Is tImpl AndAlso tImpl.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
                        _numberOfSchedules -= tImpl.TimeZone.Schedules.Count
                    End If
                End If

                _wasModified = True
                RemoveHandler tImpl.TimeZone.SchedulesChanged, AddressOf ScheduleCountChanged
                RemoveHandler tImpl.PropertyChanged, AddressOf TimeZonePropertyChanged
                ' The handlers are detached before RejectChanges below, so any rejection event it
                ' raises does not reach this list.
                RemoveHandler tImpl.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected
                If index < MyBase.Items.Count AndAlso MyBase.Items(index) Is tImpl Then MyBase.RemoveItem(index)
                tImpl.RejectChanges()
            End If
        End If

    End Sub

#End Region

#Region "Private Methods"

    Private Sub ScheduleCountChanged(ByVal sender As Object, ByVal e As TScheduleCountChangeEventArgs)
        Dim timezone As TimeZone = TryCast(sender, TimeZone)
        If timezone IsNot Nothing Then
            If timezone.Type = ScheduleTypes.ValvivioSchedule Then
                ' Only ValvivioSchedule time zones count toward the limit. For example, 20
                ' counted, with a change from 5 to 8 schedules, gives 23. The clamp keeps the
                ' count from going negative.
                _numberOfSchedules -= e.OldCount
                _numberOfSchedules += e.NewCount
            End If
        End If
        If _numberOfSchedules < 0 Then
            _numberOfSchedules = 0
        End If
        ' Set for every schedule count change, including changes on time zones that do not count
        ' toward the limit.
        _wasModified = True
    End Sub

    Private Sub TimeZonePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' LastRefreshed changes are ignored, so a refresh does not mark the list modified.
        If e.PropertyName <> "LastRefreshed" Then
            _wasModified = True
            If (e.PropertyName = "TimeZone") Or (e.PropertyName = "FirstPersonIn") Then
                _getCommsPackages = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles a setting that rejected its own changes. It leaves the list through the base
    ''' RemoveItem, without role or reference checks or a count change, and leaves whichever
    ''' tracking list holds it, _deletedItems first.
    ''' </summary>
    Private Sub TimeZoneSettingsBySiteRejected(ByVal tzSettings As TimeZoneSettingsBySite)
        Dim index As Integer
        index = Me.Items.IndexOf(tzSettings)
        If index >= 0 Then
            MyBase.RemoveItem(index)

            index = _deletedItems.IndexOf(tzSettings)
            If index >= 0 Then
                _deletedItems.RemoveAt(index)
            Else
                index = _addedItems.IndexOf(tzSettings)
                If index >= 0 Then
                    _addedItems.RemoveAt(index)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' For example, with 4 rows queued before a Delete that added 3, firstIndex 4 removes positions
    ''' 4 to 6 and leaves 4. Rows are rejected in ServerPackage only when rejectRows is True.
    ''' </summary>
    Private Sub DiscardCommsRows(ByVal firstIndex As Integer, ByVal rejectRows As Boolean)
        If rejectRows Then
            For i As Integer = firstIndex To _CommsTZRows.Count - 1
                ServerPackage.RejectChanges(_CommsTZRows(i))
            Next
        End If
        _CommsTZRows.RemoveRange(firstIndex, _CommsTZRows.Count - firstIndex)
    End Sub

    ''' <summary>
    ''' Makes the current state the baseline once a save succeeds: deleted settings are accepted,
    ''' changed or new settings are accepted, the touched time zones are accepted in the pool in one
    ''' call, and every tracking list and flag is cleared.
    ''' </summary>
    Friend Sub AcceptChanges()

        Dim tempList As New List(Of TimeZone)

        For Each tz In _deletedItems
            tz.AcceptChanges()
            tempList.Add(tz.TimeZone)
        Next
        For Each tz In MyBase.Items
            If (tz.TimeZone.ID <> TimeZone.NATimeZoneID) AndAlso (tz.TimeZone.ID <> TimeZone.AllDayTimeZoneID) AndAlso (tz.TimeZone.ID <> TimeZone.AlwaysTimeZoneID) Then
                ' Settings that are neither modified nor new are left as they are, and built-in
                ' entries are skipped.
                If tz.WasModified OrElse tz.IsNew Then tz.AcceptChanges()
                If tz.TimeZone.WasModified OrElse tz.TimeZone.IsNew Then
                    tempList.Add(tz.TimeZone)
                End If
            End If
        Next
        ApplicationSettings.TimeZones.AcceptChanges(tempList)

        For Each row In _CommsTZRows
            ServerPackage.AcceptChanges(row)
        Next
        _CommsTZRows.Clear()
        _deletedItems.Clear()
        _addedItems.Clear()
        _getCommsPackages = False
        _wasModified = False

    End Sub

    ''' <summary>
    ''' Handles an added or committed row for this site. A setting already in the list is only taken
    ''' out of _addedItems, because the row now exists. Otherwise a new setting is built from the
    ''' row and added.
    ''' </summary>
    Private Sub SiteTimeZoneAdded(ByVal row As DataRow)

        Dim siteID As Guid = row("Site_ID")
        If _parent.ID = siteID Then
            Dim tzID As Guid = row("TimeZone_ID")
            ' Settings are matched to the row through their Equals.
            Dim tzSettings As TimeZoneSettingsBySite = Me.Items.FirstOrDefault(Function(i) i.Equals(row))
            If tzSettings Is Nothing Then
                tzSettings = _deletedItems.FirstOrDefault(Function(i) i.Equals(row))
                ' A deleted setting matching the row is dropped from _deletedItems, because the
                ' row now exists again.
                If tzSettings IsNot Nothing Then _deletedItems.Remove(tzSettings)

                Dim settings As New TimeZoneSettingsBySite(row, _parent)
                If settings.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
                    _numberOfSchedules += settings.TimeZone.Schedules.Count
                End If

                AddHandler settings.TimeZone.SchedulesChanged, New EventHandler(Of TScheduleCountChangeEventArgs)(AddressOf ScheduleCountChanged)
                AddHandler settings.PropertyChanged, AddressOf TimeZonePropertyChanged
                AddHandler settings.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected

                MyBase.Add(settings)
            Else
                If _addedItems.Contains(tzSettings) Then _addedItems.Remove(tzSettings)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The list is locked while a row for this site is removed. The matching setting's handlers are
    ''' detached, its schedules are subtracted, it leaves the list, and finally the row leaves its
    ''' table.
    ''' </summary>
    Private Sub SiteTimeZoneRemoved(ByVal row As DataRow)

        SyncLock MyBase.Items
            If Not row.RowState = DataRowState.Detached Then
                ' A deleted row has no current version, so Site_ID is read from its original
                ' version.
                If CType(row("Site_ID", If(row.RowState <> DataRowState.Deleted, DataRowVersion.Current, DataRowVersion.Original)), System.Guid) = _parent.ID Then
                    Dim tzSetting As TimeZoneSettingsBySite = Me.Items.FirstOrDefault(Function(i) i.Equals(row))
                    If tzSetting IsNot Nothing Then
                        If _addedItems.Contains(tzSetting) Then _addedItems.Remove(tzSetting)

                        RemoveHandler tzSetting.TimeZone.SchedulesChanged, New EventHandler(Of TScheduleCountChangeEventArgs)(AddressOf ScheduleCountChanged)
                        RemoveHandler tzSetting.PropertyChanged, AddressOf TimeZonePropertyChanged
                        RemoveHandler tzSetting.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected

                        If tzSetting.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
                            _numberOfSchedules -= tzSetting.TimeZone.Schedules.Count
                        End If

                        Dim index As Integer = MyBase.IndexOf(tzSetting)

                        If index >= 0 Then
                            MyBase.RemoveItem(index)
                        End If
                    Else
                        ' When no listed setting matches, a pending deletion for the row is
                        ' dropped, because the row is gone.
                        tzSetting = _deletedItems.FirstOrDefault(Function(i) i.Equals(row))
                        If tzSetting IsNot Nothing Then _deletedItems.Remove(tzSetting)
                    End If
                    ' The row is removed from its table whether or not a setting matched it.
                    row.Table.Rows.Remove(row)
                End If
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Only Remove actions are handled. Each removed time zone takes its setting out of the list or
    ''' out of _deletedItems, and then the site's row for it leaves the shared table.
    ''' </summary>
    Private Sub TimeZonePoolChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

        If e.Action = NotifyCollectionChangedAction.Remove Then
            For Each removedTZ In e.OldItems
                ' The item comes as Object, so its id is read late-bound.
                Dim tzID As Guid = removedTZ.id
                Dim tzSetting As TimeZoneSettingsBySite = Me.Items.FirstOrDefault(Function(x) If(x.TimeZone Is Nothing, False, x.TimeZone.ID = tzID))
                If tzSetting IsNot Nothing Then
                    If _addedItems.Contains(tzSetting) Then _addedItems.Remove(tzSetting)
                    RemoveHandler tzSetting.TimeZone.SchedulesChanged, New EventHandler(Of TScheduleCountChangeEventArgs)(AddressOf ScheduleCountChanged)
                    RemoveHandler tzSetting.PropertyChanged, AddressOf TimeZonePropertyChanged
                    RemoveHandler tzSetting.TimeZoneSettingsBySiteRejected, AddressOf TimeZoneSettingsBySiteRejected

                    If tzSetting.TimeZone.Type = ScheduleTypes.ValvivioSchedule Then
                        _numberOfSchedules -= tzSetting.TimeZone.Schedules.Count
                    End If
                    ' The base RemoveItem skips the override's role and reference checks, so a
                    ' pool removal always takes the setting out of this list.
                    MyBase.RemoveItem(MyBase.IndexOf(tzSetting))
                Else
                    tzSetting = _deletedItems.FirstOrDefault(Function(i) i.Equals(tzID))
                    If tzSetting IsNot Nothing Then _deletedItems.Remove(tzSetting)
                End If

                ' The join row for this site and time zone is removed even when no setting
                ' matched.
                Dim row As DataRow = DAL.JoinSiteTimeZones.Find(_parent.ID, tzID)
                If row IsNot Nothing Then
                    row.Table.Rows.Remove(row)
                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Handles only rows for this site that are neither detached nor deleted. Add and Commit go to
    ''' SiteTimeZoneAdded, except rows for the three built-in time zones, and Delete goes to
    ''' SiteTimeZoneRemoved.
    ''' </summary>
    Private Sub TimeZoneSettingsBySiteChanged(ByVal e As DataRowChangeEventArgs)

        If e.Row.RowState <> DataRowState.Detached AndAlso e.Row.RowState <> DataRowState.Deleted AndAlso e.Row.Field(Of Guid)("Site_ID") = _parent.ID Then
            Select Case e.Action
                Case DataRowAction.Add, DataRowAction.Commit
                    If e.Row.Field(Of Guid)("TimeZone_ID") <> TimeZone.AllDay.ID AndAlso e.Row.Field(Of Guid)("TimeZone_ID") <> TimeZone.NotApplicable.ID AndAlso e.Row.Field(Of Guid)("TimeZone_ID") <> TimeZone.Always.ID Then SiteTimeZoneAdded(e.Row)
                Case DataRowAction.Delete
                    SiteTimeZoneRemoved(e.Row)
            End Select
        End If

    End Sub

#End Region

End Class
