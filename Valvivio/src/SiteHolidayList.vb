' Keeps the in-memory set of holidays attached to one site, records which ones were added or
' removed since the last save, and writes every pending change in one database transaction. Items
' are loaded from JoinSiteHolidays at construction. Create, Add and Remove check caps, roles and
' duplicates, and fill two pending lists that Save, AcceptChanges and RejectChanges consume and
' then clear. A timer and data-layer events keep the list in step with other writers by calling
' Refresh and by inserting or removing entries. The date and pattern checks compare a candidate
' against same-month items so that clashing holidays are rejected before they are added.
Imports System.Threading
Imports System.Security
Imports System.Timers
Imports Valvivio.Enums
Imports Valvivio.DAL

''' <summary>
''' The Overloads Add and Remove below shadow the base collection's members, so any call to
''' MyBase.Add or MyBase.Remove skips the cap checks, the role check and the pending-change
''' tracking.
''' </summary>
Public Class SiteHolidayList
    Inherits HelperClasses.MTObservableCollection(Of SiteHoliday)

    ''' <summary>
    ''' Cap on non-block items. Once it is reached, the parameterless Create turns new items into
    ''' blocks while fewer than MaxBlockHolidays exist.
    ''' </summary>
    Public Const MaxHolidays As Integer = 64
    Public Const MaxBlockHolidays As Integer = 32
    ''' <summary>
    ''' Loops run from Now.Year to Now.Year + LookAheadYears inclusive, so they cover 11 calendar
    ''' years.
    ''' </summary>
    Public Const LookAheadYears As Integer = 10

    ''' <summary>
    ''' Holds items added since the last accept that were not already pending deletion. Removing
    ''' such an item drops it from here instead of queuing a delete.
    ''' </summary>
    Private _addedSiteHolidays As New List(Of SiteHoliday)
    ''' <summary>
    ''' Holds removed items that existed before this session. Save deletes and persists them. Add,
    ''' or Create(master) through an equal instance, takes an item back out and cancels its delete.
    ''' </summary>
    Private _deletedSiteHolidays As New List(Of SiteHoliday)
    Private _parent As Site
    Private _refreshTimer As System.Timers.Timer
    ''' <summary>
    ''' Holds package rows built during Save. They stay here until AcceptChanges or RejectChanges,
    ''' so they are accepted or rolled back together with the holidays.
    ''' </summary>
    Private _CommsHolidayRows As New List(Of DataRow)

    ''' <summary>
    ''' These two caps are enforced only by Validate, through OverEPlexHolidayCap and
    ''' OverBESTHolidayCap, and not when items are added.
    ''' </summary>
    Public Const MaxEPlexHolidays As Integer = 32
    Public Const MaxBESTHolidays As Integer = 8

    Private ReadOnly Property RefreshTimer() As System.Timers.Timer
        Get
            ' The timer is built on first access with ApplicationSettings.RefreshTime as its
            ' interval. The field is set before the getter returns, so the Elapsed handler is
            ' attached only once. Elapsed runs on a thread-pool thread.
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' True if any item is new or edited, or if an add or delete is pending. Adding and then
    ''' removing the same item leaves both lists empty, so that case does not count as a change.
    ''' </summary>
    Public ReadOnly Property WasModified() As Boolean
        Get
            Dim returnVal As Boolean = False

            For Each Item In Me.Items
                If Item.WasModified OrElse Item.IsNew Then
                    returnVal = True
                    Exit For
                End If
            Next

            If Not returnVal Then
                returnVal = _addedSiteHolidays.Count > 0 Or
                            _deletedSiteHolidays.Count > 0
            End If

            Return returnVal
        End Get
    End Property

#Region " Constructors "

    ''' <summary>
    ''' Loaded items bypass the local Add, so they are not recorded as pending additions, and their
    ''' reject and delete handlers are wired in the loop below. The refresh timer starts as soon as
    ''' the list exists.
    ''' </summary>
    Protected Friend Sub New(parentSite As Site)
        MyBase.New(JoinSiteHolidays.GetSiteHolidays(parentSite))
        Me._parent = parentSite

        AddHandler DAL.JoinSiteHolidays.HolidayDeleted, AddressOf SiteHolidayRemoved
        AddHandler DAL.JoinSiteHolidays.HolidayAdded, AddressOf SiteHolidayAdded
        Me.RefreshTimer.Start()

        For Each item In MyBase.Items
            AddHandler item.SiteHolidayRejected, AddressOf SiteHolidayRejected
            AddHandler item.SiteHolidayDeleted, AddressOf SiteHolidayRejected
        Next
    End Sub

    ''' <summary>
    ''' Builds a new holiday named with a resource prefix and Items.Count + 1, so five existing
    ''' items give "# 6". The caller must hold the Add-Holidays role.
    ''' </summary>
    Public Function Create() As SiteHoliday
        ' The thread principal must be a ValvivioPrincipal. Otherwise TryCast yields Nothing
        ' and the role check below cannot run.
        Dim currentUser As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If Not currentUser.IsInRole("Add-Holidays") Then
            Throw New SecurityException()
        End If

        Dim newItem = New SiteHoliday(Me._parent, New Holiday(False, $"{Utils.GetResource("SiteHoliday")} # {Items.Count + 1}"))


        ' With 64 singles present, the new item becomes a block while fewer than 32 blocks exist.
        ' Otherwise this throws. Me.Add then checks the caps again and records the item as
        ' pending.
        If Items.Where(Function(sh) Not sh.Holiday.IsBlock).Count >= MaxHolidays Then
            If Items.Where(Function(sh) sh.Holiday.IsBlock).Count < MaxBlockHolidays Then
                newItem.Holiday.IsBlock = True
            Else
                Throw New ArgumentOutOfRangeException(Utils.GetResource("ReachedMaxSiteHolidays"))
            End If
        End If

        AddHandler newItem.SiteHolidayRejected, AddressOf SiteHolidayRejected
        AddHandler newItem.SiteHolidayDeleted, AddressOf SiteHolidayRejected
        Me.Add(newItem)
        Return newItem
    End Function

    ''' <summary>
    ''' Adds a site link to a master holiday after checking the caps by kind and checking for
    ''' clashes in memory and in the database. When the database is unreachable it returns Nothing
    ''' without running any check.
    ''' </summary>
    Public Function Create(master As MasterHoliday) As SiteHoliday
        Dim currentUser As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If Not currentUser.IsInRole("Add-Holidays") Then
            Throw New SecurityException()
        End If

        Dim returnVal As SiteHoliday

        If DbExtensions.DatabaseState.CanConnect Then
            If master.IsBlock AndAlso Items.Where(Function(sh) sh.Holiday.IsBlock).Count >= MaxBlockHolidays Then
                Throw New ArgumentOutOfRangeException(Utils.GetResource("ReachedMaxBlockSiteHolidays"))
            End If

            If Not master.IsBlock AndAlso Items.Where(Function(sh) Not sh.Holiday.IsBlock).Count >= MaxHolidays Then
                Throw New ArgumentOutOfRangeException(Utils.GetResource("ReachedMaxSingleSiteHolidays"))
            End If

            ' Date-based masters must have HolidayDate set, and blocks must also have
            ' HolidayEndDate set. Pattern masters must have week, day and month set. Otherwise
            ' Nullable.Value throws.
            If master.RecurrenceMode <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                If master.IsBlock Then
                    If Not Me.CanBlockBeAddedToList(Guid.Empty, master.HolidayDate.Value, master.HolidayEndDate.Value, master.RecurrenceMode) Then
                        Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                    End If
                Else
                    If Me.DateExistsInList(Guid.Empty, master.HolidayDate.Value, master.RecurrenceMode) Then
                        Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                    End If

                    Dim foundDuplicate As Guid
                    ' The in-memory check only sees loaded items, so the database is also asked
                    ' whether the site already has this date, with master.ID passed as the holiday
                    ' to exclude.
                    If JoinSiteHolidays.SiteContainsDate(Me._parent.ID, master.ID, master.HolidayDate.Value, foundDuplicate, master.RecurrenceMode) Then
                        Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                    End If
                End If
            Else
                If Me.PatternExistsInList(Guid.Empty, master.RecurrenceWeek.Value, CInt(master.RecurrenceDay.Value), master.RecurrenceMonth.Value) Then
                    Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                End If

                Dim foundDuplicate As Guid
                If JoinSiteHolidays.SiteContainsPattern(Me._parent.ID, master.ID, master.RecurrenceWeek.Value, CInt(master.RecurrenceDay.Value), master.RecurrenceMonth.Value, foundDuplicate) Then
                    Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                End If
            End If

            Dim newItem = New SiteHoliday(Me._parent, DirectCast(master, Holiday))
            ' IndexOf uses equality. If an equal site holiday was removed earlier in this session,
            ' that instance is reused, and Add then cancels its pending delete instead of queuing
            ' an insert.
            Dim index = Me._deletedSiteHolidays.IndexOf(newItem)

            If (index >= 0) Then
                newItem = Me._deletedSiteHolidays(index)
            End If

            ' Add can still throw, for example when an equal item is already present. In that case
            ' no handlers are attached here.
            Me.Add(newItem)
            AddHandler newItem.SiteHolidayRejected, AddressOf SiteHolidayRejected
            AddHandler newItem.SiteHolidayDeleted, AddressOf SiteHolidayRejected
            returnVal = newItem

        Else
            returnVal = Nothing
        End If

        Return returnVal
    End Function

    ''' <summary>
    ''' Has no role check. Caps use &gt;= before insertion, so the list can reach exactly
    ''' MaxHolidays singles and MaxBlockHolidays blocks.
    ''' </summary>
    Public Overloads Sub Add(item As SiteHoliday)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a holiday")
        ElseIf item.Holiday.IsBlock AndAlso Items.Where(Function(sh) sh.Holiday.IsBlock).Count >= MaxBlockHolidays Then
            Throw New ArgumentOutOfRangeException(Utils.GetResource("ReachedMaxBlockSiteHolidays"))
        ElseIf Not item.Holiday.IsBlock AndAlso Items.Where(Function(sh) Not sh.Holiday.IsBlock).Count >= MaxHolidays Then
            Throw New ArgumentOutOfRangeException(Utils.GetResource("ReachedMaxSingleSiteHolidays"))
        End If

        ' Contains uses equality, so an equal but separate instance is rejected as a duplicate.
        If Me.Contains(item) Then
            Throw New ArgumentException("This holiday already exists")
        End If

        ' Re-adding an item that is pending deletion just cancels the delete, so Save neither
        ' deletes nor re-inserts it.
        Dim index As Integer = _deletedSiteHolidays.IndexOf(item)
        If index >= 0 Then
            _deletedSiteHolidays.RemoveAt(index)
        Else
            Me._addedSiteHolidays.Add(item)
        End If


        AddHandler item.SiteHolidayRejected, AddressOf SiteHolidayRejected
        AddHandler item.SiteHolidayDeleted, AddressOf SiteHolidayRejected
        MyBase.Add(item)
    End Sub

    ''' <summary>
    ''' Requires the Delete-Holidays role. An item that is not in the list is ignored without error.
    ''' </summary>
    Public Overloads Sub Remove(item As SiteHoliday)
        Dim currentUser As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If Not currentUser.IsInRole("Delete-Holidays") Then
            Throw New SecurityException()
        ElseIf item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a holiday")
        End If

        If Me.Contains(item) Then
            ' An item added in this session is forgotten without any database work. A loaded item
            ' is queued so that Save deletes it.
            Dim index As Integer = _addedSiteHolidays.IndexOf(item)

            If index >= 0 Then
                _addedSiteHolidays.RemoveAt(index)
            Else
                _deletedSiteHolidays.Add(item)
            End If

            MyBase.Remove(item)
            ' Detaching means later reject or delete events from the removed item no longer reach
            ' SiteHolidayRejected.
            RemoveHandler item.SiteHolidayRejected, AddressOf SiteHolidayRejected
            RemoveHandler item.SiteHolidayDeleted, AddressOf SiteHolidayRejected
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Requires the Edit-Holidays role and a passing Validate. Inside one transaction it saves
    ''' removed items, builds and saves package rows if anything changed, marks devices dirty, saves
    ''' current items and commits. AcceptChanges and a reload run only when the commit succeeds.
    ''' </summary>
    Public Sub Save()
        Dim currentUser As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If Not currentUser.IsInRole("Edit-Holidays") Then
            Throw New SecurityException()
        End If

        Dim errors As New List(Of ValvivioValidationError)
        If Not Me.Validate(errors) Then
            Throw New ValvivioValidationException(errors)
        End If

        ApplicationSettings.MasterHolidays.Refresh(False)
        Dim success As Boolean = False

        ' Delete is called on removed items before the connectivity check, so it runs even when
        ' nothing is written.
        For Each removedItem In _deletedSiteHolidays
            removedItem.Delete()
        Next

        If DbExtensions.DatabaseState.CanConnect Then
            Try
                Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection
                    conn.Open()

                    Using trans As System.Data.Common.DbTransaction = conn.BeginTransaction
                        Try
                            For Each removedItem In _deletedSiteHolidays
                                removedItem.Save(trans)
                            Next
                            ' WasModified is read before the items are saved, so it still reflects
                            ' pending edits and additions.
                            If Me.WasModified Then
                                _CommsHolidayRows = Comms.CreateHolidayPackageRows(Me._parent)
                                ' Check for a change or addition of today's date or our few Auto Update Holidays.
                                Dim ItemAdded As SiteHoliday = Me.Items.FirstOrDefault(Function(x)
                                                                                           If x.Holiday.IsBlock AndAlso x.Holiday.RecurrenceMode = HolidayRecurrenceMode.Annually AndAlso
                                            Date.Compare(Now.Date, x.Holiday.HolidayDate.Value.Date) >= 0 AndAlso
                                            Date.Compare(Now.Date, x.Holiday.HolidayEndDate.Value.Date) <= 0 Then
                                                                                               Return True
                                                                                           ElseIf x.Holiday.RecurrenceMode = HolidayRecurrenceMode.Once AndAlso
                                            x.Holiday.HolidayDate.Value.Month = Now.Month AndAlso
                                            Now.Day >= x.Holiday.HolidayDate.Value.Day AndAlso
                                            DateTime.Now.Day <= x.Holiday.HolidayEndDate.Value.Day Then
                                                                                               Return True
                                                                                           End If

                                                                                           ' Past this point no date range matched. An item
                                                                                           ' whose CalculatedDate differs from today is
                                                                                           ' rejected unless it is annual and its calculated
                                                                                           ' month and day equal today's.
                                                                                           If Date.Compare(x.Holiday.CalculatedDate, Now.Date) <> 0 Then
                                                                                               If x.Holiday.RecurrenceMode <> HolidayRecurrenceMode.Annually OrElse (x.Holiday.CalculatedDate.Month <> Now.Month OrElse
                                                                x.Holiday.CalculatedDate.Day <> Now.Day) Then
                                                                                                   Return False
                                                                                               End If
                                                                                           End If

                                                                                           Return True
                                                                                       End Function)

                                ' When a change touches today, the site's time-zone package rows
                                ' are added to the holiday rows so that both are sent.
                                If ItemAdded IsNot Nothing Then
                                    Dim holidayRows = Comms.CreateTimeZonePackageAllRows(Me._parent)
                                    For Each row As DataRow In holidayRows
                                        _CommsHolidayRows.Add(row)
                                    Next
                                End If
                            End If

                            ' Each row is registered with ServerPackage and saved in the same
                            ' transaction. The rows stay in _CommsHolidayRows until AcceptChanges
                            ' or RejectChanges.
                            For Each row In _CommsHolidayRows
                                ServerPackage.Add(row)
                                ServerPackage.Save(row, trans)
                            Next

                            ' Doors are marked dirty if any removed item had the flag set or
                            ' changed it, or if any modified item has the flag set or changed it.
                            If _deletedSiteHolidays.FirstOrDefault(Function(x) x.IncludeInEPlexChanged OrElse x.IncludeInEPlex) IsNot Nothing OrElse
                Me.Items.FirstOrDefault(Function(x) x.WasModified AndAlso (x.IncludeInEPlexChanged OrElse x.IncludeInEPlex)) IsNot Nothing Then

                                DAL.DeviceStatus.MarkEPlexDoorsDirty(Me._parent, trans)
                            End If

                            For Each item In MyBase.Items
                                item.Save(trans)
                            Next

                            trans.Commit()
                            success = True

                        Catch ex As DBConcurrencyException
                            trans.Rollback()
                            Throw New ValvivioConcurrencyException()
                        Catch ex As SqlClient.SqlException
                            trans.Rollback()

                            ' Any of these three error numbers becomes a concurrency exception.
                            ' Every other SQL error is logged and wrapped in the generic saving
                            ' error.
                            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                ' Cannot insert duplicate key in object -> Violated Primary Key constraint -OR- 
                                ' Cannot insert duplicate key row in object 

                                Throw New ValvivioConcurrencyException
                            Else
                                ErrorManagement.LogError(ex.ToString)
                                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                            End If
                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            trans.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
            End Try

            If success Then
                ' Pending lists are cleared before the reload. Refresh(False) then replaces local
                ' state with what was committed.
                Me.AcceptChanges()
                Me.Refresh(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calls Delete on each current item but leaves both pending lists unchanged.
    ''' </summary>
    Friend Sub Delete()
        For Each item In MyBase.Items
            item.Delete()
        Next
    End Sub

    ''' <summary>
    ''' Clears all pending state after a commit. Items are enumerated from a copy, so the collection
    ''' can change during the loop, for example through SiteHolidayRejected.
    ''' </summary>
    Protected Friend Sub AcceptChanges()
        For Each item In Me._deletedSiteHolidays
            item.AcceptChanges()
        Next

        For Each Item In MyBase.Items.ToList
            Item.AcceptChanges()
        Next

        For Each row In _CommsHolidayRows
            ServerPackage.AcceptChanges(row)
        Next

        Me._CommsHolidayRows.Clear()
        Me._deletedSiteHolidays.Clear()
        Me._addedSiteHolidays.Clear()
    End Sub

    ''' <summary>
    ''' Undoes the session: drops added items, puts removed items back with MyBase.Add (which skips
    ''' cap checks and tracking), rejects edits on every item and rejects the package rows.
    ''' </summary>
    Public Sub RejectChanges()
        For Each item In Me._addedSiteHolidays
            item.RejectChanges()
            MyBase.Remove(item)
        Next

        For Each item In Me._deletedSiteHolidays
            MyBase.Add(item)
        Next

        For Each item In MyBase.Items
            item.RejectChanges()
        Next

        For Each row In _CommsHolidayRows
            ServerPackage.RejectChanges(row)
        Next

        Me._CommsHolidayRows.Clear()
        Me._addedSiteHolidays.Clear()
        Me._deletedSiteHolidays.Clear()
    End Sub

#Region " Refresh and Heartbeat "

    Private _isRefreshing As Boolean

    ''' <summary>
    ''' Does nothing while the database is unreachable. With keepChanges set, the IDs of edited
    ''' items are passed to Populate so that their local edits survive the reload. AutoRefresh
    ''' passes True and Save passes False.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        If DbExtensions.DatabaseState.CanConnect Then
            Me._isRefreshing = True
            Dim modifiedItems As New List(Of Guid)

            If keepChanges Then
                For Each item In MyBase.Items
                    If item.WasModified Then
                        modifiedItems.Add(item.Holiday.ID)
                    End If
                Next
            End If

            ' Both maximum row versions are read before Populate reloads the list, and each item
            ' then checks itself against those values.
            Dim siteMaxRowVersion As Int64 = JoinSiteHolidays.GetMaxRowVersion(Me._parent.ID)
            Dim holidayMaxRowVersion As Int64 = DAL.Holiday.GetMaxRowVersion(Me._parent.ID)
            JoinSiteHolidays.Populate(Me._parent, keepChanges, modifiedItems)

            For Each item In MyBase.Items
                item.CheckForChanges(siteMaxRowVersion)
                item.CheckForHolidayChanges(holidayMaxRowVersion)
            Next

            Me._isRefreshing = False
        End If
    End Sub

#End Region

#Region " Validation Functions "

    ''' <summary>
    ''' Caps are tested with &gt;, so a list holding exactly 64 singles or 32 blocks passes. The
    ''' result is False whenever the list holds any error, including errors the caller passed in.
    ''' </summary>
    Public Function Validate(Optional validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        For Each item In MyBase.Items
            item.Validate(validationErrors)
        Next

        ' Check for holiday amount errors
        If Me.Items.Where(Function(sh) sh.Holiday.IsBlock).Count > MaxBlockHolidays Then
            validationErrors.Add(New ValvivioValidationError(Me, {""}, Utils.GetResource("ReachedMaxBlockSiteHolidays")))
        End If

        If Me.Items.Where(Function(sh) Not sh.Holiday.IsBlock).Count > MaxHolidays Then
            validationErrors.Add(New ValvivioValidationError(Me, {""}, Utils.GetResource("ReachedMaxSingleSiteHolidays")))
        End If

        If OverEPlexHolidayCap() Then
            validationErrors.Add(New ValvivioValidationError(Me, {""}, Utils.GetDataValidationResource("MaxEPlexHolidays")))
        End If

        If OverBESTHolidayCap() Then
            validationErrors.Add(New ValvivioValidationError(Me, {""}, Utils.GetDataValidationResource("BestSiteHolidayMaximumExceeded")))
        End If

        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Treats d as a one-off date and checks it against every item, because the empty sender ID is
    ''' passed through.
    ''' </summary>
    Public Function DateExists(d As Date) As Boolean
        Return Me.DateExistsInList(Guid.Empty, d, HolidayRecurrenceMode.Once)
    End Function

    ''' <summary>
    ''' Candidates are items other than the sender that have a date or a pattern and whose
    ''' CalculatedDate falls in d's month. Only day numbers are compared after that, and the month
    ''' comes from this filter. For example, with d on 14 July, an annual block from 10 to 16 July
    ''' overlaps by 1 day and is a match.
    ''' </summary>
    Friend Function DateExistsInList(senderID As Guid, d As Date, mode As HolidayRecurrenceMode) As Boolean
        Dim foundDate As Boolean = False
        For Each sh In Me.Items.Where(Function(h)
                                          ' Filter out current object
                                          If Not senderID.Equals(h.Holiday.ID) Then
                                              If h.Holiday.HolidayDate IsNot Nothing OrElse h.Holiday.RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                                                  Return h.Holiday.CalculatedDate.Month = d.Month
                                              End If
                                          End If
                                          Return False
                                      End Function).Select(Function(x) x.Holiday)

            Select Case sh.RecurrenceMode
                Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                    ' For an annual candidate date, a pattern item clashes if its day equals d.Day
                    ' in any of the 11 years. Otherwise only d.Year is checked. The inner Exit For
                    ' leaves only the year loop, but foundDate stays True.
                    If mode = HolidayRecurrenceMode.Annually Then


                        For i = Now.Year To Now.Year + SiteHolidayList.LookAheadYears
                            Dim maybeDate = sh.GetDateForPatternAtYear(i)
                            If maybeDate.Day >= d.Day AndAlso maybeDate.Day <= d.Day Then
                                foundDate = True
                                Exit For
                            End If
                        Next
                    Else
                        Dim maybeDate = sh.GetDateForPatternAtYear(d.Year)
                        If maybeDate.Day >= d.Day AndAlso maybeDate.Day <= d.Day Then
                            foundDate = True
                            Exit For
                        End If
                    End If

                Case HolidayRecurrenceMode.Once
                    Dim NumberofOverlappingDays As Integer
                    If sh.IsBlock Then
                        ' One-off blocks clash only in the same year. One-off single days must
                        ' match the full date. Annual items match on day number in any year.
                        If sh.HolidayDate.Value.Year = d.Year Then
                            NumberofOverlappingDays = FindNumberOfOverlappingDays(sh.HolidayDate.Value.Day, sh.HolidayEndDate.Value.Day, d.Day, d.Day)
                            If NumberofOverlappingDays > 0 Then
                                foundDate = True
                                Exit For
                            End If
                        End If
                    ElseIf sh.HolidayDate = d Then
                        foundDate = True
                        Exit For
                    End If
                Case HolidayRecurrenceMode.Annually
                    Dim NumberofOverlappingDays As Integer
                    If sh.IsBlock Then
                        NumberofOverlappingDays = FindNumberOfOverlappingDays(sh.HolidayDate.Value.Day, sh.HolidayEndDate.Value.Day, d.Day, d.Day)
                        If NumberofOverlappingDays > 0 Then
                            foundDate = True
                            Exit For
                        End If
                    ElseIf sh.HolidayDate.Value.Day = d.Day Then
                        foundDate = True
                        Exit For
                    End If
            End Select
        Next

        Return foundDate
    End Function

    ''' <summary>
    ''' Computes the pattern's date for each year in the window and compares it with items whose
    ''' CalculatedDate falls in month m. The outer loop stops at the first year that finds a clash.
    ''' </summary>
    Friend Function PatternExistsInList(senderID As Guid, w As Integer, d As Integer, m As Integer) As Boolean
        Dim foundDate As Boolean

        For CalendarYear As Integer = Now.Year To Now.Year + SiteHolidayList.LookAheadYears
            Dim cmpDate As Date = Holiday.GetDateForPatternAtYear(CalendarYear, m, w, d)

            For Each sh In Me.Items.Where(Function(h)
                                              ' Filter out current object
                                              If Not senderID.Equals(h.Holiday.ID) Then
                                                  If h.Holiday.HolidayDate IsNot Nothing OrElse h.Holiday.RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                                                      Return h.Holiday.CalculatedDate.Month = m
                                                  End If
                                              End If
                                              Return False
                                          End Function).Select(Function(x) x.Holiday)


                Select Case sh.RecurrenceMode
                    Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                        ' Pattern items clash only on an identical month, week and day triple.
                        ' That result is the same for every year, so it is found in the first year
                        ' if at all.
                        If sh.RecurrenceMonth = m AndAlso
                   sh.RecurrenceWeek = w AndAlso
                  sh.RecurrenceDay = d Then
                            foundDate = True
                            Exit For
                        End If
                    Case HolidayRecurrenceMode.Once
                        Dim NumberofOverlappingDays As Integer
                        Dim mySHoliday = sh
                        If sh.IsBlock Then
                            If mySHoliday.HolidayDate.Value.Year = cmpDate.Year Then
                                NumberofOverlappingDays = FindNumberOfOverlappingDays(mySHoliday.HolidayDate.Value.Day, mySHoliday.HolidayEndDate.Value.Day, cmpDate.Day, cmpDate.Day)
                                If NumberofOverlappingDays > 0 Then
                                    foundDate = True
                                    Exit For
                                End If
                            End If
                        Else
                            ' Together the two comparisons mean equal day numbers, and one-off
                            ' items must also fall in the same year as cmpDate.
                            If mySHoliday.HolidayDate.Value.Day >= cmpDate.Day AndAlso
                        mySHoliday.HolidayDate.Value.Day <= cmpDate.Day AndAlso
                        mySHoliday.HolidayDate.Value.Year = cmpDate.Year Then

                                foundDate = True
                                Exit For
                            End If
                        End If

                    Case HolidayRecurrenceMode.Annually
                        Dim NumberofOverlappingDays As Integer
                        Dim mySHoliday = sh
                        If sh.IsBlock Then
                            NumberofOverlappingDays = FindNumberOfOverlappingDays(mySHoliday.HolidayDate.Value.Day, mySHoliday.HolidayEndDate.Value.Day, cmpDate.Day, cmpDate.Day)
                            If NumberofOverlappingDays > 0 Then
                                foundDate = True
                                Exit For
                            End If

                        Else
                            If mySHoliday.HolidayDate.Value.Day = cmpDate.Day Then
                                foundDate = True
                                Exit For
                            End If
                        End If
                End Select
            Next
            If foundDate Then
                Exit For
            End If
        Next

        Return foundDate
    End Function

    ''' <summary>
    ''' Returns False when any same-month candidate overlaps the day range from sDate.Day to
    ''' edate.Day. Only day numbers are compared, so the range is read as lying within sDate's
    ''' month.
    ''' </summary>
    Friend Function CanBlockBeAddedToList(senderID As Guid, sDate As Date, edate As Date, mode As HolidayRecurrenceMode) As Boolean
        Dim OKToAdd As Boolean = True

        For Each d In Me.Items.Where(Function(h)
                                         ' Filter out current object
                                         If Not senderID.Equals(h.Holiday.ID) Then
                                             If h.Holiday.HolidayDate IsNot Nothing OrElse h.Holiday.RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                                                 Return h.Holiday.CalculatedDate.Month = sDate.Month
                                             End If
                                         End If
                                         Return False
                                     End Function)

            Select Case d.Holiday.RecurrenceMode
                Case HolidayRecurrenceMode.Once
                    Dim NumberofOverlappingDays As Integer
                    ' A one-off block from a different year falls into the Else branch. It then
                    ' clashes only when its start day is in range and mode is Annually.
                    If d.Holiday.IsBlock AndAlso d.Holiday.HolidayDate.Value.Year = sDate.Year Then
                        NumberofOverlappingDays = FindNumberOfOverlappingDays(d.Holiday.HolidayDate.Value.Day, d.Holiday.HolidayEndDate.Value.Day, sDate.Day, edate.Day)
                        If NumberofOverlappingDays > 0 Then
                            OKToAdd = False
                            Exit For
                        End If
                    Else
                        If d.Holiday.HolidayDate.Value.Day >= sDate.Day AndAlso d.Holiday.HolidayDate.Value.Day <= edate.Day Then
                            If mode = HolidayRecurrenceMode.Annually OrElse d.Holiday.HolidayDate.Value.Year = sDate.Year Then
                                OKToAdd = False
                                Exit For
                            End If
                        End If
                    End If
                Case HolidayRecurrenceMode.Annually
                    Dim NumberofOverlappingDays As Integer
                    If d.Holiday.IsBlock Then
                        NumberofOverlappingDays = FindNumberOfOverlappingDays(d.Holiday.HolidayDate.Value.Day, d.Holiday.HolidayEndDate.Value.Day, sDate.Day, edate.Day)
                        If NumberofOverlappingDays > 0 Then
                            OKToAdd = False
                            Exit For
                        End If
                    Else
                        If d.Holiday.HolidayDate.Value.Day >= sDate.Day AndAlso d.Holiday.HolidayDate.Value.Day <= edate.Day Then
                            OKToAdd = False
                            Exit For
                        End If
                    End If
                Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                    ' An annual block clashes with a pattern item if the pattern's day lands in
                    ' range in any year of the window. Otherwise only sDate.Year is checked. The
                    ' inner Exit For leaves only the year loop, but OKToAdd stays False.
                    If mode = HolidayRecurrenceMode.Annually Then
                        For i = Now.Year To Now.Year + SiteHolidayList.LookAheadYears
                            Dim maybeDate = d.Holiday.GetDateForPatternAtYear(i)
                            If maybeDate.Day >= sDate.Day AndAlso maybeDate.Day <= edate.Day Then
                                OKToAdd = False
                                Exit For
                            End If
                        Next
                    Else
                        Dim maybeDate = d.Holiday.GetDateForPatternAtYear(sDate.Year)
                        If maybeDate.Day >= sDate.Day AndAlso maybeDate.Day <= edate.Day Then
                            OKToAdd = False
                            Exit For
                        End If
                    End If
            End Select
        Next
        Return OKToAdd
    End Function

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Handles deletions raised by the data layer. It removes the first item that equals the
    ''' deleted ID through MyBase, so nothing is queued for deletion.
    ''' </summary>
    Private Sub SiteHolidayRemoved(deletedHolidayID As Guid)
        Dim index As Integer = Me.Items.ToList.FindIndex(Function(x) x.Equals(deletedHolidayID))

        If index >= 0 Then
            MyBase.RemoveAt(index)
        End If
    End Sub

    ''' <summary>
    ''' Handles rows added elsewhere, but only for this site and only when no item with that ID is
    ''' present. Master holidays come from the cached master list, which is refreshed once on a
    ''' miss. If the master is still not found, the row is ignored.
    ''' </summary>
    Private Sub SiteHolidayAdded(itemRow As DataRow, joinRow As DataRow, siteID As Guid)
        If siteID.Equals(Me._parent.ID) AndAlso Me.Items.FirstOrDefault(Function(x) x.Equals(CType(itemRow("ID"), Guid))) Is Nothing Then
            Dim item As Holiday
            If itemRow("IsMaster") = True Then
                item = ApplicationSettings.MasterHolidays.FirstOrDefault(Function(x) x.ID.Equals(itemRow("ID")))
                If item Is Nothing Then
                    ApplicationSettings.MasterHolidays.Refresh(True)
                    item = ApplicationSettings.MasterHolidays.FirstOrDefault(Function(x) x.ID.Equals(itemRow("ID")))
                End If
            Else
                item = New Holiday(itemRow)
            End If

            If item Is Nothing Then
                Return
            End If
            ' MyBase.Add skips cap checks and tracking, and attaches no reject or delete handlers
            ' to the new item.
            MyBase.Add(New SiteHoliday(joinRow, Me._parent, item))
        End If
    End Sub

    ''' <summary>
    ''' Runs on each timer tick and keeps local edits. The interval is read again on every tick, so
    ''' a changed RefreshTime applies from the next tick onward.
    ''' </summary>
    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        Me.Refresh(True)
        Me.RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

    ''' <summary>
    ''' Handles both the reject and the delete events of items. It removes the entry equal to the
    ''' item's holiday ID without recording a pending delete.
    ''' </summary>
    Private Sub SiteHolidayRejected(item As SiteHoliday)
        Dim index As Integer = Me.Items.ToList.FindIndex(Function(x) x.Equals(item.Holiday.ID))

        If index >= 0 Then
            MyBase.RemoveAt(index)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Projects the stored count: stored rows, plus new flagged items, plus edited items that
    ''' gained the flag, minus edited items that lost it, minus deleted flagged items that were
    ''' stored. For example, 30 + 3 - 1 = 32 is not over the cap, while 33 is. Rows.Find needs a
    ''' primary key on the returned table.
    ''' </summary>
    Private Function OverEPlexHolidayCap() As Boolean
        Dim originalHolidays = DAL.JoinSiteHolidays.EPlexHolidayIDs(_parent)
        Dim originalCount = originalHolidays.Rows.Count

        Return (originalCount + Items.Where(Function(sh) sh.IsNew AndAlso sh.IncludeInEPlex).Count +
            Items.Where(Function(sh) sh.WasModified AndAlso sh.IncludeInEPlex AndAlso
            originalHolidays.Rows.Find(sh.Holiday.ID) Is Nothing).Count -
            Items.Where(Function(sh) sh.WasModified AndAlso Not sh.IncludeInEPlex AndAlso
            originalHolidays.Rows.Find(sh.Holiday.ID) IsNot Nothing).Count -
            _deletedSiteHolidays.Where(Function(sh) sh.IncludeInEPlex AndAlso
            originalHolidays.Rows.Find(sh.Holiday.ID) IsNot Nothing).Count) > MaxEPlexHolidays
    End Function
    ''' <summary>
    ''' Uses the same projection as the EPlex check, applied to the IncludeInBEST flag and the cap
    ''' of 8.
    ''' </summary>
    Private Function OverBESTHolidayCap() As Boolean

        Dim originalHolidays = DAL.JoinSiteHolidays.BESTHolidayIDs(_parent)
        Dim originalCount = originalHolidays.Rows.Count

        Return (originalCount + Items.Where(Function(sh) sh.IsNew AndAlso sh.IncludeInBEST).Count +
            Items.Where(Function(sh) sh.WasModified AndAlso sh.IncludeInBEST AndAlso
            originalHolidays.Rows.Find(sh.Holiday.ID) Is Nothing).Count -
            Items.Where(Function(sh) sh.WasModified AndAlso Not sh.IncludeInBEST AndAlso
            originalHolidays.Rows.Find(sh.Holiday.ID) IsNot Nothing).Count -
            _deletedSiteHolidays.Where(Function(sh) sh.IncludeInBEST AndAlso
            originalHolidays.Rows.Find(sh.Holiday.ID) IsNot Nothing).Count) > MaxBESTHolidays
    End Function

    ''' <summary>
    ''' Counts the shared days of two inclusive day ranges. For example, 10-16 and 14-20 give 16 -
    ''' 14 + 1 = 3, while 1-3 and 5-6 give -1, which is clamped to 0. A single day inside a range
    ''' gives 1.
    ''' </summary>
    Private Function FindNumberOfOverlappingDays(ByVal startDay1 As Integer, ByVal EndDay1 As Integer, ByVal startDay2 As Integer, ByVal endDay2 As Integer) As Integer

        Return Math.Max(0, Math.Min(EndDay1, endDay2) - Math.Max(startDay1, startDay2) + 1)
    End Function
End Class
